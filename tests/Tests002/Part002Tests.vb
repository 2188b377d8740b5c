Imports System.IO
Imports Microsoft.Win32
Imports Brarevia.NetThumbnail

''' <summary>
''' Behaviour whose texts part 001 keeps in its hidden string table, tested on part 002 only.
''' </summary>
Public Class Part002Tests

    ''' <summary>
    ''' Key under the current user's registry hive where the licence check finds name, user and key
    ''' values; these tests create and delete it.
    ''' </summary>
    Private Const RegistryPath As String = "Software\BrareVia d.o.o\NetThumbnail"
    ''' <summary>
    ''' Dialog message expected whenever no valid licence is found.
    ''' </summary>
    Private Const TrialMessage As String = "This is a trial version of NetThumbnail"

    <Fact>
    Public Sub AddFromFile_TooltipGivesPathPixelsSizeAndDpi()
        Using h As New Harness
            Dim oTile As ThumbImage = h.Add("a.png")
            ' For the 20 by 10 PNG: 20 * 10 = 200 pixels, then the dimensions, then vertical
            ' before horizontal resolution. Both resolutions are read from the loaded image.
            Dim sExpected As String = oTile.ImageLocation & "  200 Pixels  (20 X 10  " & oTile.Image.VerticalResolution & " X " & oTile.Image.HorizontalResolution & " Dpi"
            Assert.Equal(sExpected, h.Thumbnail.Tooltip.GetToolTip(oTile))
        End Using
    End Sub

    <Fact>
    Public Sub AddFromFolder_TakesListedExtensionsInAnyCaseAndSubfoldersOnRequest()
        Using h As New Harness
            ' A.PNG matches .png despite its case and b.gif is filtered out. The subfolder file is
            ' skipped without the recursion flag, and notes.txt matches neither pass.
            h.MakeImage("A.PNG")
            h.MakeImage("b.gif")
            h.MakeImage(Path.Combine("sub", "c.png"))
            File.WriteAllText(Path.Combine(h.Folder, "notes.txt"), "not an image")
            h.Thumbnail.ImagesExtensions = ".png"
            Harness.Answer(Sub() h.Thumbnail.AddFromFolder(h.Folder))
            Assert.Equal(1, h.Thumbnail.Controls.Count)
            Assert.NotNull(h.Thumbnail.FindThumbImage(Path.Combine(h.Folder, "A.PNG")))

            h.Thumbnail.Clear()
            ' An empty string restores the default list, which also takes .gif, so with subfolders
            ' three files become tiles.
            h.Thumbnail.ImagesExtensions = ""
            Harness.Answer(Sub() h.Thumbnail.AddFromFolder(h.Folder, True))
            Assert.Equal(3, h.Thumbnail.Controls.Count)
            Assert.NotNull(h.Thumbnail.FindThumbImage(Path.Combine(h.Folder, "sub", "c.png")))
        End Using
    End Sub

    <Fact>
    Public Sub ImagesExtensions_TrimsLowersSkipsBlanksAndRejectsUnknown()
        Using h As New Harness
            ' The setter trims and lowercases each part and drops blank ones before storing them
            ' joined by |. GetExtensions returns those parts.
            h.Thumbnail.ImagesExtensions = " .JPG | |.png"
            Assert.Equal(".jpg|.png", h.Thumbnail.ImagesExtensions)
            Assert.Equal(New String() {".jpg", ".png"}, h.Thumbnail.GetExtensions)
            ' One unknown extension rejects the whole value and keeps the previous list.
            Assert.ThrowsAny(Of Exception)(Sub() h.Thumbnail.ImagesExtensions = ".gif|.exe")
            Assert.Equal(".jpg|.png", h.Thumbnail.ImagesExtensions)
            ' A value with only blank parts restores the full nine-entry default list.
            h.Thumbnail.ImagesExtensions = " | "
            Assert.Equal(".bmp|.gif|.ico|.jpg|.jpeg|.wmf|.png|.tiff|.tif", h.Thumbnail.ImagesExtensions)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceCheck_WithoutLicence_ShowsTrialMessage()
        ' Deleting the key first means no registry licence is found; False avoids an error when
        ' the key is already absent.
        Registry.CurrentUser.DeleteSubKeyTree(RegistryPath, False)
        Using h As New Harness
            Harness.ResetLicence()
            h.Add("a.png")
            Assert.Equal(TrialMessage, Harness.DialogMessages.Last)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceCheck_ReadsRegistryLicenceAndRefusesWrongKey()
        ' The values are written before the check is reset, so the next add reads them.
        Using oKey As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryPath)
            oKey.SetValue("name", "Registry Name")
            oKey.SetValue("user", "Registry User")
            oKey.SetValue("key", "NOT-A-VALID-KEY-0123456789")
        End Using
        Try
            Using h As New Harness
                Harness.ResetLicence()
                h.Add("a.png")
                ' The name is taken from the registry, yet the key does not validate, so the trial
                ' message still shows.
                Assert.Equal("Registry Name", License.LicenseName)
                Assert.Equal(TrialMessage, Harness.DialogMessages.Last)
            End Using
        Finally
            ' The key is deleted even on failure so that later tests start without it.
            Registry.CurrentUser.DeleteSubKeyTree(RegistryPath, False)
        End Try
    End Sub

End Class
