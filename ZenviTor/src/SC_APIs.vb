Public Class SC_APIs
    ''' <summary>
    ''' Fields must stay in this order to match the Win32 RECT layout that GetWindowRect fills in
    ''' screen coordinates.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Declare Function GetWindowRect Lib "user32.dll" ( _
        ByVal hWnd As IntPtr, _
        ByRef lpRect As RECT) _
            As Integer

    ''' <summary>
    ''' Returns zero when the window could not be copied.
    ''' </summary>
    Declare Auto Function PrintWindow Lib "user32.dll" ( _
        ByVal hWnd As IntPtr, _
        ByVal hdcBlt As IntPtr, _
        ByVal nFlags As Integer) _
            As Integer

    Declare Auto Function FindWindow Lib "user32.dll" ( _
    ByVal lpClassName As String, _
    ByVal lpWindowName As String) As IntPtr

    Declare Function FindWindowEx Lib "user32.dll" ( _
        ByVal parentHandle As IntPtr, _
        ByVal childAfter As IntPtr, _
        ByVal lclassName As String, _
        ByVal windowTitle As String) _
            As IntPtr

End Class
