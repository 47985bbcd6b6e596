' Finds windows whose class name and title contain given substrings, ignoring case, and reports
' each match through the ReturnProcess event. The first constructor reports matching top-level
' windows. The second also sets child mode, in which each matching top-level window's children are
' searched and matching children are reported instead. Calling startEnum runs EnumWindows, which
' calls filterEnum once per top-level window; in child mode filterEnum stores the parent's title
' and runs EnumChildWindows, which feeds filterChildEnum. Events are raised synchronously, before
' startEnum returns.
Imports System.Text

Public Class enumWindowManaged
    ''' <summary>
    ''' Used both as the StringBuilder capacity and as the maximum count passed to the API, so
    ''' longer titles and class names come back truncated.
    ''' </summary>
    Public Const STRING_BUFFER_LENGTH = 255
    ''初始化委托  
    Public Delegate Function EnumWindowsCallback(hWnd As IntPtr, lParam As Integer) As Boolean
    ''调用Api函数 EnumWindows  
    Public Declare Function EnumWindows Lib "user32.dll" (ByVal callback As EnumWindowsCallback, ByVal lParam As Integer) As Integer
    ''Api函数  
    Public Declare Function EnumChildWindows Lib "user32.dll" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumWindowsCallback, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' The ANSI alias is used, so text is converted through the system code page.
    ''' </summary>
    Public Declare Function GetClassName Lib "user32.dll" Alias "GetClassNameA" (ByVal hwnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal cch As Integer) As Integer
    Public Declare Sub GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer)
    Public Declare Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean

    Private _strClassName As String
    Private _strWindowText As String
    Private _strSubClassName As String
    Private _strSubWindowText As String
    ''' <summary>
    ''' Stays False unless the second constructor is used.
    ''' </summary>
    Private _bEnumChild As Boolean
    Private _bListOnlyVisable As Boolean
    ''' <summary>
    ''' Shared state: filterEnum writes it just before enumerating a parent's children, and
    ''' filterChildEnum reports it in place of the child's own title.
    ''' </summary>
    Private _strParentWindowText As String
    ''事件  
    Public Event ReturnProcess(ByVal hWindow As IntPtr, ByVal strWindowText As String)
    ''无子窗体遍历  
    Sub New(strClassName As String, strWindowText As String, Optional bListOnlyVisable As Boolean = False)
        ' Nothing becomes "", and an empty pattern matches every window because IndexOf("")
        ' returns 0.
        If strClassName Is Nothing Then
            _strClassName = ""
        Else
            _strClassName = strClassName
        End If
        If strWindowText Is Nothing Then
            _strWindowText = ""
        Else
            _strWindowText = strWindowText
        End If

        _bListOnlyVisable = bListOnlyVisable
    End Sub
    ''有子窗体遍历  
    Sub New(strClassName As String, strWindowText As String,
                        strSubClassName As String, strSubWindowText As String, Optional bListOnlyVisable As Boolean = False)
        If strClassName Is Nothing Then
            _strClassName = ""
        Else
            _strClassName = strClassName
        End If

        If strWindowText Is Nothing Then
            _strWindowText = ""
        Else
            _strWindowText = strWindowText
        End If

        If strSubClassName Is Nothing Then
            _strSubClassName = ""
        Else
            _strSubClassName = strSubClassName
        End If

        If strSubWindowText Is Nothing Then
            _strSubWindowText = ""
        Else
            _strSubWindowText = strSubWindowText
        End If

        _bEnumChild = True
        _bListOnlyVisable = bListOnlyVisable
    End Sub
    ''开始枚举  
    Public Sub startEnum()
        getEnumWindows()
    End Sub
    ''枚举窗体  
    Public Sub getEnumWindows()
        ' The callback runs on this thread for each top-level window while EnumWindows is
        ' executing.
        EnumWindows(AddressOf Me.filterEnum, 0)
    End Sub
    Private Function filterEnum(hWnd As IntPtr, lParam As Integer) As Boolean
        Dim sbWindowText As StringBuilder = New StringBuilder(STRING_BUFFER_LENGTH)
        Dim sbClassName As StringBuilder = New StringBuilder(STRING_BUFFER_LENGTH)

        GetWindowText(hWnd, sbWindowText, STRING_BUFFER_LENGTH)
        GetClassName(hWnd, sbClassName, STRING_BUFFER_LENGTH)

        Dim strWindowText As String = sbWindowText.ToString
        Dim strClassName As String = sbClassName.ToString

        ' Substring match on lowercased text: pattern "note" matches class "Notepad" because
        ' "notepad".IndexOf("note") is 0.
        If strClassName.ToLower.IndexOf(_strClassName.ToLower) <> -1 Then
            If strWindowText.ToLower.IndexOf(_strWindowText.ToLower) <> -1 Then
                If _bListOnlyVisable = True Then
                    If IsWindowVisible(hWnd) Then
                        If _bEnumChild Then
                            ' Must be set before getEnumChildWindows, since the child callback
                            ' reads it to report the parent title.
                            _strParentWindowText = strWindowText
                            getEnumChildWindows(hWnd)
                        Else
                            RaiseEvent ReturnProcess(hWnd, strWindowText)
                        End If
                    End If
                Else
                    If _bEnumChild Then
                        _strParentWindowText = strWindowText
                        getEnumChildWindows(hWnd)
                    Else
                        RaiseEvent ReturnProcess(hWnd, strWindowText)
                    End If
                End If
            End If
        End If

        ' Returning True keeps EnumWindows going, so every matching window is reported rather than
        ' only the first.
        Return True
    End Function
    ''枚举子窗体  
    Public Sub getEnumChildWindows(hWnd As IntPtr)
        ' When called directly, children are reported with whatever parent title filterEnum last
        ' stored.
        EnumChildWindows(hWnd, AddressOf Me.filterChildEnum, 0)
    End Sub
    Private Function filterChildEnum(hWnd As IntPtr, lParam As Integer) As Boolean
        Dim sbWindowText As StringBuilder = New StringBuilder(STRING_BUFFER_LENGTH)
        Dim sbClassName As StringBuilder = New StringBuilder(STRING_BUFFER_LENGTH)

        GetWindowText(hWnd, sbWindowText, STRING_BUFFER_LENGTH)
        GetClassName(hWnd, sbClassName, STRING_BUFFER_LENGTH)

        Dim strWindowText As String = sbWindowText.ToString
        Dim strClassName As String = sbClassName.ToString

        ' Same case-insensitive substring test as filterEnum, but using the child patterns from
        ' the second constructor.
        If strClassName.ToLower.IndexOf(_strSubClassName.ToLower) <> -1 Then
            If strWindowText.ToLower.IndexOf(_strSubWindowText.ToLower) <> -1 Then
                If _bListOnlyVisable = True Then
                    If IsWindowVisible(hWnd) Then
                        ' Reports the child's handle paired with its parent's title, not the
                        ' child's own text.
                        RaiseEvent ReturnProcess(hWnd, _strParentWindowText)
                    End If
                Else
                    RaiseEvent ReturnProcess(hWnd, _strParentWindowText)
                End If
            End If
        End If

        Return True
    End Function
End Class
