Imports ZenviTor

Public Class WindowTests
    <Fact>
    Public Sub childFiltersReportDescendantsUnderTheParentTitle()
        Using wTest As New TestWindow()
            Dim lstFound As New List(Of String)
            ' The lower-case "xmessage" still matches the window class, and the empty child
            ' filters match every visible descendant.
            Dim oEnum As New enumWindowManaged("xmessage", wTest.Title, "", "", True)
            AddHandler oEnum.ReturnProcess, Sub(hWindow, strTitle) lstFound.Add(strTitle)
            oEnum.startEnum()
            ' xmessage's shell holds a form, a label and a button.
            Assert.True(lstFound.Count >= 3)
            ' Each report carries the parent's title, never the child's own.
            Assert.All(lstFound, Sub(strTitle) Assert.Equal(wTest.Title, strTitle))
        End Using
    End Sub

    <Fact>
    Public Sub printWindowCopiesTheWindowPixels()
        Using wTest As New TestWindow()
            Dim rWindow As SC_APIs.RECT
            Assert.NotEqual(0, SC_APIs.GetWindowRect(wTest.Handle, rWindow))
            Using bFrame As New Bitmap(rWindow.Right - rWindow.Left, rWindow.Bottom - rWindow.Top, Imaging.PixelFormat.Format24bppRgb)
                Using gFrame As Graphics = Graphics.FromImage(bFrame)
                    ' Red is filled first, so any pixel PrintWindow leaves unpainted stays red.
                    gFrame.Clear(Color.Red)
                    Dim hdc As IntPtr = gFrame.GetHdc()
                    ' A non-zero return counts as success.
                    Assert.NotEqual(0, SC_APIs.PrintWindow(wTest.Handle, hdc, 0))
                    gFrame.ReleaseHdc(hdc)
                End Using
                ' xmessage draws dark text on a light background, over all of the red.
                Dim lstColours As New HashSet(Of Integer)
                ' Every distinct colour in the frame is collected.
                For x As Integer = 0 To bFrame.Width - 1
                    For y As Integer = 0 To bFrame.Height - 1
                        lstColours.Add(bFrame.GetPixel(x, y).ToArgb())
                    Next
                Next
                Assert.DoesNotContain(Color.Red.ToArgb(), lstColours)
                Assert.Contains(Color.Black.ToArgb(), lstColours)
                Assert.Contains(Color.White.ToArgb(), lstColours)
            End Using
        End Using
    End Sub
End Class
