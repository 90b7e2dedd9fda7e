#Region "'Imports' directives"

Imports System.ComponentModel
Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles
#End Region

''' <summary>
''' Module that holds all functions and APIs functions used for common operations
''' </summary>
''' <remarks></remarks>
Friend Module m_CommonFunctions

#Region "API Function used to load an EXE from another one"

    Public Declare Function FreeLibrary Lib "kernel32" (ByVal hModule As IntPtr) As Boolean

    Public Declare Unicode Function LoadLibrary Lib "kernel32" Alias "LoadLibraryW" (ByVal lpFileName As String) As IntPtr

    Public Declare Unicode Function GetModuleFileName Lib "kernel32" Alias "GetModuleFileNameW" (ByVal hModule As IntPtr, ByVal lpFileName As String, ByVal nSize As Integer) As Integer

#End Region

#Region "API Functions used to reach the real System32 from a 32-bit process"

    Public Declare Function Wow64DisableWow64FsRedirection Lib "kernel32" (ByRef OldValue As IntPtr) As Boolean

    Public Declare Function Wow64RevertWow64FsRedirection Lib "kernel32" (ByVal OldValue As IntPtr) As Boolean

#End Region

#Region "Functions used to describe the system"

    Public Function Is64bit() As Boolean
        Return Environment.Is64BitOperatingSystem
    End Function

    Public Function GetWinVersionExtended() As String
        Return My.Computer.Info.OSFullName & " " & Environment.OSVersion.Version.ToString
    End Function

#End Region

#Region "Functions used to read the registry"

    Public Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As IntPtr) As Integer

    ''' <summary>
    ''' Returns the value ValueName of SubKey under the open key hKey as a string, or DefaultValue
    ''' when the key or the value can't be read. bView64 or bView32 reads the 64-bit or the 32-bit
    ''' registry view; hKey stays open.
    ''' </summary>
    Public Function GetRegValue(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal ValueName As String, ByVal DefaultValue As String, ByVal bView64 As Boolean, ByVal bView32 As Boolean) As String
        Dim View As RegistryView = RegistryView.Default
        If bView64 Then
            View = RegistryView.Registry64
        ElseIf bView32 Then
            View = RegistryView.Registry32
        End If
        Try
            Using Key As RegistryKey = RegistryKey.FromHandle(New SafeRegistryHandle(hKey, False), View).OpenSubKey(SubKey)
                If Key IsNot Nothing Then Return CStr(Key.GetValue(ValueName, DefaultValue))
            End Using
        Catch
        End Try
        Return DefaultValue
    End Function

#End Region

#Region "Auxiliary functions used for manipulating values"

    ''' <summary>
    ''' Extracts the low-order word from the specified value
    ''' </summary>
    ''' <param name="pintValue">Value to test</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LOWORD(ByRef pintValue As Integer) As Integer
        ' Keeps bits 0-15, so &H12345678 gives &H5678. The result is always 0 to 65535.
        Return pintValue And &HFFFF&
    End Function

    ''' <summary>
    ''' Extracts the low-order dword from the specified value
    ''' </summary>
    ''' <param name="pintValue">Value to test</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LOWORD64(ByRef pintValue As Long) As Integer
        ' Masks the same 16 bits as LOWORD, so &H123456789 gives &H6789.
        Return CInt(pintValue And &HFFFF&)
    End Function

    ''' <summary>
    ''' Extracts the high-order word from the specified integer value
    ''' </summary>
    ''' <param name="pintValue">Value to test</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HIWORD(ByRef pintValue As Integer) As Integer
        ' Integer division of a negative value would keep the sign, so bit 31 is masked off before
        ' the shift and put back as bit 15. &H80010000 gives 1 Or &H8000 = &H8001, and the result
        ' is always 0 to 65535.
        If (pintValue And &H80000000) = &H80000000 Then
            Return ((pintValue And &H7FFF0000) \ &H10000) Or &H8000&
        Else
            Return (pintValue And &HFFFF0000) \ &H10000
        End If
    End Function

    ''' <summary>
    ''' Extracts the high-order word (bits 16-31) from the specified long value
    ''' </summary>
    ''' <param name="pintValue">Value to test</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HIWORD64(ByRef pintValue As Long) As Integer
        If (pintValue And &H80000000L) = &H80000000L Then
            Return CInt(((pintValue And &H7FFF0000L) \ &H10000L) Or &H8000&)
        Else
            Return CInt((pintValue And &HFFFF0000L) \ &H10000L)
        End If
    End Function

    ''' <summary>
    ''' Creates a long value by concatenating the specified values
    ''' </summary>
    ''' <param name="LoWord">Low value</param>
    ''' <param name="HiWord">High value</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MAKELONG(ByVal LoWord As Short, ByVal HiWord As Short) As Integer
        ' HiWord * 65536 plus a word of 0 to 65535 stays within Integer range, so this cannot overflow.
        ' LoWord is added as an unsigned word; for example, LoWord -1 and HiWord 1 give &H1FFFF.
        Return HiWord * 65536 + (LoWord And &HFFFF)
    End Function

#End Region

#Region "Used to raise common errors messages"

    Public Function RaiseAPIErrorByNumber(ByVal ErrNum As Integer) As String
        ' Returns text instead of raising an error: the code, followed by the system message in
        ' parentheses.
        Return ErrNum.ToString & " (" & New Win32Exception(ErrNum).Message & ")"
    End Function

    Public Function RaiseAPIError() As String
        ' Err.LastDllError holds the error of the most recent Declare call, so call this right
        ' after the failing call and before any other API call.
        Return Err.LastDllError.ToString & " (" & New Win32Exception(Err.LastDllError).Message & ")"
    End Function

#End Region

#Region "Used to test if the application is running for a second time"

    ''' <summary>
    ''' If the application is running more then one time, the return value is True.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrevInstance() As Boolean
        ' The list includes this process, so an upper bound above 0 means at least two processes
        ' share the name. Unrelated programs whose executable has the same name also count.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)) > 0 Then
            Return True ' same app is already loaded.
        Else
            Return False
        End If
    End Function

#End Region

End Module
