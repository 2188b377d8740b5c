Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Brarevia.NetThumbnail

''' <summary>
''' What both parts do without hidden texts, compiled into Tests001 and Tests002.
''' </summary>
Public Class NetThumbnailTests

    <Fact>
    Public Sub AddFromFile_AppendsSquareIndexedTileAndRaisesImageAdded()
        ' The first tile loads synchronously because the harness turns AsyncMode off. The second
        ' is added after AsyncMode is turned on, so WaitFor polls until its image has loaded at
        ' the 20-pixel width MakeImage gives it.
        Using h As New Harness
            Dim oAdded As New List(Of ThumbImage)
            AddHandler h.Thumbnail.ImageAdded, Sub(s, t) oAdded.Add(t)
            h.Thumbnail.ThumSize = 50
            h.Thumbnail.ThumbBackColor = Color.Yellow
            Dim oLoaded As ThumbImage = h.Add("a.png")
            h.Thumbnail.AsyncMode = True
            Dim oAsync As ThumbImage = h.Add("b.png")
            Harness.WaitFor(Function() oAsync.Image IsNot Nothing AndAlso oAsync.Image.Width = 20)

            ' ImageAdded fires once per tile in add order, and Index numbers the tiles from zero
            ' in that same order.
            Assert.Equal(New ThumbImage() {oLoaded, oAsync}, oAdded.ToArray)
            Assert.Equal(New Integer() {0, 1}, New Integer() {Harness.Index(oLoaded), Harness.Index(oAsync)})
            ' ThumSize and ThumbBackColor were set before either add, so they apply to both tiles.
            ' A ThumSize of 50 gives a 50 by 50 tile whatever the image's 20 by 10 shape.
            For Each oTile As ThumbImage In oAdded
                Assert.Equal(New Size(50, 50), oTile.Size)
                Assert.Equal(Color.Yellow, oTile.BackColor)
                Assert.Equal(20, oTile.Image.Width)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AddFromFile_FromWorkerThread_AddsOnControlThread()
        Using h As New Harness
            Dim sPath As String = h.MakeImage("w.png")
            Dim iAddedOn As Integer = -1
            ' The handler records which thread raised ImageAdded. It starts from -1, so a missing
            ' event fails the comparison below.
            AddHandler h.Thumbnail.ImageAdded, Sub(s, t) iAddedOn = Thread.CurrentThread.ManagedThreadId
            Dim oWorker As New Thread(Sub() h.Thumbnail.AddFromFile(sPath))
            ' Answer handles the licence dialog the add may open. WaitFor keeps pumping this
            ' thread's messages while the worker runs, so work the control posts to its own thread
            ' can run before the worker ends.
            Harness.Answer(Sub()
                               oWorker.Start()
                               Harness.WaitFor(Function() Not oWorker.IsAlive)
                           End Sub)
            ' The event came on the test thread, which owns the form, and not on the worker that
            ' called AddFromFile.
            Assert.Equal(Thread.CurrentThread.ManagedThreadId, iAddedOn)
            Assert.Equal(1, h.Thumbnail.Controls.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddFromFolder_MissingFolder_Throws()
        Using h As New Harness
            ' A folder that does not exist raises DirectoryNotFoundException instead of adding no
            ' tiles.
            Assert.Throws(Of DirectoryNotFoundException)(Sub() h.Thumbnail.AddFromFolder(Path.Combine(h.Folder, "missing")))
        End Using
    End Sub

    <Fact>
    Public Sub LeftPress_SelectsTileAndDrawsSelectedBorder()
        Using h As New Harness
            h.Thumbnail.ThumbSelectedColor = Color.Lime
            Dim oFirst As ThumbImage = h.Add("a.png")
            Dim oSecond As ThumbImage = h.Add("b.png")
            Dim oClicked As New List(Of ThumbImage)
            AddHandler h.Thumbnail.ImageClick, Sub(s, t) oClicked.Add(t)
            ' Press raises OnMouseDown with the left button at (5, 5). Each press on a different
            ' tile raises ImageClick and moves the selection.
            Harness.Press(oFirst)
            Harness.Press(oSecond)

            Assert.Equal(New ThumbImage() {oFirst, oSecond}, oClicked.ToArray)
            Assert.Same(oSecond, h.Thumbnail.SelectedThumbImage)
            Assert.True(oSecond.Selected)
            Assert.False(oFirst.Selected)
            ' The 20 by 10 image zoomed into the default 100-pixel tile becomes 100 by 50 and
            ' fills rows 25 to 75 edge to edge. So at row 50, columns 0 and 1 show the selection
            ' border and column 3 is already image red.
            Using oBitmap As Bitmap = Harness.Draw(oSecond)
                Assert.Equal(Color.Lime.ToArgb, oBitmap.GetPixel(0, 50).ToArgb)
                Assert.Equal(Color.Lime.ToArgb, oBitmap.GetPixel(1, 50).ToArgb)
                Assert.Equal(Color.Red.ToArgb, oBitmap.GetPixel(3, 50).ToArgb)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Press_OtherButtonOrSameTile_ChangesNothing()
        Using h As New Harness
            Dim oTile As ThumbImage = h.Add("a.png")
            Dim iClicks As Integer = 0
            AddHandler h.Thumbnail.ImageClick, Sub(s, t) iClicks += 1
            ' A right-button press neither selects the tile nor sets SelectedThumbImage.
            Harness.Press(oTile, MouseButtons.Right)
            Assert.Null(h.Thumbnail.SelectedThumbImage)
            Assert.False(oTile.Selected)
            ' The right press raised no click. A second left press on the tile that is already
            ' selected raises none either, so only one click is counted.
            Harness.Press(oTile)
            Harness.Press(oTile)
            Assert.Equal(1, iClicks)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClick_RaisesImageDoubleClickWithTile()
        Using h As New Harness
            h.Add("a.png")
            Dim oTile As ThumbImage = h.Add("b.png")
            Dim oDoubleClicked As ThumbImage = Nothing
            AddHandler h.Thumbnail.ImageDoubleClick, Sub(s, t) oDoubleClicked = t
            ' The event is raised on the second tile, showing that it carries the tile actually
            ' double-clicked and not the first one.
            Harness.Raise(oTile, "OnDoubleClick", EventArgs.Empty)
            Assert.Same(oTile, oDoubleClicked)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveThumbAndClear_RaiseImageRemovedForEachTile()
        Using h As New Harness
            Dim oTiles() As ThumbImage = {h.Add("a.png"), h.Add("b.png"), h.Add("c.png")}
            Dim oRemoved As New List(Of ThumbImage)
            AddHandler h.Thumbnail.ImageRemoved, Sub(s, t) oRemoved.Add(t)
            ' Removing the middle tile raises ImageRemoved for it at once; Clear then removes the
            ' other two.
            h.Thumbnail.RemoveThumb(oTiles(1))
            Assert.Equal(2, h.Thumbnail.Controls.Count)
            h.Thumbnail.Clear()
            Assert.Equal(0, h.Thumbnail.Controls.Count)
            ' Clear raises ImageRemoved for each remaining tile, but its order is not asserted, so
            ' only membership is checked. Every removed tile is also disposed.
            Assert.Equal(3, oRemoved.Count)
            Assert.Same(oTiles(1), oRemoved(0))
            Assert.Subset(New HashSet(Of ThumbImage)(oTiles), New HashSet(Of ThumbImage)(oRemoved))
            Assert.All(oRemoved, Sub(t) Assert.True(t.IsDisposed))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveThumb_MovesSelectionAndIgnoresForeignTile()
        ' A second harness supplies a tile that belongs to another thumbnail control.
        Using h As New Harness, oOther As New Harness
            Dim t() As ThumbImage = {h.Add("0.png"), h.Add("1.png"), h.Add("2.png"), h.Add("3.png"), h.Add("4.png"), h.Add("5.png")}
            Dim oForeign As ThumbImage = oOther.Add("x.png")
            Dim iRemoved As Integer = 0
            AddHandler h.Thumbnail.ImageRemoved, Sub(s, x) iRemoved += 1

            ' Passing a tile from another control removes nothing and raises no event.
            h.Thumbnail.RemoveThumb(oForeign)
            Assert.Equal(0, iRemoved)
            Assert.Equal(6, h.Thumbnail.Controls.Count)
            ' Removing a tile selects the tile that moves into its index, or the new last tile
            ' when that index is past the end. For example, removing index 0 of six leaves t(1) at
            ' index 0.
            h.Thumbnail.RemoveThumb(t(0))
            Assert.Same(t(1), h.Thumbnail.SelectedThumbImage)
            h.Thumbnail.RemoveThumb(t(2))   ' the tile now at index 1
            Assert.Same(t(3), h.Thumbnail.SelectedThumbImage)
            h.Thumbnail.RemoveThumb(t(5))   ' past the new end: the new last tile
            Assert.Same(t(4), h.Thumbnail.SelectedThumbImage)
            ' Indexes are renumbered after each removal, so the three survivors hold 0 to 2 and a
            ' newly added tile takes 3.
            Assert.Equal({0, 1, 2, 3}, {t(1), t(3), t(4), h.Add("6.png")}.Select(Function(x) Harness.Index(x)))
            ' Trace from [t1, t3, t4, 6.png]: each of these removals is at index 0. They select
            ' t(3), then t(4), then leave only the 6.png tile.
            h.Thumbnail.RemoveThumb(t(1))
            h.Thumbnail.RemoveThumb(t(3))
            h.Thumbnail.RemoveThumb(t(4))   ' one left: cleared
            Assert.Null(h.Thumbnail.SelectedThumbImage)
        End Using
    End Sub

    <Fact>
    Public Sub FindThumbImage_IgnoresCaseAndGivesNothingWhenAbsent()
        Using h As New Harness
            h.Add("a.png")
            Dim oTile As ThumbImage = h.Add("Photo.png")
            ' The lookup compares paths ignoring case, so the upper-cased path still finds the
            ' tile; a path with no tile gives Nothing.
            Assert.Same(oTile, h.Thumbnail.FindThumbImage(oTile.ImageLocation.ToUpper))
            Assert.Null(h.Thumbnail.FindThumbImage(Path.Combine(h.Folder, "none.png")))
        End Using
    End Sub

    <Fact>
    Public Sub Restyle_ChangesExistingTiles()
        Using h As New Harness
            Dim oTile As ThumbImage = h.Add("a.png")
            Dim oSelected As ThumbImage = h.Add("b.png")
            Harness.Press(oSelected)
            ' Changing the style properties after the tiles exist restyles them in place.
            h.Thumbnail.ThumSize = 60
            h.Thumbnail.ThumbBackColor = Color.White
            h.Thumbnail.ThumbBorderColor = Color.Lime
            h.Thumbnail.ThumbSelectedColor = Color.Magenta
            Assert.Equal(New Size(60, 60), oTile.Size)
            Assert.Equal(Color.White, oTile.BackColor)
            ' At 60 pixels the image fills rows 15 to 45, so row 5 is background. Column 0 there
            ' shows the border colour and column 30 the back colour.
            Using oBitmap As Bitmap = Harness.Draw(oTile)
                Assert.Equal(Color.Lime.ToArgb, oBitmap.GetPixel(0, 5).ToArgb)
                Assert.Equal(Color.White.ToArgb, oBitmap.GetPixel(30, 5).ToArgb)
            End Using
            ' The selected tile draws its border in ThumbSelectedColor instead of
            ' ThumbBorderColor.
            Using oBitmap As Bitmap = Harness.Draw(oSelected)
                Assert.Equal(Color.Magenta.ToArgb, oBitmap.GetPixel(0, 5).ToArgb)
            End Using

            ' Turning tooltips off empties each tile's tooltip, and turning them back on restores
            ' text that starts with the tile's file path.
            h.Thumbnail.ThumbTooltips = False
            Assert.Equal("", h.Thumbnail.Tooltip.GetToolTip(oTile))
            h.Thumbnail.ThumbTooltips = True
            Assert.StartsWith(oTile.ImageLocation, h.Thumbnail.Tooltip.GetToolTip(oTile))
        End Using
    End Sub

    <Fact>
    Public Sub ThumSize_BelowEight_BecomesEight()
        Using h As New Harness
            Dim oTile As ThumbImage = h.Add("a.png")
            ' Values below 8 are raised to 8, and the existing tile is resized to match.
            h.Thumbnail.ThumSize = 3
            Assert.Equal(8, h.Thumbnail.ThumSize)
            Assert.Equal(New Size(8, 8), oTile.Size)
        End Using
    End Sub

    ''' <summary>
    ''' A 20x10 red image zoomed into a white 100-pixel tile covers rows 25 to 75; the highlight is
    ''' blue, so glass shows as green over the image and tint as more blue than red or green.
    ''' </summary>
    <Theory>
    <InlineData(NetThumbnail.HighliteModeEnum.GlassOnly, True, False, False)>
    <InlineData(NetThumbnail.HighliteModeEnum.GlassAndForeGround, True, True, False)>
    <InlineData(NetThumbnail.HighliteModeEnum.GlassAndBackGround, True, False, True)>
    <InlineData(NetThumbnail.HighliteModeEnum.ForeGroundOnly, False, True, False)>
    <InlineData(NetThumbnail.HighliteModeEnum.BackGroundOnly, False, False, True)>
    Public Sub Hover_PaintsPerHighlightModeAndLeaveRemovesIt(ByVal eMode As NetThumbnail.HighliteModeEnum, ByVal bGlass As Boolean, ByVal bTintOver As Boolean, ByVal bTintBeneath As Boolean)
        Using h As New Harness
            h.Thumbnail.ThumbBackColor = Color.White
            h.Thumbnail.ThumbHighlightColor = Color.Blue
            h.Thumbnail.ThumbHighLightMode = eMode
            Dim oTile As ThumbImage = h.Add("a.png")

            ' OnMouseEnter is raised directly, so the hover highlight starts without moving the
            ' real mouse. Pixel (50, 50) lies on the image and (50, 10) on the white background
            ' above it.
            Harness.Raise(oTile, "OnMouseEnter", EventArgs.Empty)
            Using oBitmap As Bitmap = Harness.Draw(oTile)
                Dim oImage As Color = oBitmap.GetPixel(50, 50)
                Dim oBack As Color = oBitmap.GetPixel(50, 10)
                ' Glass adds green to the pure red image pixel, and a foreground tint makes blue
                ' exceed green there. On the white background blue equals red, so either tint
                ' makes blue exceed red.
                Assert.Equal(bGlass, oImage.G > 0)
                Assert.Equal(bTintOver, oImage.B > oImage.G)
                Assert.Equal(bTintOver Or bTintBeneath, oBack.B > oBack.R)
                ' With neither glass nor foreground tint, the image pixel must stay exactly red.
                If Not bGlass AndAlso Not bTintOver Then Assert.Equal(Color.Red.ToArgb, oImage.ToArgb)
            End Using

            ' OnMouseLeave removes every highlight, restoring the red image and white background.
            Harness.Raise(oTile, "OnMouseLeave", EventArgs.Empty)
            Using oBitmap As Bitmap = Harness.Draw(oTile)
                Assert.Equal(Color.Red.ToArgb, oBitmap.GetPixel(50, 50).ToArgb)
                Assert.Equal(Color.White.ToArgb, oBitmap.GetPixel(50, 10).ToArgb)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ControlsAdd_OtherControl_ThrowsAndLeavesItOut()
        Using h As New Harness
            ' The control's collection accepts only tiles: adding another control throws and
            ' leaves the collection empty.
            Assert.ThrowsAny(Of Exception)(Sub() h.Thumbnail.Controls.Add(New Button))
            Assert.Equal(0, h.Thumbnail.Controls.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceCheck_FirstAddOpensAboutDialogOncePerProcess()
        Using h As New Harness
            ' ResetLicence makes the next add run the licence check again. Each message the
            ' harness records stands for one dialog.
            Harness.ResetLicence()
            Dim iBefore As Integer = Harness.DialogMessages.Count
            h.Add("a.png")
            Assert.Equal(iBefore + 1, Harness.DialogMessages.Count)
            ' The check runs once per process, so the second add opens no dialog.
            h.Add("b.png")
            Assert.Equal(iBefore + 1, Harness.DialogMessages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AboutDialog_ShowsFileVersionAndClosesOnOkWebAndMail()
        ' The version label is expected to show the assembly's file version after a fixed prefix.
        Dim sVersion As String = "Version : " & GetType(NetThumbnail).Assembly.GetCustomAttribute(Of AssemblyFileVersionAttribute)().Version
        Using h As New Harness
            For Each sControl As String In {"ButOK", "LabWeb", "LabMail"}
                ' The licence flag is reset on each pass so that every add opens the dialog again.
                Harness.ResetLicence()
                Dim iForced As Integer = Harness.Forced
                Dim sShown As String = Nothing
                Dim sPath As String = h.MakeImage(sControl & ".png")
                Harness.Answer(Sub() h.Thumbnail.AddFromFile(sPath),
                               Sub(frm)
                                   ' The handler reads the version label, then clicks the OK
                                   ' button, the web label or the mail label in turn.
                                   sShown = frm.Controls("LabVersion").Text
                                   Harness.Raise(frm.Controls(sControl), "OnClick", EventArgs.Empty)
                               End Sub)
                Assert.Equal(sVersion, sShown)
                ' An unchanged Forced count means that click closed the dialog before the timer's
                ' next tick.
                Assert.Equal(iForced, Harness.Forced)
            Next
        End Using
    End Sub

End Class
