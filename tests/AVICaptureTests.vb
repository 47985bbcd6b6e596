Imports System.IO
Imports AVICapture

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives AVICapture directly: the constructor's errors for a missing name and an unopenable path,
''' header fields and pixel layout read back through AviHeader, and a repeated close of an old
''' capture alongside a newer one.
''' </summary>
Public Class AVICaptureTests
    ''' <summary>
    ''' Default options, the same kind frmMain holds before btnCodec is used.
    ''' </summary>
    Private ReadOnly _uCODEC As New AVI_APIs.AVICOMPRESSOPTIONS_CLASS

    <Fact>
    Public Sub emptyFileNameRaisesFileNameMissing()
        Dim ex = Assert.Throws(Of AVICaptureException)(Function() New AVICapture.AVICapture("", 10, 8, 8, _uCODEC))
        Assert.Equal("File name missing", ex.Message)
    End Sub

    <Fact>
    Public Sub failedFileOpenRaisesAVICaptureException()
        ' The folder does not exist, so opening the file fails.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "no such folder", "out.avi")
        Dim ex = Assert.Throws(Of AVICaptureException)(Function() New AVICapture.AVICapture(strFile, 10, 8, 8, _uCODEC))
        Assert.Equal("Failed to open AVI file.", ex.Message)
    End Sub

    <Fact>
    Public Sub writesEachFrameBottomUpAtTheGivenSizeAndRate()
        Dim strFile As String = Path.GetTempFileName()
        ' A width of 101 needs row padding: 101 times 3 is 303 bytes, which rounds up to the next
        ' multiple of four, 304.
        Dim oCapture As New AVICapture.AVICapture(strFile, 25, 101, 50, _uCODEC)
        For i As Integer = 1 To 3
            ' Top row red, the rest blue.
            Using bFrame As New Bitmap(101, 50, Imaging.PixelFormat.Format24bppRgb)
                Using g As Graphics = Graphics.FromImage(bFrame)
                    g.Clear(Color.Blue)
                    g.FillRectangle(Brushes.Red, 0, 0, 101, 1)
                End Using
                oCapture.addFrame(bFrame)
            End Using
        Next
        oCapture.closeAVI()

        Dim aviFile As New AviHeader(strFile)
        File.Delete(strFile)
        Assert.Equal("vids", aviFile.StreamType)
        Assert.Equal(3, aviFile.Frames)
        ' idx1 holds one entry per frame written.
        Assert.Equal(3, aviFile.IndexEntries)
        Assert.Equal(New Size(101, 50), aviFile.FrameSize)
        Assert.Equal(25, aviFile.Rate)
        ' Rows are padded to 304 bytes and stored bottom-up, so the red row comes last.
        Dim bData() As Byte = aviFile.FirstFrame
        Assert.Equal(304 * 50, bData.Length)
        ' The first stored row is the bottom one, blue, in blue-green-red byte order, giving 255,
        ' 0, 0.
        Assert.Equal({CByte(255), CByte(0), CByte(0)}, bData.Take(3))
        ' Row 49 starts at 304 times 49, or 14896 bytes, and holds the red top row as 0, 0, 255.
        Assert.Equal({CByte(0), CByte(0), CByte(255)}, bData.Skip(304 * 49).Take(3))
    End Sub

    <Fact>
    Public Sub closingTwiceLeavesANewerCaptureWriting()
        Dim strFirst As String = Path.GetTempFileName(), strSecond As String = Path.GetTempFileName()
        Dim oFirst As New AVICapture.AVICapture(strFirst, 10, 8, 8, _uCODEC)
        oFirst.closeAVI()
        Dim oSecond As New AVICapture.AVICapture(strSecond, 10, 8, 8, _uCODEC)
        ' The second close of oFirst comes after oSecond is open; oSecond must still record its
        ' frame.
        oFirst.closeAVI()
        Using bFrame As New Bitmap(8, 8, Imaging.PixelFormat.Format24bppRgb)
            oSecond.addFrame(bFrame)
        End Using
        oSecond.closeAVI()
        Dim aviFile As New AviHeader(strSecond)
        File.Delete(strFirst)
        File.Delete(strSecond)
        Assert.Equal(1, aviFile.Frames)
    End Sub
End Class
