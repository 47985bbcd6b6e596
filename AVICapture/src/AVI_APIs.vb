' Declares the structures, functions and flags that AVICapture uses to call avifil32.dll and
' winmm.dll through Platform Invoke. The structures mirror the native layouts field by field in
' sequence, so field order and types decide how the data is marshalled. Compression options exist
' both as a structure and as a class. AVISaveOptions fills the class, which callers keep and later
' turn into the structure that AVIMakeCompressedStream takes. File handles are carried as Int32
' and stream handles as IntPtr.
Imports System.Runtime.InteropServices

''' <summary>
''' Vist Visual Basic 6's Visual API Viewer for definitive
''' descriptions
''' </summary>
''' <remarks></remarks>
Public Class AVI_APIs

    ''' <summary>
    ''' Frame rectangle inside AVISTREAMINFO, kept in the native order left, top, right, bottom.
    ''' createStream assigns the fields by name, so each value still lands in the right slot.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT
        Public left As UInt32
        Public top As UInt32
        Public right As UInt32
        Public bottom As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure AVICOMPRESSOPTIONS
        Public fccType As UInt32
        Public fccHandler As UInt32
        Public dwKeyFrameEvery As UInt32
        Public dwQuality As UInt32
        Public dwBytesPerSecond As UInt32
        Public dwFlags As UInt32
        Public lpFormat As IntPtr
        Public cbFormat As UInt32
        Public lpParms As IntPtr
        Public cbParms As UInt32
        Public dwInterleaveEvery As UInt32
    End Structure

    ''' <summary>
    ''' Reference-type twin of AVICOMPRESSOPTIONS. Passed ByRef, a class marshals as a pointer to a
    ''' pointer, which matches the array of option pointers that AVISaveOptions takes for one
    ''' stream. Its fields must stay in the same order as the structure's.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class AVICOMPRESSOPTIONS_CLASS
        Public fccType As UInt32
        Public fccHandler As UInt32
        Public dwKeyFrameEvery As UInt32
        Public dwQuality As UInt32
        Public dwBytesPerSecond As UInt32
        Public dwFlags As UInt32
        Public lpFormat As IntPtr
        Public cbFormat As UInt32
        Public lpParms As IntPtr
        Public cbParms As UInt32
        Public dwInterleaveEvery As UInt32

        ''' <summary>
        ''' Copies every field one by one. lpFormat and lpParms are copied as addresses, so the
        ''' structure points to the same unmanaged format and parameter blocks as this object.
        ''' </summary>
        Public Overloads Function ToStruct() As AVICOMPRESSOPTIONS
            Dim R As New AVICOMPRESSOPTIONS
            With Me
                R.fccType = .fccType
                R.fccHandler = .fccHandler
                R.dwKeyFrameEvery = .dwKeyFrameEvery
                R.dwQuality = .dwQuality
                R.dwBytesPerSecond = .dwBytesPerSecond
                R.dwFlags = .dwFlags
                R.lpFormat = .lpFormat
                R.cbFormat = .cbFormat
                R.lpParms = .lpParms
                R.cbParms = .cbParms
                R.dwInterleaveEvery = .dwInterleaveEvery
            End With

            Return R

        End Function

    End Class


    <StructLayout(LayoutKind.Sequential)> _
    Public Structure AVISTREAMINFO
        Public fccType As UInt32
        Public fccHandler As UInt32
        Public dwFlags As Int32
        Public dwCaps As Int32
        Public wPriority As Int16
        Public wLanguage As Int16
        Public dwScale As Int32
        Public dwRate As Int32
        Public dwStart As Int32
        Public dwLength As Int32
        Public dwInitialFrames As Int32
        Public dwSuggestedBufferSize As Int32
        Public dwQuality As Int32
        Public dwSampleSize As Int32
        Public rcFrame As RECT
        Public dwEditCount As Int32
        Public dwFormatChangeCount As Int32
        ''' <summary>
        ''' Stream name as 64 UTF-16 units laid out inline, giving the marshalled structure its full
        ''' native size.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> _
        Public szName() As UInt16
    End Structure

    ''' <summary>
    ''' Every field is sequential, so Marshal.SizeOf gives 3×4 + 2×2 + 6×4 = 40 bytes, the value
    ''' setFormat stores in biSize.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPINFOHEADER
        Public biSize As Int32
        Public biWidth As Int32
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        Public biCompression As Int32
        Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        Public biClrUsed As Int32
        Public biClrImportant As Int32
    End Structure


    ''' <summary>
    ''' Each AVIFileInit is paired with exactly one AVIFileExit in AVICapture, either on open
    ''' failure or in closeAVI.
    ''' </summary>
    Public Declare Sub AVIFileInit Lib "avifil32.dll" ()
    Public Declare Sub AVIFileExit Lib "avifil32.dll" ()

    ''' <summary>
    ''' Wide-character open: the file name is marshalled as LPWStr, and the file handle comes back
    ''' through ppfile. A return of zero means success, which is the only result AVICapture accepts.
    ''' </summary>
    Public Declare Function AVIFileOpenW Lib "avifil32.dll" (ByRef ppfile As Int32, _
                        <MarshalAs(UnmanagedType.LPWStr)> ByVal szFile As String, _
                                                      ByVal mode As Int32, _
                                                      ByVal pclsidHandler As Int32) As Int32

    Public Declare Function AVIFileRelease Lib "avifil32.dll" _
        (ByVal ppfile As Int32) As Int32

    ''' <summary>
    ''' The two count parameters are declared by value and AVICapture passes 0 for them, so no
    ''' written counts come back. dwFlags 0 sets no keyframe flag from the caller's side.
    ''' </summary>
    Public Declare Function AVIStreamWrite Lib "avifil32.dll" _
        (ByVal pavi As IntPtr, ByVal lStart As Int32, ByVal lSamples As Int32, _
        ByVal lpBuffer As IntPtr, ByVal cbBuffer As Int32, ByVal dwFlags As Int32, _
        ByVal plSampWritten As Int32, ByVal plBytesWritten As Int32) As Int32

    Public Declare Function AVIFileCreateStream Lib "avifil32.dll" _
          (ByVal pfile As Int32, ByRef ppavi As IntPtr, _
          ByRef psi As AVISTREAMINFO) As Int32

    ''' <summary>
    ''' AVICapture passes 0 for pclsidHandler, so the default compression handler is used.
    ''' </summary>
    Public Declare Function AVIMakeCompressedStream Lib "avifil32.dll" _
       (ByRef ppsCompressed As IntPtr, ByVal psSource As IntPtr, _
       ByRef lpOptions As AVICOMPRESSOPTIONS, ByVal pclsidHandler As Int32) As Int32

    Public Declare Function AVIStreamRelease Lib "avifil32.dll" _
        (ByVal aviStream As IntPtr) As Int32

    Public Declare Function AVIStreamSetFormat Lib "avifil32.dll" _
        (ByVal pavi As IntPtr, ByVal lPos As Int32, _
            ByRef lpFormat As BITMAPINFOHEADER, _
            ByVal cbFormat As Int32) As Int32

    ''' <summary>
    ''' Packs a four-character string such as "vids" into a UInt32. With uFlags 0, the characters
    ''' keep the case they were given.
    ''' </summary>
    Public Declare Function mmioStringToFOURCCA Lib "winmm.dll" (ByVal sz As String, ByVal uFlags As Int32) As UInt32

    Public Declare Function AVISaveOptions Lib "avifil32.dll" _
        (ByVal hwnd As IntPtr, _
        ByVal uiFlags As Int32, _
        ByVal nStreams As Int32, _
        ByRef ppavi As IntPtr, _
        ByRef plpOptions As AVICOMPRESSOPTIONS_CLASS) As UInt32

    Public Declare Function AVISaveOptionsFree Lib "avifil32.dll" _
(ByVal nStreams As Int32, _
ByRef plpOptions As AVICOMPRESSOPTIONS_CLASS) As UInt32

    ''' <summary>
    ''' These flags are distinct bits, so adding them equals or-ing them: KEYFRAME plus DATARATE
    ''' gives 3 in returnCODEC.
    ''' </summary>
    Public Const ICMF_CHOOSE_KEYFRAME As UInt32 = &H1
    Public Const ICMF_CHOOSE_DATARATE As UInt32 = &H2
    Public Const ICMF_CHOOSE_PREVIEW As UInt32 = &H4

    ''' <summary>
    ''' Mode flags for AVIFileOpenW. AVICapture combines OF_CREATE and OF_WRITE into &amp;H1001,
    ''' which creates the file, or empties an existing one, for writing.
    ''' </summary>
    Public Const OF_SHARE_DENY_WRITE As Int32 = &H20&
    Public Const OF_WRITE As Int32 = &H1
    Public Const OF_READWRITE As Int32 = &H2
    Public Const OF_CREATE As Int32 = &H1000&
End Class
