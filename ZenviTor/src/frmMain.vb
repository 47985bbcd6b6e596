''' <summary>
''' Finds a window by class and title filters and records it into an AVI file, one frame per timer
''' tick. btnFind builds an enumWindowManaged and fills lvwWindows from its ReturnProcess event,
''' each row holding the window handle as text. btnStart parses the selected row's handle back,
''' sizes frames from the window rectangle and opens an AVICapture; each tmrCapture tick then paints
''' the window into a bitmap and adds it, until btnStop closes the file. _hWindow, _iWidth and
''' _iHeight are set by btnStart and read on every tick, so a start must come before any tick, and
''' _uCODEC carries btnCodec's choice into the next start.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' WithEvents wires _oEnum_ReturnProcess to whichever instance btnFind last assigned; the
    ''' events fire inside startEnum, so the list is filled before btnFind_Click returns.
    ''' </summary>
    Private WithEvents _oEnum As enumWindowManaged
    Private _oCapture As AVICapture.AVICapture
    ''' <summary>
    ''' The compression options that the next recording passes to AVICapture; btnCodec replaces them.
    ''' </summary>
    Private _uCODEC As New AVICapture.AVI_APIs.AVICOMPRESSOPTIONS_CLASS
    Private _hWindow As IntPtr
    Private _iWidth As Integer
    Private _iHeight As Integer

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.webcam
        showStatus(False)
    End Sub

    ''' <summary>
    ''' While recording only Stop is enabled, so a second capture cannot be opened over _oCapture;
    ''' when idle only Start is enabled, and Load calls this, so Stop cannot run before a capture
    ''' exists.
    ''' </summary>
    Private Sub showStatus(bRecording As Boolean)
        If bRecording Then
            lblStatus.Image = My.Resources.small_red_sphere.ToBitmap
            lblStatus.Text = "Recording"
        Else
            lblStatus.Image = My.Resources.small_green_sphere.ToBitmap
            lblStatus.Text = "Idle"
        End If
        btnStart.Enabled = Not bRecording
        btnStop.Enabled = bRecording
    End Sub

    Private Sub btnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click
        lvwWindows.Items.Clear()
        ' With both child filters empty, matching top-level windows are listed themselves; any
        ' child text switches to the child constructor, which lists their matching descendants
        ' instead.
        If txtChildClass.Text = "" AndAlso txtChildTitle.Text = "" Then
            _oEnum = New enumWindowManaged(txtClass.Text, txtTitle.Text, chkVisible.Checked)
        Else
            _oEnum = New enumWindowManaged(txtClass.Text, txtTitle.Text, txtChildClass.Text, txtChildTitle.Text, chkVisible.Checked)
        End If
        _oEnum.startEnum()
    End Sub

    Private Sub _oEnum_ReturnProcess(hWindow As IntPtr, strWindowText As String) Handles _oEnum.ReturnProcess
        ' Column 0 is the handle as decimal text, which btnStart turns back into a handle with
        ' CLng; column 1 is the title, which for a child match is its parent's.
        lvwWindows.Items.Add(hWindow.ToString).SubItems.Add(strWindowText)
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' With no row selected the click does nothing.
        If lvwWindows.SelectedItems.Count = 0 Then Exit Sub

        Dim rWindow As SC_APIs.RECT
        _hWindow = New IntPtr(CLng(lvwWindows.SelectedItems(0).Text))
        SC_APIs.GetWindowRect(_hWindow, rWindow)
        ' Frame size is the window rectangle's size, for example Left 100 and Right 420 give a
        ' width of 320; later resizes of the window are not picked up.
        _iWidth = rWindow.Right - rWindow.Left
        _iHeight = rWindow.Bottom - rWindow.Top
        Try
            ' A failing constructor shows its message and returns before the timer starts, so the
            ' status stays Idle and nothing is recorded.
            _oCapture = New AVICapture.AVICapture(txtFile.Text, CInt(nudRate.Value), _iWidth, _iHeight, _uCODEC)
        Catch ex As AVICapture.AVICaptureException
            MessageBox.Show(ex.Message, Me.Text)
            Exit Sub
        End Try
        ' Integer division: a rate of 10 gives a 100 ms interval, while a rate of 3 gives 333 ms,
        ' slightly faster than asked.
        tmrCapture.Interval = 1000 \ CInt(nudRate.Value)
        tmrCapture.Start()
        showStatus(True)
    End Sub

    Private Sub tmrCapture_Tick(sender As Object, e As EventArgs) Handles tmrCapture.Tick
        ' A fresh 24-bit bitmap each tick, at the size measured at start.
        Using bFrame As New Bitmap(_iWidth, _iHeight, Imaging.PixelFormat.Format24bppRgb)
            Using gFrame As Graphics = Graphics.FromImage(bFrame)
                Dim hdc As IntPtr = gFrame.GetHdc()
                SC_APIs.PrintWindow(_hWindow, hdc, 0)
                ' The device context is released and the Graphics disposed before addFrame reads
                ' the bitmap.
                gFrame.ReleaseHdc(hdc)
            End Using
            _oCapture.addFrame(bFrame)
        End Using
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        ' The timer stops first so that no tick adds a frame after the file is closed.
        tmrCapture.Stop()
        _oCapture.closeAVI()
        showStatus(False)
    End Sub

    Private Sub btnCodec_Click(sender As Object, e As EventArgs) Handles btnCodec.Click
        ' returnCODEC needs an open file to describe; a scratch file serves and is removed after.
        Dim strScratch As String = IO.Path.GetTempFileName()
        ' A 1 by 1 capture is enough here, and the current _uCODEC is passed in as the starting
        ' choice.
        Dim uCODEC As AVICapture.AVI_APIs.AVICOMPRESSOPTIONS_CLASS =
            New AVICapture.AVICapture(strScratch, CInt(nudRate.Value), 1, 1, _uCODEC).returnCODEC()
        IO.File.Delete(strScratch)
        ' A Nothing result leaves the earlier options in place.
        If uCODEC IsNot Nothing Then _uCODEC = uCODEC
    End Sub
End Class
