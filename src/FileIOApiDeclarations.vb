' ===============================================================================
'  File:    FileIOApiDeclarations.vb
'  Purposes:
'
'  - kernel32 file functions that open and close handles to the HID
' ===============================================================================

Public Module FileIOApiDeclarations

    Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Public Const FILE_SHARE_READ As Integer = &H1
    Public Const FILE_SHARE_WRITE As Integer = &H2
    Public Const OPEN_EXISTING As Integer = 3

    ''' <summary>
    ''' Handed to CreateFile. nLength holds the structure size, lpSecurityDescriptor 0 takes the
    ''' default security, and bInheritHandle -1 (TRUE) lets child processes inherit the handle.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure

    Public Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As Integer) As Boolean

    ''' <summary>
    ''' Returns a handle to the file or device, or -1 (INVALID_HANDLE_VALUE) when it can't be opened.
    ''' A path of Nothing goes over as a null pointer.
    ''' </summary>
    Public Declare Auto Function CreateFile Lib "kernel32.dll" ( _
        <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String, _
        ByVal dwDesiredAccess As Integer, _
        ByVal dwShareMode As Integer, _
        ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, _
        ByVal dwCreationDisposition As Integer, _
        ByVal dwFlagsAndAttributes As Integer, _
        ByVal hTemplateFile As Integer) As Integer

End Module
