Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports Brarevia.NetThumbnail

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A shown Form with a NetThumbnail docked in it and a temp folder for test images, plus the
''' means to answer the licence dialog and to raise a tile's protected mouse events.
''' </summary>
Friend NotInheritable Class Harness
    Implements IDisposable

    ''' <summary>Messages of the licence dialogs seen so far in this process.</summary>
    Friend Shared ReadOnly DialogMessages As New List(Of String)
    ''' <summary>Dialogs that were still open after their handler ran and had to be closed.</summary>
    Friend Shared Forced As Integer = 0

    Friend ReadOnly Form As New Form
    Friend ReadOnly Thumbnail As New NetThumbnail
    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Friend Sub New()
        Directory.CreateDirectory(Me.Folder)
        Me.Thumbnail.AsyncMode = False
        Me.Thumbnail.Dock = DockStyle.Fill
        Me.Form.Controls.Add(Me.Thumbnail)
        Me.Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>Writes a red PNG (folders made as needed) and returns its path.</summary>
    Friend Function MakeImage(ByVal sName As String, Optional ByVal iWidth As Integer = 20, Optional ByVal iHeight As Integer = 10) As String
        Dim sPath As String = Path.Combine(Me.Folder, sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        Using oBitmap As New Bitmap(iWidth, iHeight)
            Using oGraphics As Graphics = Graphics.FromImage(oBitmap)
                oGraphics.Clear(Color.Red)
            End Using
            oBitmap.Save(sPath, ImageFormat.Png)
        End Using
        Return sPath
    End Function

    ''' <summary>Makes an image, adds it with AddFromFile and returns its tile.</summary>
    Friend Function Add(ByVal sName As String) As ThumbImage
        Dim sPath As String = Me.MakeImage(sName)
        Answer(Sub() Me.Thumbnail.AddFromFile(sPath))
        Return DirectCast(Me.Thumbnail.Controls(Me.Thumbnail.Controls.Count - 1), ThumbImage)
    End Function

    ''' <summary>
    ''' Runs an action that may open the licence dialog. A timer records the dialog's message and
    ''' hands the dialog to onDialog, or presses OK when none is given; a dialog still open on a
    ''' later tick is counted in Forced and closed.
    ''' </summary>
    Friend Shared Sub Answer(ByVal oAction As Action, Optional ByVal onDialog As Action(Of Form) = Nothing)
        Dim oSeen As Form = Nothing
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    For Each frm As Form In Application.OpenForms
                                        If frm.Visible AndAlso frm.Controls.ContainsKey("LabMessage") Then
                                            If frm Is oSeen Then
                                                Forced += 1
                                                frm.Close()
                                            Else
                                                oSeen = frm
                                                DialogMessages.Add(frm.Controls("LabMessage").Text)
                                                If onDialog Is Nothing Then frm.AcceptButton.PerformClick() Else onDialog(frm)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        Try
            oAction()
        Finally
            oTimer.Dispose()
        End Try
    End Sub

    ''' <summary>Pumps messages until the condition holds, for at most ten seconds.</summary>
    Friend Shared Sub WaitFor(ByVal fnDone As Func(Of Boolean))
        Dim dtEnd As Date = Now.AddSeconds(10)
        While Not fnDone() AndAlso Now < dtEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Calls a protected Control.On* method, so the control's own handlers run.</summary>
    Friend Shared Sub Raise(ByVal oControl As Control, ByVal sMethod As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(sMethod, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oControl, New Object() {e})
    End Sub

    Friend Shared Sub Press(ByVal oTile As ThumbImage, Optional ByVal eButton As MouseButtons = MouseButtons.Left)
        Raise(oTile, "OnMouseDown", New MouseEventArgs(eButton, 1, 5, 5, 0))
    End Sub

    Friend Shared Function Index(ByVal oTile As ThumbImage) As Integer
        Return CInt(GetType(ThumbImage).GetProperty("Index", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oTile, Nothing))
    End Function

    Friend Shared Function Draw(ByVal oTile As ThumbImage) As Bitmap
        Dim oBitmap As New Bitmap(oTile.Width, oTile.Height)
        oTile.DrawToBitmap(oBitmap, New Rectangle(0, 0, oTile.Width, oTile.Height))
        Return oBitmap
    End Function

    ''' <summary>Lets the next add run the licence check again, with no licence given in code.</summary>
    Friend Shared Sub ResetLicence()
        GetType(License).GetField("m_LicenseChecked", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, False)
        License.LicenseName = ""
        License.LicenseUser = ""
        License.LicenseKey = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Form.Dispose()
        Directory.Delete(Me.Folder, True)
    End Sub

End Class
