' Shows an about dialog whose version label comes from the executing assembly's file version
' attribute, and sizes the form around the OK button. The OK, web and mail handlers all close the
' form, and the link handlers then pass a URL to the shell through ProcessExecute.
' GetAssemblyVersion falls back to a fixed default when no version attribute is found or reading
' fails.
Imports System.Reflection
Imports System.Diagnostics

Friend Class frmAbout
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub ButOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButOK.Click
        Me.Close()
    End Sub

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.LabVersion.Text = "Version : " & GetAssemblyVersion()
        ' The form's outer size is set from the OK button's client-area edges plus a 20-pixel
        ' margin, and the height also adds the title bar height.
        Me.Width = Me.ButOK.Right + 20
        Me.Height = Me.ButOK.Bottom + SystemInformation.CaptionHeight + 20
    End Sub

    Private Sub LabWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabWeb.Click
        Me.Close()
        ProcessExecute("http://www.vendor.example")
    End Sub

    Private Sub LabMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabMail.Click
        Me.Close()
        ProcessExecute("mailto:info@vendor.example")
    End Sub

    Private Sub ProcessExecute(ByVal FileName As String)
        Dim myProcess As Process = Nothing
        Try
            myProcess = New Process()
            myProcess.StartInfo.FileName = FileName
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            myProcess.Start()
        Catch
        Finally
            ' Runs whether or not Start threw, and Close only frees this handle without ending the
            ' launched program.
            If Not (myProcess Is Nothing) Then
                myProcess.Close()
                myProcess.Dispose()
                myProcess = Nothing
            End If
        End Try

    End Sub

    Private Function GetAssemblyVersion() As String
        Dim Version As String
        Dim asmb As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim Attr As Attribute = Nothing
        Try
            ' Set before the scan, so an assembly without AssemblyFileVersionAttribute returns
            ' this default; the first match found ends the loop.
            Version = "1.00.00"
            Dim Attributes As Object() = asmb.GetCustomAttributes(False)
            Dim I As Integer
            For I = 0 To Attributes.Length - 1
                Attr = CType(Attributes(I), Attribute)
                If TypeOf Attr Is AssemblyFileVersionAttribute Then
                    Version = CType(Attr, AssemblyFileVersionAttribute).Version
                    Exit For
                End If
            Next
        Catch
            Version = "1.00.00"
        Finally
            If Not (Attr Is Nothing) Then
                Attr = Nothing
            End If
        End Try
        Return Version

    End Function

End Class
