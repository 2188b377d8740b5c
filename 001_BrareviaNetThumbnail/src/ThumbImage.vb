''' <summary>
''' a picturebox inherited control displaying thumbnail images
''' </summary>
<ComponentModel.ToolboxItem(False)> _
<ComponentModel.DesignTimeVisible(False)> _
Public Class ThumbImage
    Inherits PictureBox

    ''' <summary>
    ''' initialisation
    ''' </summary>
    Friend Sub New(ByVal oThumbnail As NetThumbnail, ByVal sFileName As String)
        ' Keeps the owning NetThumbnail in a WithEvents field, so this instance is subscribed to
        ' the owner's ImageClick event from construction on. The control is made square at the
        ' owner's ThumSize, and Zoom scales the image to fit while keeping its aspect ratio.
        m_Thumnail = oThumbnail
        Me.SizeMode = PictureBoxSizeMode.Zoom
        Me.Size = New Size(m_Thumnail.ThumSize, m_Thumnail.ThumSize)
        Me.BackColor = m_Thumnail.ThumbBackColor
        ' In async mode the constructor returns before the file is read and the image appears once
        ' loading finishes. Otherwise Load blocks until the file is read.
        If m_Thumnail.AsyncMode Then
            Me.WaitOnLoad = False
            Me.LoadAsync(sFileName)
        Else
            'LoadAsync won't load animated Images hence the accurate but less performing way
            Me.WaitOnLoad = True
            Me.Load(sFileName)
        End If
    End Sub
    ''' <summary>
    ''' current index
    ''' </summary>
    Friend Property Index As Integer = -1
    ''' <summary>
    ''' set to true when mouse is over control
    ''' </summary>
    Private m_MouseOver As Boolean = False
    ''' <summary>
    ''' true if mouse is over control
    ''' </summary>
    ReadOnly Property MouseOver As Boolean
        Get
            Return m_MouseOver
        End Get
    End Property
    ''' <summary>
    ''' set to true when control is selected
    ''' </summary>
    Private m_Selected As Boolean = False
    ''' <summary>
    ''' true if control is selected
    ''' </summary>
    Property Selected As Boolean
        Friend Set(ByVal value As Boolean)
            m_Selected = value
            ' Invalidate forces a repaint so the selection border appears or disappears as soon as
            ' the flag changes.
            Me.Invalidate()
        End Set
        Get
            Return m_Selected
        End Get
    End Property
    ''' <summary>
    ''' the owner
    ''' </summary>
    Private WithEvents m_Thumnail As NetThumbnail = Nothing
    ''' <summary>
    ''' Picked up image click event
    ''' </summary>
    Private Sub m_Thumnail_ImageClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage) Handles m_Thumnail.ImageClick
        ' The owner raises ImageClick once, and every ThumbImage subscribed to that owner handles
        ' it. The clicked instance selects itself and all the others deselect, which keeps at most
        ' one thumbnail of an owner drawn as selected through this path.
        If sender Is m_Thumnail AndAlso oThumbImage Is Me Then
            Me.Selected = True
        Else
            Me.Selected = False
        End If

    End Sub
    ''' <summary>
    ''' the owner
    ''' </summary>
    ReadOnly Property Thumnail As NetThumbnail
        Get
            Return m_Thumnail
        End Get
    End Property
    ''' <summary>
    ''' event handler for painting
    ''' </summary>
    ''' <param name="e">event arguments</param>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim oRect As Rectangle
        ' The base call paints the image first, so everything drawn below lies on top of the
        ' picture.
        MyBase.OnPaint(e)
        If Not m_Thumnail Is Nothing Then
            If m_Selected Then
                ' A 2 pixel pen is centred on the rectangle's edge, so insetting by 1 keeps the
                ' whole stroke inside the control. For a 100x100 thumbnail the rectangle is
                ' (1,1,98,98), and the stroke spans from pixel 0 to 99 on each axis.
                oRect = New Rectangle(1, 1, Me.Width - 2, Me.Height - 2)
                Using oPen As New Pen(m_Thumnail.ThumbSelectedColor, 2)
                    e.Graphics.DrawRectangle(oPen, oRect)
                End Using
            Else
                ' Hover effects apply only to unselected thumbnails. The ForeGround part is a
                ' colour tint with alpha 100 painted over the image, and the Glass part is a white
                ' gradient.
                If m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassAndForeGround Then
                    If m_MouseOver Then
                        Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)

                        ' The gradient rectangle is 2.5 times the control height, and only its top
                        ' 40% falls inside the control. The visible sheen fades from alpha 180 at
                        ' the top to about 140 at the bottom: 180 - (180 - 80) * 0.4 = 140. For a
                        ' 100 pixel tall thumbnail the gradient runs over 250 pixels and is
                        ' clipped at 100.
                        Dim rect2 As New Rectangle(0, 0, Me.Width, CInt(Me.Height * 2.5))

                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, rect)
                        End Using

                        Dim linGrBrush As New Drawing2D.LinearGradientBrush(rect2, Color.FromArgb(180, 255, 255, 255), Color.FromArgb(80, 255, 255, 255), Drawing2D.LinearGradientMode.Vertical)
                        e.Graphics.FillRectangle(linGrBrush, rect2)
                        linGrBrush.Dispose()
                    End If

                ElseIf m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.ForeGroundOnly Then
                    If m_MouseOver Then
                        Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)

                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, rect)
                        End Using
                    End If
                ElseIf m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassOnly Then
                    If m_MouseOver Then
                        Dim rect2 As New Rectangle(0, 0, Me.Width, CInt(Me.Height * 2.5))
                        Dim linGrBrush As New Drawing2D.LinearGradientBrush(rect2, Color.FromArgb(180, 255, 255, 255), Color.FromArgb(80, 255, 255, 255), Drawing2D.LinearGradientMode.Vertical)
                        e.Graphics.FillRectangle(linGrBrush, rect2)
                        linGrBrush.Dispose()
                    End If
                ElseIf m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassAndBackGround Then
                    If m_MouseOver Then
                        Dim rect2 As New Rectangle(0, 0, Me.Width, CInt(Me.Height * 2.5))
                        Dim linGrBrush As New Drawing2D.LinearGradientBrush(rect2, Color.FromArgb(180, 255, 255, 255), Color.FromArgb(80, 255, 255, 255), Drawing2D.LinearGradientMode.Vertical)
                        e.Graphics.FillRectangle(linGrBrush, rect2)
                        linGrBrush.Dispose()
                    End If
                End If
                ' Unselected thumbnails get a 1 pixel border in the owner's border colour. For a
                ' width of 100 the rectangle spans x from 0 to 98.
                oRect = New Rectangle(0, 0, Me.Width - 2, Me.Height - 2)
                Using oPen As New Pen(m_Thumnail.ThumbBorderColor, 1)
                    e.Graphics.DrawRectangle(oPen, oRect)
                End Using
            End If
        End If
    End Sub
    ''' <summary>
    ''' event handler for background painting
    ''' </summary>
    ''' <param name="e">event arguments</param>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' This runs before the image is drawn, so a tint painted here sits beneath the picture. It
        ' shows only where the zoomed image does not cover the control, such as letterbox margins,
        ' or through transparent pixels.
        MyBase.OnPaintBackground(e)
        If Not m_Thumnail Is Nothing Then
            If Not m_Selected Then
                ' Only the two BackGround modes act here, and only while the mouse is over an
                ' unselected thumbnail, matching the conditions used in OnPaint.
                If m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassAndBackGround Then
                    If m_MouseOver Then
                        Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)

                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, rect)
                        End Using
                    End If

                ElseIf m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.BackGroundOnly Then
                    If m_MouseOver Then
                        Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)

                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, rect)
                        End Using
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' event handler for disposed
    ''' </summary>
    ''' <param name="sender">event sender</param>
    ''' <param name="e">event arguments</param>
    Private Sub ThumbImage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Setting a WithEvents field to Nothing detaches the ImageClick handler, so a disposed
        ' thumbnail no longer reacts to the owner's clicks. The Nothing checks in the other
        ' handlers rely on this reset.
        m_Thumnail = Nothing
    End Sub
    ''' <summary>
    ''' event handler for double click
    ''' </summary>
    ''' <param name="sender">event sender</param>
    ''' <param name="e">event arguments</param>
    Private Sub ThumbImage_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        If Not m_Thumnail Is Nothing Then
            ' Double clicks are passed to the owner together with this instance, so the owner can
            ' tell which thumbnail was activated.
            m_Thumnail.OnImageDoubleClick(Me)
        End If
    End Sub
    ''' <summary>
    ''' event handler for mouse down
    ''' </summary>
    ''' <param name="sender">event sender</param>
    ''' <param name="e">event arguments</param>
    Private Sub ThumbImage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Only the left button changes selection. This instance is assigned to the owner's
        ' SelectedThumbImage, and the control does not set its own Selected flag here.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If Not m_Thumnail Is Nothing Then
                m_Thumnail.SelectedThumbImage = Me
            End If
        End If
    End Sub
    ''' <summary>
    ''' event handler for mouse enter
    ''' </summary>
    ''' <param name="sender">event sender</param>
    ''' <param name="e">event arguments</param>
    Private Sub ThumbImage_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        ' The hover flag drives both paint passes. Invalidate makes them redraw with the
        ' highlight.
        m_MouseOver = True
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' event handler for mouse leave
    ''' </summary>
    ''' <param name="sender">event sender</param>
    ''' <param name="e">event arguments</param>
    Private Sub ThumbImage_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        ' Clearing the flag and invalidating removes the hover tint and glass on the next paint.
        m_MouseOver = False
        Me.Invalidate()
    End Sub

End Class
