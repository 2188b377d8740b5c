' Shows one image file as a square, zoomed thumbnail that belongs to a NetThumbnail, and paints
' its selection frame and mouse-over highlight. The constructor takes size, back color and load
' mode from that owner, and every later paint reads the owner's colors and highlight mode again.
' Mouse enter and leave flip the hover flag and force a repaint. A left press hands this image to
' the owner as SelectedThumbImage, and a double click is forwarded to the owner. The selected flag
' itself changes only in the owner's ImageClick handler, where only the image named in the event
' becomes selected.
Imports System.ComponentModel

<DesignTimeVisible(False)> _
<ToolboxItem(False)> _
Public Class ThumbImage
    Inherits PictureBox

    '------ Members ------

    Private m_Index As Integer = -1
    Private m_MouseOver As Boolean = False
    Private m_Selected As Boolean = False
    ''' <summary>
    ''' WithEvents is required for the Handles clause on the ImageClick handler below; assigning
    ''' Nothing later also detaches that handler.
    ''' </summary>
    Private WithEvents m_Thumnail As NetThumbnail = Nothing

    Friend Sub New(ByVal oThumbnail As NetThumbnail, ByVal sFileName As String)
        MyBase.New()

        m_Thumnail = oThumbnail

        Me.SizeMode = PictureBoxSizeMode.Zoom
        ' Width and height both come from ThumSize, so the box is square and Zoom scales the
        ' picture to fit inside it.
        Me.Size = New System.Drawing.Size(m_Thumnail.ThumSize, m_Thumnail.ThumSize)
        Me.BackColor = m_Thumnail.ThumbBackColor

        ' With AsyncMode the constructor returns before the file is read and the picture appears
        ' once loading ends; otherwise Load blocks until the image is in place.
        If (m_Thumnail.AsyncMode = True) Then
            Me.WaitOnLoad = False
            Me.LoadAsync(sFileName)
        Else
            Me.WaitOnLoad = True
            Me.Load(sFileName)
        End If
    End Sub

    ' -------- Properties -------------

    Friend Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public ReadOnly Property MouseOver() As Boolean
        Get
            Return m_MouseOver
        End Get
    End Property

    Public Property Selected() As Boolean
        Get
            Return m_Selected
        End Get
        Friend Set(ByVal Value As Boolean)
            m_Selected = Value
            Me.Invalidate()
        End Set
    End Property

    Public ReadOnly Property Thumnail() As NetThumbnail
        Get
            Return m_Thumnail
        End Get
    End Property

    '------ Event Handlers --------------

    Private Sub m_Thumnail_ImageClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage) Handles m_Thumnail.ImageClick
        ' Every thumbnail of the owner gets the same event, so if image B is clicked, B sets
        ' itself selected and every other image, such as A, clears its flag.
        If ((sender Is m_Thumnail) AndAlso (oThumbImage Is Me)) Then
            Me.Selected = True
        Else
            Me.Selected = False
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        If (m_Thumnail IsNot Nothing) Then
            If (m_Selected = True) Then
                ' The rectangle is inset by 1 so the 2-pixel pen stays inside the control: a
                ' 100x100 box draws a frame with corners (1,1) and (99,99).
                Dim oRectangle As Rectangle = New Rectangle(1, 1, Me.Width - 2, Me.Height - 2)

                Using oPen As New Pen(m_Thumnail.ThumbSelectedColor, 2.0!)
                    e.Graphics.DrawRectangle(oPen, oRectangle)
                End Using
            Else
                If (m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassAndForeGround) Then
                    If (m_MouseOver = True) Then
                        Dim oRectangle As Rectangle = Nothing

                        ' The gradient rectangle is 2.5 times the control's height, so only its
                        ' top part is visible. Alpha runs from 180 at the top to about 180 -
                        ' 100/2.5 = 140 at the bottom edge, which gives a soft glass sheen.
                        oRectangle = New Rectangle(0, 0, Me.Width, CInt(Me.Height * 2.5))

                        Dim oBrush As Drawing2D.LinearGradientBrush

                        Dim oRectangle2 As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)

                        ' The tint keeps the highlight color's RGB and forces alpha to 100, so the
                        ' image stays visible beneath it.
                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, oRectangle2)
                        End Using

                        oBrush = New Drawing2D.LinearGradientBrush(oRectangle, Color.FromArgb(180, 255, 255, 255), Color.FromArgb(80, 255, 255, 255), Drawing2D.LinearGradientMode.Vertical)
                        e.Graphics.FillRectangle(oBrush, oRectangle)
                        oBrush.Dispose()

                    End If
                ElseIf (m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.ForeGroundOnly) Then
                    If (m_MouseOver = True) Then
                        Dim oRectangle As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)

                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, oRectangle)
                        End Using

                    End If
                ElseIf (m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassOnly) Then
                    If (m_MouseOver = True) Then
                        Dim oBrush As Drawing2D.LinearGradientBrush
                        Dim oRectangle As Rectangle = Nothing

                        oRectangle = New Rectangle(0, 0, Me.Width, CInt(Me.Height * 2.5))
                        oBrush = New Drawing2D.LinearGradientBrush(oRectangle, Color.FromArgb(180, 255, 255, 255), Color.FromArgb(80, 255, 255, 255), Drawing2D.LinearGradientMode.Vertical)

                        e.Graphics.FillRectangle(oBrush, oRectangle)
                        oBrush.Dispose()
                    End If

                ElseIf (m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassAndBackGround) Then
                    ' For this mode OnPaint adds only the glass; the colored tint is painted in
                    ' OnPaintBackground, under the image.
                    If (m_MouseOver = True) Then
                        Dim oBrush As Drawing2D.LinearGradientBrush
                        Dim oRectangle As Rectangle = Nothing

                        oRectangle = New Rectangle(0, 0, Me.Width, CInt(Me.Height * 2.5))
                        oBrush = New Drawing2D.LinearGradientBrush(oRectangle, Color.FromArgb(180, 255, 255, 255), Color.FromArgb(80, 255, 255, 255), Drawing2D.LinearGradientMode.Vertical)

                        e.Graphics.FillRectangle(oBrush, oRectangle)
                        oBrush.Dispose()
                    End If
                End If

                ' Every non-selected thumbnail gets this thin border, whether or not the mouse is
                ' over it. A selected thumbnail shows the thicker selection frame instead.
                Dim oBorderRectangle As Rectangle = New Rectangle(0, 0, Me.Width - 2, Me.Height - 2)

                Using oPen As New Pen(m_Thumnail.ThumbBorderColor, 1.0!)
                    e.Graphics.DrawRectangle(oPen, oBorderRectangle)
                End Using

            End If

        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The base call fills BackColor first, and the tint is drawn on top of it. The image is
        ' painted afterwards, so the tint shows only where the zoomed picture leaves margins or
        ' transparent pixels.
        MyBase.OnPaintBackground(e)

        If (m_Thumnail IsNot Nothing) Then
            If (m_Selected = False) Then
                If (m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.GlassAndBackGround) Then
                    If (m_MouseOver = True) Then
                        Dim oRectangle As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)

                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, oRectangle)
                        End Using
                    End If
                ElseIf (m_Thumnail.ThumbHighLightMode = NetThumbnail.HighliteModeEnum.BackGroundOnly) Then
                    If (m_MouseOver = True) Then
                        Dim oRectangle As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)

                        Using oSolidBrush As New SolidBrush(Color.FromArgb(100, m_Thumnail.ThumbHighlightColor.R, m_Thumnail.ThumbHighlightColor.G, m_Thumnail.ThumbHighlightColor.B))
                            e.Graphics.FillRectangle(oSolidBrush, oRectangle)
                        End Using

                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ThumbImage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Clearing the owner reference unhooks ImageClick. The Nothing checks in painting, double
        ' click and mouse down then skip all owner work.
        m_Thumnail = Nothing
    End Sub

    Private Sub ThumbImage_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        If (m_Thumnail IsNot Nothing) Then
            m_Thumnail.OnImageDoubleClick(Me)
        End If
    End Sub

    Private Sub ThumbImage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            If (m_Thumnail IsNot Nothing) Then
                ' Only the left button selects; other buttons are ignored here.
                m_Thumnail.SelectedThumbImage = Me
            End If
        End If
    End Sub

    Private Sub ThumbImage_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        m_MouseOver = True

        ' Invalidate triggers both paint overrides, so the hover highlight appears or clears on
        ' the next paint.
        Me.Invalidate()
    End Sub

    Private Sub ThumbImage_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        m_MouseOver = False

        Me.Invalidate()
    End Sub

End Class
