''' <summary>
''' A Friend module with no members, visible only within this assembly.
''' </summary>
Friend Module ElnonoToModelConversion
End Module
