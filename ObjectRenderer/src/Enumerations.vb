''' <summary>
''' Orbit has the value 0, so it is the default for an unset field.
''' </summary>
Public Enum MouseModeType
    ''' <summary>
    ''' Mouse motion causes the camera to orbit around the current target
    ''' </summary>
    Orbit
    ''' <summary>
    ''' Mouse motion causes the target of the camera to move
    ''' </summary>
    Pan
    ''' <summary>
    ''' Mouse motion causes the camera to turn as if it were rotating
    ''' about the camera center
    ''' </summary>
    LookAround
End Enum

''' <summary>
''' Faces has the value 0, so it is the default.
''' </summary>
Public Enum RenderModeType
    Faces
    FacesAndLines
    Lines
    LinesCulled
End Enum
