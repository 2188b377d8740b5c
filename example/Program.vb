Imports Brarevia.NetThumbnail

''' <summary>
''' Shows the images of the folder named on the command line (subfolders included) and writes
''' each thumbnail event with the tile's file path to standard output.
''' </summary>
Module Program

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to whatever instance is assigned here, so
    ''' all four handlers are wired as soon as Main assigns the control.
    ''' </summary>
    Private WithEvents m_Thumbnail As NetThumbnail

    Sub Main(ByVal asArgs() As String)
        Dim frmMain As New Form
        frmMain.Text = "NetThumbnail example"
        frmMain.Size = New System.Drawing.Size(640, 480)
        m_Thumbnail = New NetThumbnail
        m_Thumbnail.Dock = DockStyle.Fill
        frmMain.Controls.Add(m_Thumbnail)
        ' Loading waits for Shown so tiles go onto a form that already exists on screen. The
        ' folder must be the first command-line argument, and True also takes its subfolders.
        AddHandler frmMain.Shown, Sub() m_Thumbnail.AddFromFolder(asArgs(0), True)
        ' Runs the form's message loop and blocks until the window closes; the control's events
        ' are raised while this loop runs.
        Application.Run(frmMain)
    End Sub

    ''' <summary>
    ''' Each handler only prints the event name and the tile's file path.
    ''' </summary>
    Private Sub m_Thumbnail_ImageAdded(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage) Handles m_Thumbnail.ImageAdded
        Console.WriteLine("ImageAdded " & oThumbImage.ImageLocation)
    End Sub

    Private Sub m_Thumbnail_ImageClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage) Handles m_Thumbnail.ImageClick
        Console.WriteLine("ImageClick " & oThumbImage.ImageLocation)
    End Sub

    Private Sub m_Thumbnail_ImageDoubleClick(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage) Handles m_Thumbnail.ImageDoubleClick
        Console.WriteLine("ImageDoubleClick " & oThumbImage.ImageLocation)
    End Sub

    Private Sub m_Thumbnail_ImageRemoved(ByVal sender As NetThumbnail, ByVal oThumbImage As ThumbImage) Handles m_Thumbnail.ImageRemoved
        Console.WriteLine("ImageRemoved " & oThumbImage.ImageLocation)
    End Sub

End Module
