<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ObjectRendererDxWinformControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides Dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If (components IsNot Nothing) Then
                    components.Dispose()
                End If

                ' better be cleaning up in disposing, not finalize
                SetListeningToRender(False)
                objRenderBase.Dispose()
                dxCabinetRenderer.Dispose()

                objRenderBase = Nothing
                dxCabinetRenderer = Nothing
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' ObjectRendererDxWinformControl
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Name = "ObjectRendererDxWinformControl"
        Size = New Size(640, 480)
        ResumeLayout(False)
    End Sub

End Class
