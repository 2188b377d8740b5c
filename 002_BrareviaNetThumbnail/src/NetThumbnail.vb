' Keeps a scrolling panel of ThumbImage child controls, one per image file, and presents them as a
' thumbnail gallery. Files come in through AddFromFile, either directly or through AddFromFolder,
' which filters names against the allowed extension list. The ControlAdded and ControlRemoved
' handlers keep each thumb's Index equal to its position in Controls, adjust the current selection
' and raise ImageAdded and ImageRemoved. Appearance settings are stored here and reach the
' children in one of two ways: by writing child properties directly, or by invalidating the panel
' together with its children. A single ToolTip owned by the panel holds the text for every thumb
' and is disposed with the panel.
Imports System.ComponentModel
Imports System.IO

<DefaultProperty("SelectedThumbImage"), DefaultEvent("ImageClick"), System.Drawing.ToolboxBitmap(GetType(NetThumbnail), "NetThumbnail.bmp")> Partial Public Class NetThumbnail

#Region "Public Exposed Elements "
    Public Event ImageRemoved(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)
    Public Event ImageAdded(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)
    Public Event ImageClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)
    Public Event ImageDoubleClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)
    ''' <summary>
    ''' Its signature matches AddFromFile, so that method can hand itself to Invoke and run again on
    ''' the control's thread.
    ''' </summary>
    Public Delegate Sub AddThumbCallback(ByVal sFileName As String)
    Public Enum HighliteModeEnum
        GlassOnly = 0
        GlassAndForeGround = 2
        GlassAndBackGround = 4
        ForeGroundOnly = 6
        BackGroundOnly = 8
    End Enum

#End Region

#Region "Private Property Variables"
    Private m_AsyncMode As Boolean = True
    ''' <summary>
    ''' Pipe-separated entries, each with a leading dot and in lowercase. GetExtensions and
    ''' AddFromFolder match against these entries exactly, so they must stay lowercase; the
    ''' ImagesExtensions setter enforces that.
    ''' </summary>
    Private m_ImagesExtensions As String = ".bmp|.gif|.ico|.jpg|.jpeg|.wmf|.png|.tiff|.tif"
    ''' <summary>
    ''' NetThumbnail_ControlRemoved writes this field directly, bypassing the SelectedThumbImage
    ''' setter, so selection changes made there raise no ImageClick.
    ''' </summary>
    Private m_SelectedThumbImage As ThumbImage = Nothing
    Private m_ThumbBackColor As Color = Color.FromKnownColor(KnownColor.Window)
    Private m_ThumbBorderColor As Color = Color.FromKnownColor(KnownColor.WindowFrame)
    Private m_ThumbHighlightColor As Color = Color.FromKnownColor(KnownColor.Highlight)
    Private m_ThumbHighLightMode As HighliteModeEnum = HighliteModeEnum.GlassOnly
    Private m_ThumbSelectedColor As Color = Color.Red
    Private m_ThumbTooltips As Boolean = True
    ''' <summary>
    ''' Side length in pixels of the square thumbs. The ThumSize setter never lets it drop below 8.
    ''' </summary>
    Private m_ThumSize As Integer = 100
    Private m_Tooltip As System.Windows.Forms.ToolTip = Nothing
#End Region

    ''' <summary>
    ''' AutoScroll is forced on so thumbs beyond the visible area can be reached, which the
    ''' ScrollControlIntoView calls rely on. The tooltip is created here and released in pvDispose
    ''' when the panel is disposed.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Required by the Windows Form Designer
        InitializeComponent()

        MyBase.AutoScroll = True
        MyBase.BackColor = Color.FromKnownColor(KnownColor.Window)
        Me.m_Tooltip = New System.Windows.Forms.ToolTip
    End Sub

#Region "Public Components Methods"
    ''' <summary>
    ''' Find and return ThumbImage object with ImageFileName equals FileName parameter, "null" if none ThumbImage object is able to found
    ''' </summary>
    ''' <param name="FileName">[String][Required] Image location file name to be searched</param>
    ''' <returns>Return ThumbImage object with ImageFileName equals FileName parameter else "null"</returns>
    ''' <remarks></remarks>
    Public Function FindThumbImage(ByVal FileName As String) As ThumbImage
        ' For Each casts every child to ThumbImage; this holds because ControlAdded rejects any
        ' other type. Both sides are upper-cased, so "C:\A.JPG" matches "c:\a.jpg". A Nothing
        ' FileName fails on ToUpper.
        For Each oThumbImage As ThumbImage In Me.Controls
            If oThumbImage.ImageLocation.ToUpper = FileName.ToUpper Then
                Return oThumbImage
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Return an array of string containing of extensions file images that can be displayed into NetThumbnail Control
    ''' </summary>
    ''' <returns>Return an array of string containing of extensions file images supported for NetThumbnail control.</returns>
    ''' <remarks></remarks>
    Public Function GetExtensions() As String()
        ' Splitting on the pipe gives one entry per extension; the default list yields nine.
        Return Split(Me.m_ImagesExtensions, "|")
    End Function

    ''' <summary>
    ''' Add a thumb image from the file location into the NetThumbnail control
    ''' </summary>
    ''' <param name="FileUrl">[String][Required]Name of the source image file</param>
    ''' <remarks></remarks>
    Public Sub AddFromFile(ByVal FileUrl As String)
        ' When called from another thread, the method re-enters itself on the control's thread
        ' through a synchronous Invoke. The thumb is therefore created and added only on the UI
        ' thread, and the caller waits until that is done.
        If Me.InvokeRequired = True Then
            Dim oMtd As New AddThumbCallback(AddressOf Me.AddFromFile)
            Me.Invoke(oMtd, New Object() {FileUrl})
        Else
            Dim myThumbImage As New ThumbImage(Me, FileUrl)
            ' Adding fires NetThumbnail_ControlAdded at once, so the thumb has its Index and
            ' ImageAdded has been raised before its tooltip is set.
            Me.Controls.Add(myThumbImage)
            If Me.m_ThumbTooltips = True Then
                pvSetTooltip(myThumbImage)
            End If

            If Me.DesignMode = False Then
                License.LicenseCheck()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Load all image files contained into a specific folder, without adding images contained into subfolders.
    ''' </summary>
    ''' <param name="FolderPath">[String][Required] Folder image files to be added</param>
    ''' <remarks></remarks>
    Public Sub AddFromFolder(ByVal FolderPath As String)
        Me.AddFromFolder(FolderPath, False)
    End Sub

    ''' <summary>
    ''' Load all image files contained into a specific folder, adding or not images contained into subfolders.
    ''' </summary>
    ''' <param name="FolderName">[String][Required] Folder image files to be added</param>
    ''' <param name="IncludeSubFolders">[Boolean][Required] Load (or not) also image file contained into subfolders</param>
    ''' <remarks></remarks>
    Public Sub AddFromFolder(ByVal FolderName As String, ByVal IncludeSubFolders As Boolean)
        ' Directory.GetFiles throws for a folder that does not exist. Nothing here catches it, so
        ' the exception reaches the caller.
        Dim ImageFilesFound() As String = Directory.GetFiles(FolderName)
        Dim allowedExtensions(-1) As String

        allowedExtensions = Me.GetExtensions

        For Each FileName As String In ImageFilesFound
            ' The extension is lowercased before lookup, so "Photo.JPG" gives ".jpg" and matches.
            ' A file with no extension gives an empty string, which is not in the list.
            If Array.IndexOf(allowedExtensions, IO.Path.GetExtension(FileName).ToLower) <> -1 Then
                Me.AddFromFile(FileName)
            End If
        Next
        If IncludeSubFolders = True Then
            Dim DirectoriesFound() As String = Directory.GetDirectories(FolderName)
            For Each DirName As String In DirectoriesFound
                ' Recursion goes as deep as the folder tree, and each nested call runs its own
                ' license check at the end.
                Me.AddFromFolder(DirName, IncludeSubFolders)
            Next
        End If

        If Me.DesignMode = False Then
            License.LicenseCheck()
        End If
    End Sub

    ''' <summary>
    ''' Remove all images currently loaded in the control
    ''' </summary>
    ''' <remarks></remarks>
    Sub Clear()
        Me.Controls.Clear()
    End Sub

    Private Sub NetThumbnail_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        Dim oThumbImage As ThumbImage
        Dim iIndex As Integer
        If TypeOf (e.Control) Is ThumbImage Then
            oThumbImage = DirectCast(e.Control, ThumbImage)
            ' A new control is appended at the end of Controls, so Count - 1 is its position; the
            ' first thumb gets 0.
            iIndex = Me.Controls.Count - 1
            oThumbImage.Index = iIndex
            Me.ScrollControlIntoView(Me.Controls.Item(iIndex))
            RaiseEvent ImageAdded(Me, DirectCast(e.Control, ThumbImage))
        Else
            ' Removing the rejected control raises ControlRemoved, which ignores non-ThumbImage
            ' controls. The exception then reaches whoever called Controls.Add.
            Me.Controls.Remove(e.Control)
            Throw New Exception("Cannot add the specified control type. You can add only control of type Brarevia.NetThumbnail.ThumbImage.")
        End If
    End Sub

    Private Sub NetThumbnail_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlRemoved
        Dim oThumbImage As ThumbImage
        Dim iIndex As Integer
        Dim iLastIndex As Integer
        If TypeOf (e.Control) Is ThumbImage Then
            oThumbImage = DirectCast(e.Control, ThumbImage)
            iIndex = oThumbImage.Index
            ' This handler runs after the removal, so Count already excludes the removed thumb and
            ' iLastIndex is the last remaining position.
            iLastIndex = Me.Controls.Count - 1
            ' Marks the detached thumb as no longer belonging to the panel. The thumbs after it
            ' slide down a slot, so they are renumbered.
            oThumbImage.Index = -1
            For iPos As Integer = iIndex To iLastIndex
                DirectCast(Me.Controls.Item(iPos), ThumbImage).Index = iPos
            Next
            ' Example: with five thumbs, removing index 2 leaves iLastIndex 3, and selection moves
            ' to the thumb that has slid into slot 2. Removing index 4 leaves iLastIndex 3; 4 is
            ' then out of range, so selection goes to slot 3.
            If iLastIndex > 0 Then
                If iIndex >= 0 AndAlso iIndex <= iLastIndex Then
                    ' The field is set directly rather than through SelectedThumbImage, so no
                    ' ImageClick is raised and nothing scrolls.
                    Me.m_SelectedThumbImage = TryCast(Me.Controls.Item(iIndex), ThumbImage)
                Else
                    Me.m_SelectedThumbImage = TryCast(Me.Controls.Item(iLastIndex), ThumbImage)
                End If
            Else
                Me.m_SelectedThumbImage = Nothing
            End If
            ' Handlers receive the thumb before it is disposed, with its Index already set to -1.
            RaiseEvent ImageRemoved(Me, TryCast(e.Control, ThumbImage))
            ' The thumb was made by this panel and is of no further use once out of it.
            oThumbImage.Dispose()
        End If
    End Sub

    Private Sub NetThumbnail_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        pvDispose()
    End Sub

    ''' <summary>
    ''' Friend entry point so that code elsewhere in the assembly, such as the thumbs, can raise the
    ''' panel's double-click event.
    ''' </summary>
    Friend Sub OnImageDoubleClick(ByVal oThumbImage As ThumbImage)
        RaiseEvent ImageDoubleClick(Me, oThumbImage)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)
        ' The panel takes focus every time the pointer enters it, whichever control held focus
        ' before.
        Me.Focus()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Releases the tooltip only once; later calls find Nothing and skip it. The selection
    ''' reference is dropped so the panel no longer points at a child.
    ''' </summary>
    Private Sub pvDispose()
        If Not Me.m_Tooltip Is Nothing Then
            Me.m_Tooltip.Dispose()
            Me.m_Tooltip = Nothing
        End If
        If Not Me.m_SelectedThumbImage Is Nothing Then Me.m_SelectedThumbImage = Nothing
    End Sub

    Private Sub pvSetTooltip(ByVal oThumbImage As ThumbImage)
        ' The text starts as the file path; image details are appended only when the thumb has an
        ' Image.
        Dim sTooltip As String = oThumbImage.ImageLocation
        Try
            If Not oThumbImage.Image Is Nothing Then
                sTooltip &= "  "
                ' For a 640 by 480 image this appends "307200 Pixels  (640 X 480  ". The product
                ' is converted to Long before being turned into text.
                sTooltip = sTooltip & CLng(oThumbImage.Image.PhysicalDimension.Width * oThumbImage.Image.PhysicalDimension.Height).ToString & " Pixels" + "  ("
                sTooltip = sTooltip & oThumbImage.Image.PhysicalDimension.Width.ToString & " X " & oThumbImage.Image.PhysicalDimension.Height.ToString & "  "
                ' Vertical resolution is written before horizontal.
                sTooltip &= oThumbImage.Image.VerticalResolution & " X " & oThumbImage.Image.HorizontalResolution & " Dpi"
            End If
        Catch
        Finally
            ' Because this runs in Finally, the tooltip is always set. If reading the image
            ' properties throws, the empty Catch swallows the error and the tooltip gets whatever
            ' text was built before the failure.
            Me.m_Tooltip.SetToolTip(oThumbImage, sTooltip)
        End Try
    End Sub

    ''' <summary>
    ''' Remove a specific image from the NetThubnail Control
    ''' </summary>
    ''' <param name="oThumbImage">[Object][Required] Thumb image control to be removed</param>
    ''' <remarks></remarks>
    Sub RemoveThumb(ByVal oThumbImage As Brarevia.NetThumbnail.ThumbImage)
        ' The Contains guard makes the call a no-op for a thumb that belongs elsewhere or was
        ' already removed. Actual removal runs the ControlRemoved cleanup, including Dispose.
        If Me.Controls.Contains(oThumbImage) = True Then
            Me.Controls.Remove(oThumbImage)
        End If
    End Sub
#End Region

#Region "Public Property Elements"
    <Category("NetThumbnail"), DefaultValue(True), Description("Gets/Sets if thumb images must be loaded asynchronously (more fast)")> Public Property AsyncMode() As Boolean
        Get
            Return Me.m_AsyncMode
        End Get
        Set(ByVal Value As Boolean)
            Me.m_AsyncMode = Value
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(".bmp|.gif|.ico|.jpg|.jpeg|.wmf|.png|.tiff|.tif"), Description("Gets/Sets a string that rappresent estensions file images (separated by a pipe character) that can be displayed into control. The syntax is .ext1|.ext2| ... .extN. For ex.: .bmp|.jpg dispay only bitmap and jpeg images files type.")> Public Property ImagesExtensions() As String
        Get
            Return Me.m_ImagesExtensions
        End Get
        Set(ByVal Value As String)
            ' An unchanged value skips validation entirely.
            If Value = Me.m_ImagesExtensions Then Exit Property
            Dim ExtList(-1), sTemp, sExt As String
            sTemp = ""
            ' Example: " .JPG | .png ||" becomes ".jpg|.png". Entries are trimmed and lowercased,
            ' and blank ones are skipped.
            ExtList = Split(Value, "|")
            For I As Integer = 0 To ExtList.Length - 1
                If Not IsNothing(ExtList) Then
                    If ExtList(I).Trim.Length > 0 Then
                        sExt = ExtList(I).Trim.ToLower
                        If sExt = ".bmp" OrElse _
                           sExt = ".gif" OrElse _
                           sExt = ".ico" OrElse _
                           sExt = ".jpg" OrElse _
                           sExt = ".jpeg" OrElse _
                           sExt = ".wmf" OrElse _
                           sExt = ".png" OrElse _
                           sExt = ".tiff" OrElse _
                           sExt = ".tif" Then
                            If sTemp.Length > 0 Then
                                sTemp &= "|"
                            End If
                            sTemp &= ExtList(I).Trim.ToLower
                        Else
                            ' The field is assigned only after the loop, so a rejected entry
                            ' leaves the previous list in place.
                            Throw New Exception("Invalid image extension " & ExtList(I).Trim.ToLower)
                        End If
                    End If
                End If
            Next
            If sTemp.Length = 0 Then
                ' Input made only of blanks restores the full default list rather than leaving an
                ' empty filter.
                sTemp = ".bmp|.gif|.ico|.jpg|.jpeg|.wmf|.png|.tiff|.tif"
            End If
            Me.m_ImagesExtensions = sTemp
        End Set
    End Property

    <Browsable(False), Category("NetThumbnail"), Description("Gets currently selected ThumbImage object.")> Public Property SelectedThumbImage() As ThumbImage
        Get
            Return Me.m_SelectedThumbImage
        End Get
        Friend Set(ByVal Value As ThumbImage)
            ' The comparison is by reference, so selecting the same thumb again raises no
            ' ImageClick. The setter is Friend, so only code in the assembly can change the
            ' selection and fire the event.
            If Value Is Me.m_SelectedThumbImage Then Exit Property
            Me.m_SelectedThumbImage = Value
            Me.ScrollControlIntoView(Me.m_SelectedThumbImage)
            RaiseEvent ImageClick(Me, Me.m_SelectedThumbImage)
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(GetType(Color), "Window"), Description("Gets/Sets the background colour of thumb images")> Public Property ThumbBackColor() As Color
        Get
            Return Me.m_ThumbBackColor
        End Get
        Set(ByVal Value As Color)
            If Me.m_ThumbBackColor = Value Then Exit Property
            Me.m_ThumbBackColor = Value
            ' Unlike the other colour properties, this pushes the colour into each child's
            ' BackColor instead of only invalidating. The writes are batched between SuspendLayout
            ' and ResumeLayout.
            Me.SuspendLayout()
            For Each wcControl As Control In Me.Controls
                wcControl.BackColor = Me.m_ThumbBackColor
            Next
            Me.ResumeLayout()
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(GetType(Color), "WindowFrame"), Description("Gets/Sets the color used to draw border of thumb images")> Public Property ThumbBorderColor() As Color
        Get
            Return Me.m_ThumbBorderColor
        End Get
        Set(ByVal Value As Color)
            If Me.m_ThumbBorderColor <> Value Then
                Me.m_ThumbBorderColor = Value
                ' Invalidate(True) also repaints the child controls, so every thumb is redrawn
                ' after the change without being touched one by one.
                Me.Invalidate(True)
            End If
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(GetType(Color), "Highlight"), Description("Gets/Sets the colour used to highlight a ThumbImage object when mouse is over it.")> Public Property ThumbHighlightColor() As Color
        Get
            Return Me.m_ThumbHighlightColor
        End Get
        Set(ByVal Value As Color)
            If Me.m_ThumbHighlightColor = Value Then Exit Property
            Me.m_ThumbHighlightColor = Value
            Me.Invalidate(True)
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(GetType(HighliteModeEnum), "GlassOnly"), Description("Gets/Sets the mode used to highlight currently selected ThumbImage object (see HighliteModeEnum enumeration).")> Public Property ThumbHighLightMode() As HighliteModeEnum
        Get
            Return Me.m_ThumbHighLightMode
        End Get
        Set(ByVal Value As HighliteModeEnum)
            If Me.m_ThumbHighLightMode <> Value Then
                Me.m_ThumbHighLightMode = Value
                Me.Invalidate(True)
            End If
        End Set
    End Property

    <Browsable(False), Category("NetThumbnail"), Description("Gets the collection of current ThumbImage objects loaded")> Public ReadOnly Property ThumbImages() As Control.ControlCollection
        Get
            ' Returns the live collection, not a copy. Adds made through it still pass
            ' ControlAdded's type check, and removals still run ControlRemoved.
            Return Me.Controls
        End Get
    End Property

    <Category("NetThumbnail"), DefaultValue(GetType(Color), "Red"), Description("Gets/Sets the colour used to draw border of currently selected ThumbImage object.")> Public Property ThumbSelectedColor() As Color
        Get
            Return Me.m_ThumbSelectedColor
        End Get
        Set(ByVal Value As Color)
            If Me.m_ThumbSelectedColor <> Value Then
                Me.m_ThumbSelectedColor = Value
                Me.Invalidate(True)
            End If
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(True), Description("Gets/Sets if tooltip informations must be shown for thumb images")> Public Property ThumbTooltips() As Boolean
        Get
            Return Me.m_ThumbTooltips
        End Get
        Set(ByVal Value As Boolean)
            If Me.m_ThumbTooltips <> Value Then
                Me.m_ThumbTooltips = Value
                For Each wcControl As Control In Me.Controls
                    ' DirectCast relies on ControlAdded having admitted only ThumbImage controls.
                    Dim oThumbImage As ThumbImage = DirectCast(wcControl, ThumbImage)
                    If Me.m_ThumbTooltips = True Then
                        pvSetTooltip(oThumbImage)
                    Else
                        ' An empty string clears a thumb's tooltip text while the thumb stays
                        ' registered with the shared ToolTip.
                        Me.m_Tooltip.SetToolTip(oThumbImage, "")
                    End If
                Next
            End If
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(100), Description("Gets/Sets the thumb image box size (this values can't less than 8)")> Public Property ThumSize() As Integer
        Get
            Return Me.m_ThumSize
        End Get
        Set(ByVal Value As Integer)
            If Me.m_ThumSize <> Value Then
                ' The clamp is applied after the change check, so a request of 5 stores 8. Every
                ' child is then resized to a square of that side.
                If Value < 8 Then Value = 8
                Me.m_ThumSize = Value
                Me.SuspendLayout()
                For Each wcControl As Control In Me.Controls
                    wcControl.Size = New System.Drawing.Size(Me.m_ThumSize, Me.m_ThumSize)
                Next
                Me.ResumeLayout()
            End If
        End Set
    End Property

    <Category("NetThumbnail"), Description("Gets the tooltip control associated to this NetThumbnail control used to display thumbs images tooltips")> Public ReadOnly Property Tooltip() As System.Windows.Forms.ToolTip
        Get
            Return Me.m_Tooltip
        End Get
    End Property

#End Region

#Region "Not Supported Inherited Properties From Base Class"
    ''' <summary>
    ''' These shadowed members are hidden from the designer and the code editor and are not
    ''' serialized, yet they still forward to the base class. AutoScroll is already switched on by
    ''' the constructor.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Shadows Property AutoScroll() As Boolean
        Get
            Return MyBase.AutoScroll
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoScroll = Value
        End Set
    End Property

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Shadows Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            MyBase.Font = Value
        End Set
    End Property

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Shadows Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
        End Set
    End Property
#End Region
End Class 'End of Brarevia.NetThumbnail.NetThumbnail class
