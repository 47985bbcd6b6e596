Imports System.IO
Imports System.Text
Imports ZenviTor

''' <summary>
''' The fields of a written AVI file that the tests check, found by their chunk names.
''' </summary>
Public Class AviHeader
    Private ReadOnly _bFile() As Byte
    Private ReadOnly _strText As String

    Public Sub New(strFile As String)
        _bFile = File.ReadAllBytes(strFile)
        ' ASCII maps each byte to one character, so an index found in _strText is also a byte
        ' offset into _bFile.
        _strText = Encoding.ASCII.GetString(_bFile)
    End Sub

    Private Function field(strChunk As String, iOffset As Integer) As Integer
        ' A chunk is a 4-byte name, a 4-byte size and then its data; adding 8 skips to the data,
        ' and iOffset counts from there, always in the first chunk of that name.
        Return BitConverter.ToInt32(_bFile, _strText.IndexOf(strChunk) + 8 + iOffset)
    End Function

    Public ReadOnly Property Frames As Integer
        Get
            ' Offset 16 of the main AVI header is the total frame count.
            Return field("avih", 16)
        End Get
    End Property

    Public ReadOnly Property FrameSize As Size
        Get
            ' strf data is a bitmap info header, with the width at offset 4 and the height at
            ' offset 8.
            Return New Size(field("strf", 4), field("strf", 8))
        End Get
    End Property

    Public ReadOnly Property Rate As Integer
        Get
            ' Rate divided by scale; for example 25 over 1 gives 25, with any fraction dropped.
            Return field("strh", 24) \ field("strh", 20)
        End Get
    End Property

    Public ReadOnly Property StreamType As String
        Get
            ' The stream type is the first four characters of the strh data, and the handler the
            ' next four.
            Return _strText.Substring(_strText.IndexOf("strh") + 8, 4)
        End Get
    End Property

    Public ReadOnly Property Handler As String
        Get
            Return _strText.Substring(_strText.IndexOf("strh") + 12, 4)
        End Get
    End Property

    Public ReadOnly Property IndexEntries As Integer
        Get
            ' Offset -4 reads idx1's own size field; entries are 16 bytes each, so 48 gives 3.
            Return field("idx1", -4) \ 16
        End Get
    End Property

    Public ReadOnly Property FirstFrame As Byte()
        Get
            ' The first "00db" chunk is the first frame of stream 0; its size is read at 4 bytes
            ' in and its data starts at 8.
            Dim iChunk As Integer = _strText.IndexOf("00db")
            Return _bFile.Skip(iChunk + 8).Take(BitConverter.ToInt32(_bFile, iChunk + 4)).ToArray()
        End Get
    End Property
End Class

''' <summary>
''' An xmessage window that the test opens on the current display, shown and drawn.
''' </summary>
Public Class TestWindow
    Implements IDisposable

    Private ReadOnly _pWindow As Process
    ''' <summary>
    ''' A new guid makes each instance's title unique, so searches find only this window.
    ''' </summary>
    Public ReadOnly Title As String = "ZenviTor Test " & Guid.NewGuid().ToString("N")
    Public ReadOnly Handle As IntPtr

    Public Sub New()
        _pWindow = Process.Start("xmessage", "-title """ & Title & """ ""A window to find and record""")
        Dim swWait As Stopwatch = Stopwatch.StartNew()
        Do
            Threading.Thread.Sleep(100)
            ' Polls every 100 ms until the window exists and is visible; after 10 s it kills the
            ' process and throws.
            Handle = SC_APIs.FindWindow("Xmessage", Title)
            If swWait.ElapsedMilliseconds > 10000 Then
                Dispose()
                Throw New TimeoutException(Title)
            End If
        Loop Until Handle <> IntPtr.Zero AndAlso enumWindowManaged.IsWindowVisible(Handle)
        ' The extra wait gives xmessage time to draw, which the pixel test relies on.
        Threading.Thread.Sleep(500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for exit lets the window disappear before the next test starts.
        _pWindow.Kill()
        _pWindow.WaitForExit()
    End Sub
End Class
