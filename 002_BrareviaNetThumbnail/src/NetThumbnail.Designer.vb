<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Public Class NetThumbnail
    Inherits System.Windows.Forms.FlowLayoutPanel

    'The control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'NetThumbnail
        '
        Me.SuspendLayout()
        Me.Name = "NetThumbnail"
        Me.Size = New System.Drawing.Size(234, 362)
        Me.ResumeLayout(False)

    End Sub

End Class
