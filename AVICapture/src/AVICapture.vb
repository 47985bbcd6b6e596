' Writes a sequence of 24-bit bitmaps into an AVI file through the Windows AVIFile library,
' compressing them with codec options supplied by the caller. The constructor stores the frame
' size, rate and codec options, then opens the output file at once. The first addFrame call
' creates the raw stream, wraps it in a compressed stream and sets its bitmap format; each
' addFrame call then writes one frame at the next index. closeAVI releases these objects in
' reverse order of creation. returnCODEC reuses the same stream setup to show the codec selection
' dialog, and failures are raised as AVICaptureException.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging


''' <summary>
''' Automates AVI API under vb.net
''' </summary>
''' <remarks>
''' </remarks>
''' 
Public Class AVICapture

    Private _strCaptureFileName As String
    ''' <summary>
    ''' The AVIFile handle from AVIFileOpenW; zero means no file is open, and closeAVI then skips
    ''' releasing it and AVIFileExit.
    ''' </summary>
    Private _iAVIFileHandle As Int32

    Private _iAVICompressedStreamPtr As IntPtr
    Private _iAVIUncompressedStreamPtr As IntPtr

    ''' <summary>
    ''' Index of the next frame to write. Zero also means the streams have not been built yet, so
    ''' addFrame builds them on its first call.
    ''' </summary>
    Private _iLoopCounter As Int32
    Private _FCCHandler As UInt32
    Private _iFCCType As UInt32

    Private _iRate As Int32
    Private _iWidth As Int32
    Private _iHeight As Int32

    ''' <summary>
    ''' Bytes per row of a 24bpp bitmap at the configured width, measured once in openAVI. GDI+ pads
    ''' each row to a multiple of four bytes, so a width of 10 gives 32 rather than 30. This value
    ''' sets the buffer size, the image size and the write length.
    ''' </summary>
    Private _iFrameStride As Int32
    ''' <summary>
    ''' Serializes addFrame, so frame indices and the shared _bdFrame are never interleaved between
    ''' threads.
    ''' </summary>
    Private _oLock As New Object
    Private _bdFrame As System.Drawing.Imaging.BitmapData

    Private _uAVICompressOpt As AVI_APIs.AVICOMPRESSOPTIONS_CLASS

    Private _strDefaultCODEC As String = "CVID"

    ''' <summary>
    ''' Opens the file during construction, so a bad path fails here. The "=" comparison with
    ''' vbNullString treats both Nothing and an empty string as missing.
    ''' </summary>
    Public Sub New(ByVal strCaptureFileName As String, _
                   ByVal iRate As Int32, ByVal iWidth As Int32, ByVal iHeight As Int32, _
                   ByVal uCODEC As AVI_APIs.AVICOMPRESSOPTIONS_CLASS)

        If strCaptureFileName = vbNullString Then
            Throw New AVICaptureException("File name missing")
        End If

        _strCaptureFileName = strCaptureFileName
        ' FOURCC for video streams, used both for the stream header and for the options handed to
        ' the codec dialog.
        _iFCCType = AVI_APIs.mmioStringToFOURCCA("vids", 0)
        _FCCHandler = uCODEC.fccHandler
        _iRate = iRate
        _iWidth = iWidth
        _iHeight = iHeight
        _uAVICompressOpt = uCODEC

        openAVI()

    End Sub

    Private Sub openAVI()
        'Start by opening the file
        ' Open the movie file for writing....
        Dim iResult As Int32

        ' A throwaway bitmap of the target size is locked only to read the row stride GDI+ uses.
        ' This makes the sizes given to the AVI calls match the layout of the frames that addFrame
        ' locks.
        Dim bFrame As New Bitmap(_iWidth, _iHeight, PixelFormat.Format24bppRgb)
        Dim bdFrame As BitmapData = bFrame.LockBits(New System.Drawing.Rectangle(0, 0, _iWidth, _iHeight), _
                                          ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
        _iFrameStride = bdFrame.Stride
        bFrame.UnlockBits(bdFrame)
        bFrame.Dispose()

        ' AVIFileInit must come before any other AVIFile call. If the open fails, the matching
        ' AVIFileExit is called here, because closeAVI skips it while the handle is still zero.
        AVI_APIs.AVIFileInit()
        iResult = AVI_APIs.AVIFileOpenW(_iAVIFileHandle, _strCaptureFileName, AVI_APIs.OF_CREATE Or AVI_APIs.OF_WRITE, 0)

        If iResult <> 0 Then
            AVI_APIs.AVIFileExit()
            Throw New AVICaptureException("Failed to open AVI file.", iResult)
        End If

    End Sub

    ''' <summary>
    ''' Writes the given frame to the AVI file
    ''' </summary>
    ''' <param name="bFrame">bitmap containing the frame to write</param>
    ''' <remarks>Must be Format24bppRgb format</remarks>
    ''' 
    Public Sub addFrame(ByVal bFrame As Bitmap)
        SyncLock (_oLock)
            Try

                ' The three setup steps must run in this order: the compressed stream wraps the
                ' raw stream, and the format is set on the compressed stream.
                If _iLoopCounter = 0 Then
                    createStream()
                    MakeCompressedStream()
                    setFormat()
                End If

                ' A positive biHeight in setFormat declares bottom-up rows, while a locked GDI+
                ' bitmap is top-down, so the frame is flipped vertically first. The flip changes
                ' the caller's bitmap in place, and it stays flipped.
                bFrame.RotateFlip(RotateFlipType.RotateNoneFlipY)
                _bdFrame = bFrame.LockBits(New Rectangle(0, 0, _iWidth, _iHeight), _
                                          ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)

                ' Writes one sample at position _iLoopCounter, with a length of stride times
                ' height; a 10×8 frame gives 32 × 8 = 256 bytes. The bits are unlocked before the
                ' result is checked.
                Dim iResult As Int32 = AVI_APIs.AVIStreamWrite(_iAVICompressedStreamPtr, _
                                        _iLoopCounter, 1, _
                                        _bdFrame.Scan0, (_iFrameStride * _iHeight), 0, 0, 0)
                bFrame.UnlockBits(_bdFrame)
                _iLoopCounter = _iLoopCounter + 1

                If iResult <> 0 Then
                    Throw New AVICaptureException("Failed to write frame to AVI.", iResult)
                End If
            Catch ex As Exception
                ' Every failure in this block, including the ones thrown above, is rethrown with
                ' this prefix and without an error code.
                Throw New AVICaptureException("WriteFrame failed: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Private Sub createStream()
        Dim iResult As Int32
        Try


            ' dwRate divided by dwScale gives frames per second, so with dwScale 1 a rate of 25
            ' means 25 fps. rcFrame covers the whole frame, and the suggested buffer holds one
            ' uncompressed frame.
            Dim aviStreamInfo As New AVI_APIs.AVISTREAMINFO
            With aviStreamInfo
                .fccType = _iFCCType
                .fccHandler = _FCCHandler
                .dwFlags = 0                       ' Contains AVITF_* flags
                .dwCaps = 0
                .wPriority = 0
                .wLanguage = 0
                .dwScale = 1
                .dwRate = _iRate
                .dwStart = 0
                .dwLength = 0
                .dwInitialFrames = 0
                .dwSuggestedBufferSize = _iHeight * _iFrameStride
                ' -1 asks the codec to use its default quality.
                .dwQuality = -1
                .dwSampleSize = 0
                .rcFrame.top = 0
                .rcFrame.left = 0
                .rcFrame.bottom = System.Convert.ToUInt32(_iHeight)
                .rcFrame.right = System.Convert.ToUInt32(_iWidth)
                .dwEditCount = 0
                .dwFormatChangeCount = 0
            End With

            iResult = AVI_APIs.AVIFileCreateStream(_iAVIFileHandle, _
                                    _iAVIUncompressedStreamPtr, aviStreamInfo)


            If iResult <> 0 Then
                Throw New AVICaptureException("Failed to create AVI stream.", iResult)
            End If
        Catch ex As Exception
            Throw New AVICaptureException("CreateStream failed: " & ex.Message)
        End Try
    End Sub

    Private Sub MakeCompressedStream()
        Dim iResult As Int32
        Try
            ' The stored options object is copied into the structure form, which the
            ' AVIMakeCompressedStream declaration takes by reference.
            Dim CompressOptions As AVI_APIs.AVICOMPRESSOPTIONS = _uAVICompressOpt.ToStruct

            iResult = AVI_APIs.AVIMakeCompressedStream(_iAVICompressedStreamPtr, _
                                        _iAVIUncompressedStreamPtr, CompressOptions, 0&)

            If iResult <> 0 Then
                Throw New AVICaptureException("Failed to create compressed AVI stream.", iResult)
            End If
        Catch ex As Exception
            Throw New AVICaptureException("Compression failed: " & ex.Message)
        End Try
    End Sub

    Private Sub setFormat()
        Try

            ' Describes uncompressed 24bpp frames: biCompression stays 0, meaning plain RGB.
            ' biSizeImage equals the byte count that addFrame writes for each frame.
            Dim bmpInfo As New AVI_APIs.BITMAPINFOHEADER

            With bmpInfo
                .biSize = Marshal.SizeOf(bmpInfo)
                .biWidth = _iWidth
                .biHeight = _iHeight
                .biPlanes = 1
                .biBitCount = 24
                .biSizeImage = _iHeight * _iFrameStride
            End With

            Dim iResult As Int32

            iResult = AVI_APIs.AVIStreamSetFormat(_iAVICompressedStreamPtr, _
                                        0, bmpInfo, bmpInfo.biSize)

            If iResult <> 0 Then
                If iResult = &H80044066 Then
                    'CODEC disallows this resolution
                    Throw New AVICaptureException("Bad CODEC Format.", iResult)
                Else
                    Throw New AVICaptureException("Failed to set AVI stream format.", iResult)
                End If
            End If
        Catch ex As Exception
            Throw New AVICaptureException("SetFormat failed: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles that were never created are still zero and are skipped, so this is valid after a
    ''' failed or partial start.
    ''' </summary>
    Public Sub closeAVI()
        Try
            ' Release order is compressed stream, then source stream, then file, then AVIFileExit.
            ' Each handle is cleared once released, so a second call releases nothing again.
            If _iAVICompressedStreamPtr <> IntPtr.Zero Then
                AVI_APIs.AVIStreamRelease(_iAVICompressedStreamPtr)
                _iAVICompressedStreamPtr = IntPtr.Zero
            End If

            If _iAVIUncompressedStreamPtr <> IntPtr.Zero Then
                AVI_APIs.AVIStreamRelease(_iAVIUncompressedStreamPtr)
                _iAVIUncompressedStreamPtr = IntPtr.Zero
            End If

            If _iAVIFileHandle <> 0 Then
                AVI_APIs.AVIFileRelease(_iAVIFileHandle)
                _iAVIFileHandle = 0
                AVI_APIs.AVIFileExit()
            End If

        Catch ex As Exception
            Throw New AVICaptureException("Close AVI failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the raw stream so the dialog has a video source of the configured size and rate. The
    ''' ICMF flags add keyframe and data-rate controls to the dialog. The method then closes the
    ''' file the constructor opened, leaving this instance without an open file. It returns Nothing
    ''' if any step throws.
    ''' </summary>
    Public Function returnCODEC() As AVI_APIs.AVICOMPRESSOPTIONS_CLASS
        Try
            createStream()

            'load the codec dialogue
            Dim uCODEC As New AVI_APIs.AVICOMPRESSOPTIONS_CLASS
            uCODEC.fccType = _iFCCType
            uCODEC.lpParms = IntPtr.Zero
            uCODEC.lpFormat = IntPtr.Zero

            AVI_APIs.AVISaveOptions(IntPtr.Zero, _
                                        AVI_APIs.ICMF_CHOOSE_KEYFRAME + AVI_APIs.ICMF_CHOOSE_DATARATE, _
                                        1, _
                                        _iAVIUncompressedStreamPtr, _
                                        uCODEC)

            ' The options are not freed with AVISaveOptionsFree: the caller passes them, format and
            ' parameters included, to AVIMakeCompressedStream when it records.

            closeAVI()

            Return uCODEC

        Catch ex As Exception
            closeAVI()
        End Try

        Return Nothing

    End Function

End Class

''' <summary>
''' Raised by AVICapture for every failure. The optional code holds the nonzero result of the
''' failing AVIFile call, kept in a private field.
''' </summary>
Public Class AVICaptureException
    Inherits ApplicationException

    Private _iErrorCode As Int32
    Public Sub New(ByVal strError As String)
        MyBase.New(strError)
    End Sub

    Public Sub New(ByVal strError As String, ByVal iErrorCode As Int32)
        MyBase.New(strError)
        _iErrorCode = iErrorCode
    End Sub

End Class
