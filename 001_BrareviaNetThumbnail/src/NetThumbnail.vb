' Shows a scrollable strip of image thumbnails, one ThumbImage child control per file, loaded with
' AddFromFile or by scanning a folder with AddFromFolder. The ControlAdded and ControlRemoved
' handlers number the children by position, raise ImageAdded and ImageRemoved, and only allow
' ThumbImage children. Colour, size and tooltip settings are stored here and pushed to every
' child, or the children are repainted, when a setting changes. One ToolTip holds the text for all
' thumbs, and the selected thumb is kept in a field that a removal can move.
Imports System.ComponentModel
Imports Resources2

<DefaultEvent("ImageClick"), DefaultProperty("SelectedThumbImage"), ToolboxBitmap(GetType(NetThumbnail), "NetThumbnail.bmp")> Public Class NetThumbnail

    Private m_AsyncMode As Boolean = True
    Private m_ImagesExtensions As String = ResourceStrings.GetString(1773)
    Private m_SelectedThumbImage As ThumbImage = Nothing
    Private m_ThumbBackColor As Color = Color.FromKnownColor(KnownColor.Window)
    Private m_ThumbBorderColor As Color = Color.FromKnownColor(KnownColor.WindowFrame)
    Private m_ThumbHighlightColor As Color = Color.FromKnownColor(KnownColor.Highlight)
    ''' <summary>
    ''' Controls how the selected thumb is highlighted. The setter only triggers a repaint.
    ''' </summary>
    Private m_ThumbHighLightMode As HighliteModeEnum = HighliteModeEnum.GlassOnly
    Private m_ThumbSelectedColor As Color = Color.Red
    Private m_ThumbTooltips As Boolean = True
    ''' <summary>
    ''' Edge length in pixels of each square thumb box. The ThumSize setter keeps it at 8 or more.
    ''' </summary>
    Private m_ThumSize As Integer = 100
    ''' <summary>
    ''' One ToolTip shared by every thumb. It is created in the constructor and disposed in
    ''' pvDispose, after which it is Nothing.
    ''' </summary>
    Private m_Tooltip As ToolTip = Nothing

    Public Enum HighliteModeEnum As Integer
        GlassOnly = 0
        GlassAndForeGround = 2
        GlassAndBackGround = 4
        ForeGroundOnly = 6
        BackGroundOnly = 8
    End Enum

    Public Event ImageAdded(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)
    Public Event ImageClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)
    Public Event ImageDoubleClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)
    Public Event ImageRemoved(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage)

    Public Sub New()

        MyBase.New()

        'This call is required by the Designer.
        InitializeComponent()

        ' Scrolling must stay on, because ScrollControlIntoView is used to bring new and selected
        ' thumbs into view; the shadowed AutoScroll property hides this setting from the designer.
        MyBase.AutoScroll = True
        MyBase.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Window)
        m_Tooltip = New ToolTip
    End Sub

#Region " Properties "

    <DefaultValue(True), Category("NetThumbnail"), Description("Gets/Sets if thumb images must be loaded asynchronously (more fast)")> _
    Public Property AsyncMode() As Boolean
        Get
            Return m_AsyncMode
        End Get
        Set(ByVal value As Boolean)
            m_AsyncMode = value
        End Set
    End Property

    <DefaultValue(".bmp|.gif|.ico|.jpg|.jpeg|.wmf|.png|.tiff|.tif"), Description("Gets/Sets a string that rappresent estensions file images (separated by a pipe character) that can be displayed into control. The syntax is .ext1|.ext2| ... .extN. For ex.: .bmp|.jpg dispay only bitmap and jpeg images files type."), Category("NetThumbnail")> _
    Public Property ImagesExtensions() As String
        Get
            Return m_ImagesExtensions
        End Get
        Set(ByVal value As String)
            ' An unchanged value is ignored. Otherwise the value is rebuilt from scratch and
            ' stored only at the end, so a rejected extension leaves the old list in place.
            If value <> m_ImagesExtensions Then
                Dim asExtensions(-1) As String
                Dim sExtensions As String = ""

                ' Each piece is trimmed and lowercased, blank pieces are skipped, and a piece must
                ' match one of the nine accepted resource strings. For example, " .JPG " is stored
                ' as ".jpg", while any unknown extension throws with that extension added to the
                ' message.
                asExtensions = Split(value, ResourceStrings.GetString(1422))
                For i As Integer = 0 To asExtensions.Length - 1
                    If Not IsNothing(asExtensions) AndAlso asExtensions(i).Trim.Length > 0 Then
                        Select Case asExtensions(i).Trim.ToLower
                            Case ResourceStrings.GetString(1611), ResourceStrings.GetString(1620), ResourceStrings.GetString(1629), _
                                 ResourceStrings.GetString(1638), ResourceStrings.GetString(1647), ResourceStrings.GetString(1658), _
                                 ResourceStrings.GetString(1667), ResourceStrings.GetString(1676), ResourceStrings.GetString(1687)
                                If sExtensions.Length > 0 Then
                                    sExtensions &= ResourceStrings.GetString(1422)
                                End If
                                sExtensions &= asExtensions(i).Trim.ToLower
                            Case Else
                                Throw New Exception(ResourceStrings.GetString(1696) & asExtensions(i).Trim.ToLower)
                        End Select
                    End If
                Next

                ' If no piece was accepted, for example for an empty string, the list falls back
                ' to the same default the field starts with.
                If sExtensions.Length = 0 Then
                    sExtensions = ResourceStrings.GetString(1773)
                End If
                m_ImagesExtensions = sExtensions
            End If
        End Set
    End Property

    <Browsable(False), Description("Gets currently selected ThumbImage object."), Category("NetThumbnail")> _
    Public Property SelectedThumbImage() As ThumbImage
        Get
            Return m_SelectedThumbImage
        End Get
        Friend Set(ByVal value As ThumbImage)
            If value IsNot m_SelectedThumbImage Then
                m_SelectedThumbImage = value
                Me.ScrollControlIntoView(m_SelectedThumbImage)
                RaiseEvent ImageClick(Me, m_SelectedThumbImage)
            End If
        End Set
    End Property

    <Category("NetThumbnail"), Description("Gets/Sets the background colour of thumb images"), DefaultValue(GetType(Color), "Window")> _
    Public Property ThumbBackColor() As Color
        Get
            Return m_ThumbBackColor
        End Get
        Set(ByVal value As Color)
            ' The colour is copied onto every child. SuspendLayout and ResumeLayout group the
            ' changes into a single layout pass.
            If m_ThumbBackColor <> value Then
                m_ThumbBackColor = value
                Me.SuspendLayout()
                For Each oControl As Control In Me.Controls
                    oControl.BackColor = m_ThumbBackColor
                Next
                Me.ResumeLayout()
            End If
        End Set
    End Property

    <Category("NetThumbnail"), DefaultValue(GetType(Color), "WindowFrame"), Description("Gets/Sets the color used to draw border of thumb images")> _
    Public Property ThumbBorderColor() As Color
        Get
            Return m_ThumbBorderColor
        End Get
        Set(ByVal value As Color)
            ' Invalidate(True) repaints this control and all its children, so the new colour shows
            ' without touching each thumb.
            If m_ThumbBorderColor <> value Then
                m_ThumbBorderColor = value
                Me.Invalidate(True)
            End If
        End Set
    End Property

    <Description("Gets/Sets the colour used to highlight a ThumbImage object when mouse is over it."), Category("NetThumbnail"), DefaultValue(GetType(Color), "Highlight")> _
    Public Property ThumbHighlightColor() As Color
        Get
            Return m_ThumbHighlightColor
        End Get
        Set(ByVal value As Color)
            If m_ThumbHighlightColor <> value Then
                m_ThumbHighlightColor = value
                Me.Invalidate(True)
            End If
        End Set
    End Property

    <Description("Gets/Sets the mode used to highlight currently selected ThumbImage object (see HighliteModeEnum enumeration)."), DefaultValue(GetType(HighliteModeEnum), "GlassOnly"), Category("NetThumbnail")> _
    Public Property ThumbHighLightMode() As HighliteModeEnum
        Get
            Return m_ThumbHighLightMode
        End Get
        Set(ByVal value As HighliteModeEnum)
            If m_ThumbHighLightMode <> value Then
                m_ThumbHighLightMode = value
                Me.Invalidate(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the live Controls collection rather than a copy, so adding or removing through it
    ''' runs the same ControlAdded and ControlRemoved handlers.
    ''' </summary>
    <Category("NetThumbnail"), Browsable(False), Description("Gets the collection of current ThumbImage objects loaded")> _
    Public ReadOnly Property ThumbImages() As Control.ControlCollection
        Get
            Return Me.Controls
        End Get
    End Property

    <Category("NetThumbnail"), DefaultValue(GetType(Color), "Red"), Description("Gets/Sets the colour used to draw border of currently selected ThumbImage object.")> _
    Public Property ThumbSelectedColor() As Color
        Get
            Return m_ThumbSelectedColor
        End Get
        Set(ByVal value As Color)
            If m_ThumbSelectedColor <> value Then
                m_ThumbSelectedColor = value
                Me.Invalidate(True)
            End If
        End Set
    End Property

    <Category("NetThumbnail"), Description("Gets/Sets if tooltip informations must be shown for thumb images"), DefaultValue(True)> _
    Public Property ThumbTooltips() As Boolean
        Get
            Return m_ThumbTooltips
        End Get
        Set(ByVal value As Boolean)
            ' Turning tooltips on rebuilds the text for every thumb. Turning them off sets each
            ' thumb's text to an empty string instead of removing the ToolTip.
            If m_ThumbTooltips <> value Then
                m_ThumbTooltips = value
                For Each oControl As Control In Me.Controls
                    Dim oThumbImage As ThumbImage = CType(oControl, ThumbImage)
                    If m_ThumbTooltips Then
                        pvSetTooltip(oThumbImage)
                    Else
                        m_Tooltip.SetToolTip(oThumbImage, "")
                    End If
                Next
            End If
        End Set
    End Property

    <DefaultValue(100), Category("NetThumbnail"), Description("Gets/Sets the thumb image box size (this values can't less than 8)")> _
    Public Property ThumSize() As Integer
        Get
            Return m_ThumSize
        End Get
        Set(ByVal value As Integer)
            ' Values below 8 are raised to 8, so setting 5 stores 8. Every child is then resized
            ' to the new square size in one layout pass.
            If m_ThumSize <> value Then
                If value < 8 Then
                    value = 8
                End If
                m_ThumSize = value
                Me.SuspendLayout()
                For Each oControl As Control In Me.Controls
                    oControl.Size = New Size(m_ThumSize, m_ThumSize)
                Next
                Me.ResumeLayout()
            End If
        End Set
    End Property

    <Category("NetThumbnail"), Description("Gets the tooltip control associated to this NetThumbnail control used to display thumbs images tooltips")> _
    Public ReadOnly Property Tooltip() As ToolTip
        Get
            Return m_Tooltip
        End Get
    End Property

    ''' <summary>
    ''' The shadowed AutoScroll, Font and ForeColor keep the base behaviour but are hidden from the
    ''' property grid, from IntelliSense and from designer serialization.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property AutoScroll() As Boolean
        Get
            Return MyBase.AutoScroll
        End Get
        Set(ByVal value As Boolean)
            MyBase.AutoScroll = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Shadows Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            MyBase.Font = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The text starts with the image location. If an image is loaded, it adds the pixel count, the
    ''' width and height, and the vertical then horizontal resolution, with resource-string
    ''' separators between them. A 640 by 480 image gives a count of 307200.
    ''' </summary>
    Private Sub pvSetTooltip(ByVal oThumbImage As ThumbImage)
        Dim sToolTip As String = oThumbImage.ImageLocation

        ' Any exception while reading the image is swallowed. The Finally block still assigns
        ' whatever text was built so far, so at minimum the location is shown.
        Try
            If Not oThumbImage.Image Is Nothing Then
                sToolTip &= ResourceStrings.GetString(1573)
                sToolTip = sToolTip & CLng(oThumbImage.Image.PhysicalDimension.Width * oThumbImage.Image.PhysicalDimension.Height).ToString & ResourceStrings.GetString(1578)
                sToolTip = sToolTip & oThumbImage.Image.PhysicalDimension.Width.ToString & ResourceStrings.GetString(1595) & oThumbImage.Image.PhysicalDimension.Height.ToString & ResourceStrings.GetString(1573)
                sToolTip = sToolTip & oThumbImage.Image.VerticalResolution & ResourceStrings.GetString(1595) & oThumbImage.Image.HorizontalResolution & ResourceStrings.GetString(1602)
            End If
        Catch
        Finally
            Me.m_Tooltip.SetToolTip(oThumbImage, sToolTip)
        End Try
    End Sub

    ''' <summary>
    ''' Removing a control that is not a child is ignored. Removing a child runs
    ''' NetThumbnail_ControlRemoved, which renumbers the rest and disposes the removed thumb.
    ''' </summary>
    Public Sub RemoveThumb(ByVal oThumbImage As ThumbImage)
        If Me.Controls.Contains(oThumbImage) Then
            Me.Controls.Remove(oThumbImage)
        End If
    End Sub

    Public Sub AddFromFolder(ByVal FolderPath As String)
        AddFromFolder(FolderPath, False)
    End Sub

    ''' <summary>
    ''' A file is added only if its lowercased extension, including the dot, appears in
    ''' GetExtensions; the stored list is always lowercase. With IncludeSubFolders, each subfolder
    ''' is searched depth-first by the same method, after the files of the current folder.
    ''' </summary>
    Public Sub AddFromFolder(ByVal FolderName As String, ByVal IncludeSubFolders As Boolean)

        Dim asFileList() As String = System.IO.Directory.GetFiles(FolderName)
        Dim asImagesExtensions(-1) As String

        asImagesExtensions = Me.GetExtensions
        For Each oFile As String In asFileList
            If Array.IndexOf(asImagesExtensions, IO.Path.GetExtension(oFile).ToLower) <> -1 Then
                Me.AddFromFile(oFile)
            End If
        Next

        If IncludeSubFolders Then
            Dim asDirList() As String = System.IO.Directory.GetDirectories(FolderName)
            For Each oDir As String In asDirList
                Me.AddFromFolder(oDir, IncludeSubFolders)
            Next
        End If

        ' LicenseCheck runs once per folder level outside design mode, on top of the check
        ' AddFromFile makes for each file.
        If Not Me.DesignMode Then
            License.LicenseCheck()
        End If
    End Sub

    ''' <summary>
    ''' Has the same signature as AddFromFile, so a call from a worker thread can be re-run on the
    ''' UI thread.
    ''' </summary>
    Public Delegate Sub AddThumbCallback(ByVal sFileName As String)


    Public Sub AddFromFile(ByVal FileUrl As String)


        ' When called from another thread, Invoke re-runs this method on the control's thread and
        ' blocks until it returns. Child controls must be created and added on that thread.
        If Me.InvokeRequired Then
            Dim d As New AddThumbCallback(AddressOf AddFromFile)
            Me.Invoke(d, New Object() {FileUrl})
        Else

            Dim oNewImage As New ThumbImage(Me, FileUrl)

            ' Adding the control runs NetThumbnail_ControlAdded, which sets the index and raises
            ' ImageAdded. The tooltip is set only after that event, so ImageAdded handlers see a
            ' thumb with no tooltip text yet.
            Me.Controls.Add(oNewImage)

            If m_ThumbTooltips Then
                pvSetTooltip(oNewImage)
            End If
            If Not Me.DesignMode Then
                License.LicenseCheck()
            End If


        End If
    End Sub

    ''' <summary>
    ''' Splits the stored list with the same separator the ImagesExtensions setter uses to join it.
    ''' </summary>
    Public Function GetExtensions() As String()
        Return Split(m_ImagesExtensions, ResourceStrings.GetString(1422))
    End Function

    ''' <summary>
    ''' Compares the locations in upper case, so the match ignores letter case. It returns the first
    ''' match in child order, or Nothing if there is none.
    ''' </summary>
    Public Function FindThumbImage(ByVal FileName As String) As ThumbImage
        For Each oThumbImage As ThumbImage In Me.Controls
            If oThumbImage.ImageLocation.ToUpper = FileName.ToUpper Then
                Return oThumbImage
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Clearing removes every child and raises ControlRemoved for each one, so each removal raises
    ''' ImageRemoved and disposes the thumb.
    ''' </summary>
    Public Sub Clear()
        Me.Controls.Clear()
    End Sub

    Private Sub NetThumbnail_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded

        If TypeOf e.Control Is ThumbImage Then
            With CType(e.Control, ThumbImage)
                ' New children are added at the end of the collection, so the last position is the
                ' new thumb's index. For example, a fourth thumb gets index 3.
                Dim Index As Integer = Me.Controls.Count - 1
                .Index = Index
                Me.ScrollControlIntoView(Me.Controls(Index))
            End With

            RaiseEvent ImageAdded(Me, CType(e.Control, ThumbImage))
        Else
            ' Any other control type is taken out again before the exception is thrown. That
            ' removal runs ControlRemoved, which ignores non-ThumbImage controls.
            Me.Controls.Remove(e.Control)
            Throw New Exception(ResourceStrings.GetString(1425))
        End If
    End Sub

    Private Sub NetThumbnail_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlRemoved
        If TypeOf e.Control Is ThumbImage Then
            Dim ImageIndex As Integer

            With CType(e.Control, ThumbImage)
                ImageIndex = .Index
                ' The collection has already shrunk by this point, so this is the last index after
                ' removal. For example, removing index 2 of five thumbs gives 3, and the thumbs at
                ' positions 2 and 3 get those numbers.
                Dim iLastIndex As Integer = Me.Controls.Count - 1
                ' An index of -1 marks the thumb as no longer in the strip.
                .Index = -1
                ' The thumbnails after the removed one slide down a slot, so they are renumbered.
                For iPos As Integer = ImageIndex To iLastIndex
                    CType(Me.Controls(iPos), ThumbImage).Index = iPos
                Next
                ' The selection moves to the thumb now in the removed slot, or to the last thumb
                ' if that slot is past the end. If at most one thumb remains, the selection is
                ' cleared. The field is written directly, so no ImageClick is raised and nothing
                ' is scrolled into view.
                If iLastIndex > 0 Then
                    If (ImageIndex >= 0) AndAlso (ImageIndex <= iLastIndex) Then
                        Me.m_SelectedThumbImage = TryCast(Me.Controls(ImageIndex), ThumbImage)
                    Else
                        Me.m_SelectedThumbImage = TryCast(Me.Controls(iLastIndex), ThumbImage)
                    End If
                Else
                    Me.m_SelectedThumbImage = Nothing
                End If
            End With

            RaiseEvent ImageRemoved(Me, TryCast(e.Control, ThumbImage))
            ' The thumbnail was made by this control and is of no further use once out of it.
            e.Control.Dispose()
        End If
    End Sub

#Region " Dispose Code "

    ''' <summary>
    ''' Runs when the control is disposed. It releases the shared ToolTip and drops the reference to
    ''' the selected thumb.
    ''' </summary>
    Private Sub NetThumbnail_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        pvDispose()
    End Sub

    Private Sub pvDispose()
        If Not m_Tooltip Is Nothing Then
            m_Tooltip.Dispose()
            m_Tooltip = Nothing
        End If
        If Not m_SelectedThumbImage Is Nothing Then
            m_SelectedThumbImage = Nothing
        End If

    End Sub
#End Region

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)

        ' Taking focus when the pointer enters sends keyboard and mouse-wheel input to this
        ' scrolling control.
        Me.Focus()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' An event can only be raised from inside the class that declares it, so other types in the
    ''' assembly call this method to raise ImageDoubleClick.
    ''' </summary>
    Friend Sub OnImageDoubleClick(ByVal oThumbImage As ThumbImage)
        RaiseEvent ImageDoubleClick(Me, oThumbImage)
    End Sub

End Class
