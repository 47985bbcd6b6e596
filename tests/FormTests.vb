Imports System.IO
Imports ZenviTor

''' <summary>
''' Each test drives frmMain through its controls, as a user does, with the events pumped between
''' steps.
''' </summary>
Public Class FormTests
    ''' <summary>
    ''' One pump lets Load run, setting the icon and the Idle status, before a test reads the
    ''' controls.
    ''' </summary>
    Private Shared Function showForm() As frmMain
        Dim fMain As New frmMain()
        fMain.Show()
        Application.DoEvents()
        Return fMain
    End Function

    ''' <summary>
    ''' Finds the test window by part of its class and title, in other case, and selects it.
    ''' </summary>
    Private Shared Sub selectWindow(fMain As frmMain, wTest As TestWindow)
        ' Class and title are given in a different case from the window's own, so the match must
        ' ignore case; Substring(5) keeps the unique guid part of the title, so row 0 is expected
        ' to be the test window.
        fMain.txtClass.Text = "XMESS"
        fMain.txtTitle.Text = wTest.Title.Substring(5).ToLower()
        fMain.btnFind.PerformClick()
        fMain.lvwWindows.Items(0).Selected = True
    End Sub

    ''' <summary>
    ''' Records the selected window until the timer has ticked iTicks times and reads the file back.
    ''' </summary>
    Private Shared Function record(fMain As frmMain, iTicks As Integer) As AviHeader
        Dim strFile As String = Path.GetTempFileName()
        Dim iTicked As Integer = 0
        ' An extra handler on the form's own timer counts ticks without changing what the form
        ' does per tick.
        AddHandler fMain.tmrCapture.Tick, Sub() iTicked += 1
        fMain.txtFile.Text = strFile
        fMain.btnStart.PerformClick()
        Assert.Equal("Recording", fMain.lblStatus.Text)
        ' Windows Forms timer ticks only run while this thread pumps messages, so the wait pumps
        ' in 10 ms steps instead of just sleeping.
        While iTicked < iTicks
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        ' Stop closes the file, so it is complete before AviHeader reads it.
        fMain.btnStop.PerformClick()
        Assert.Equal("Idle", fMain.lblStatus.Text)
        Dim aviFile As New AviHeader(strFile)
        File.Delete(strFile)
        Return aviFile
    End Function

    <Fact>
    Public Sub startShowsTheWebcamIconAndIdleStatus()
        Using fMain As frmMain = showForm()
            ' The icons are compared by their saved bytes rather than as objects.
            Dim msShown As New MemoryStream(), msWebcam As New MemoryStream()
            fMain.Icon.Save(msShown)
            ZenviTor.My.Resources.webcam.Save(msWebcam)
            Assert.Equal(msWebcam.ToArray(), msShown.ToArray())
            Assert.Equal("Idle", fMain.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub findListsMatchingWindowsAndHiddenOnesOnlyWithoutVisibleOnly()
        ' fHidden is never shown; reading its Handle creates the native window, so a hidden window
        ' whose title contains the test title exists.
        Using wTest As New TestWindow(), fHidden As New Form With {.Text = wTest.Title & " hidden"}, fMain As frmMain = showForm()
            Dim hHidden As IntPtr = fHidden.Handle
            ' An upper-cased filter still matches, as matching ignores case.
            fMain.txtTitle.Text = wTest.Title.ToUpper()
            fMain.btnFind.PerformClick()
            Assert.Equal({wTest.Title, wTest.Title & " hidden"}, titles(fMain))
            Assert.Equal(wTest.Handle.ToString, fMain.lvwWindows.Items(0).Text)
            fMain.chkVisible.Checked = True
            fMain.btnFind.PerformClick()
            ' With visible-only on, the never-shown form drops out.
            Assert.Equal({wTest.Title}, titles(fMain))
        End Using
    End Sub

    Private Shared Function titles(fMain As frmMain) As String()
        ' Titles are sorted so the result does not depend on enumeration order.
        Return fMain.lvwWindows.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub recordingWritesOneFramePerTickAtTheWindowSize()
        Using wTest As New TestWindow(), fMain As frmMain = showForm()
            selectWindow(fMain, wTest)
            Dim aviFile As AviHeader = record(fMain, 3)
            Dim rWindow As SC_APIs.RECT
            SC_APIs.GetWindowRect(wTest.Handle, rWindow)
            Assert.Equal(3, aviFile.Frames)
            ' Frames match the window rectangle measured when Start was pressed.
            Assert.Equal(New Size(rWindow.Right - rWindow.Left, rWindow.Bottom - rWindow.Top), aviFile.FrameSize)
            ' Nothing in the test sets nudRate, so 10 is its starting value.
            Assert.Equal(10, aviFile.Rate)
        End Using
    End Sub

    <Fact>
    Public Sub emptyFileNameShowsTheMessageAndRecordsNothing()
        ' MessageBox.Show blocks inside PerformClick while running its own message loop; tmrAnswer
        ' ticks during that loop, records the box's text and closes it, so the click can return.
        Using wTest As New TestWindow(), fMain As frmMain = showForm(), tmrAnswer As New Timer With {.Interval = 200}
            Dim lstShown As New List(Of String)
            AddHandler tmrAnswer.Tick, Sub()
                                           ' OpenForms is copied first because closing a form
                                           ' changes it during the loop.
                                           For Each fOpen As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                               If fOpen IsNot fMain Then
                                                   ' Mono's message box keeps its text in a private field.
                                                   lstShown.Add(CStr(fOpen.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fOpen)))
                                                   fOpen.Close()
                                               End If
                                           Next
                                       End Sub
            tmrAnswer.Start()
            selectWindow(fMain, wTest)
            fMain.txtFile.Text = ""
            fMain.btnStart.PerformClick()
            Assert.Equal({"File name missing"}, lstShown)
            ' The timer never started, so nothing was recorded.
            Assert.False(fMain.tmrCapture.Enabled)
            Assert.Equal("Idle", fMain.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub chosenCodecIsPassedToTheNextRecording()
        Using wTest As New TestWindow(), fMain As frmMain = showForm()
            selectWindow(fMain, wTest)
            ' The default options leave the stream handler as four NUL characters; after btnCodec,
            ' the next file reads "DIB ", showing that the stored options reached the new
            ' AVICapture.
            Assert.Equal(vbNullChar & vbNullChar & vbNullChar & vbNullChar, record(fMain, 1).Handler)
            fMain.btnCodec.PerformClick()
            Assert.Equal("DIB ", record(fMain, 1).Handler)
        End Using
    End Sub
End Class
