Imports Resources2

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NetThumbnail
    Inherits FlowLayoutPanel

#Region " Component Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'NetThumbnail
        '
        Me.Name = ResourceStrings.GetString(1397)
        Me.Size = New System.Drawing.Size(234, 362)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
