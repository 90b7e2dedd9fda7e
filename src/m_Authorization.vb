#Region "'Imports' directives"

Imports System.Runtime.InteropServices
Imports System.Security.Principal

#End Region

''' <summary>
''' Module that holds the functions used to check the user's rights and to change the owner and the
''' access rights of files and folders. Every function returns a Win32 error code, 0 for success.
''' </summary>
''' <remarks></remarks>
Friend Module m_Authorization

    Public Enum SE_OBJECT_TYPE As Integer
        SE_FILE_OBJECT = 1
    End Enum

    Private Enum ACCESS_MODE As Integer
        GRANT_ACCESS = 1
        REVOKE_ACCESS = 4
    End Enum

    Private Const OWNER_SECURITY_INFORMATION As Integer = &H1
    Private Const DACL_SECURITY_INFORMATION As Integer = &H4
    Private Const FILE_ALL_ACCESS As Integer = &H1F01FF
    Private Const FILE_GENERIC_READ As Integer = &H120089
    Private Const FILE_GENERIC_EXECUTE As Integer = &H1200A0
    Private Const NO_INHERITANCE As Integer = 0
    Private Const TRUSTEE_IS_SID As Integer = 0
    Private Const TRUSTEE_IS_GROUP As Integer = 2
    Private Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
    Private Const TOKEN_QUERY As Integer = &H8
    Private Const SE_PRIVILEGE_ENABLED As Integer = &H2
    Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    Private Const SECURITY_BUILTIN_DOMAIN_RID As Integer = 32
    Private Const DOMAIN_ALIAS_RID_ADMINS As Integer = 544
    Private ReadOnly SECURITY_NT_AUTHORITY() As Byte = {0, 0, 0, 0, 0, 5}

    Public Structure TRUSTEE
        Dim pMultipleTrustee As IntPtr
        Dim MultipleTrusteeOperation As Integer
        Dim TrusteeForm As Integer
        Dim TrusteeType As Integer
        Dim ptstrName As IntPtr
    End Structure

    Public Structure EXPLICIT_ACCESS
        Dim grfAccessPermissions As Integer
        Dim grfAccessMode As Integer
        Dim grfInheritance As Integer
        Dim Trustee As TRUSTEE
    End Structure

    Public Structure LUID
        Dim LowPart As Integer
        Dim HighPart As Integer
    End Structure

    ''' <summary>
    ''' Holds one privilege, which is all the program sets at a time.
    ''' </summary>
    Public Structure TOKEN_PRIVILEGES
        Dim PrivilegeCount As Integer
        Dim Luid As LUID
        Dim Attributes As Integer
    End Structure

    Public Declare Function GetCurrentProcess Lib "kernel32" () As IntPtr

    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean

    Public Declare Function LocalFree Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr

    Public Declare Function OpenProcessToken Lib "advapi32.dll" (ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean

    Public Declare Unicode Function LookupPrivilegeValue Lib "advapi32.dll" Alias "LookupPrivilegeValueW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As LUID) As Boolean

    Public Declare Function AdjustTokenPrivileges Lib "advapi32.dll" (ByVal TokenHandle As IntPtr, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Integer, ByVal PreviousState As IntPtr, ByVal ReturnLength As IntPtr) As Boolean

    Public Declare Function AllocateAndInitializeSid Lib "advapi32.dll" (ByVal pIdentifierAuthority() As Byte, ByVal nSubAuthorityCount As Byte, ByVal nSubAuthority0 As Integer, ByVal nSubAuthority1 As Integer, ByVal nSubAuthority2 As Integer, ByVal nSubAuthority3 As Integer, ByVal nSubAuthority4 As Integer, ByVal nSubAuthority5 As Integer, ByVal nSubAuthority6 As Integer, ByVal nSubAuthority7 As Integer, ByRef pSid As IntPtr) As Boolean

    Public Declare Function FreeSid Lib "advapi32.dll" (ByVal pSid As IntPtr) As IntPtr

    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpSystemName As String, ByVal Sid As IntPtr, ByVal Name As String, ByRef cchName As Integer, ByVal ReferencedDomainName As String, ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean

    ''' <summary>
    ''' lpAccountName is only read, so it is passed as a plain wide string: a by-ref VB string is
    ''' copied back after the call, which Mono does by its length in characters and fails on a
    ''' localized name.
    ''' </summary>
    Public Declare Unicode Function LookupAccountName Lib "advapi32.dll" Alias "LookupAccountNameW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpSystemName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Integer, ByVal ReferencedDomainName As String, ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean

    Public Declare Unicode Function GetNamedSecurityInfo Lib "advapi32.dll" Alias "GetNamedSecurityInfoW" (ByVal pObjectName As String, ByVal ObjectType As SE_OBJECT_TYPE, ByVal SecurityInfo As Integer, ByRef ppsidOwner As IntPtr, ByRef ppsidGroup As IntPtr, ByRef ppDacl As IntPtr, ByRef ppSacl As IntPtr, ByRef ppSecurityDescriptor As IntPtr) As Integer

    Public Declare Unicode Function SetNamedSecurityInfo Lib "advapi32.dll" Alias "SetNamedSecurityInfoW" (ByVal pObjectName As String, ByVal ObjectType As SE_OBJECT_TYPE, ByVal SecurityInfo As Integer, ByVal psidOwner As IntPtr, ByVal psidGroup As IntPtr, ByVal pDacl As IntPtr, ByVal pSacl As IntPtr) As Integer

    Public Declare Unicode Function SetEntriesInAcl Lib "advapi32.dll" Alias "SetEntriesInAclW" (ByVal cCountOfExplicitEntries As Integer, ByRef pListOfExplicitEntries As EXPLICIT_ACCESS, ByVal OldAcl As IntPtr, ByRef NewAcl As IntPtr) As Integer

    ''' <summary>
    ''' True when the process runs with administrator rights.
    ''' </summary>
    Public Function IsAdministrator() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Reads the account name and the domain name of the owner of a file or folder.
    ''' </summary>
    Public Function GetFileFolderOwner(ByVal Path As String, ByRef AccountName As String, ByRef DomainName As String) As Integer
        Dim pOwner As IntPtr
        Dim pSecurityDescriptor As IntPtr
        Dim ret As Integer = GetNamedSecurityInfo(Path, SE_OBJECT_TYPE.SE_FILE_OBJECT, OWNER_SECURITY_INFORMATION, pOwner, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, pSecurityDescriptor)
        If ret <> 0 Then Return ret
        ret = GetSidAccount(pOwner, AccountName, DomainName)
        LocalFree(pSecurityDescriptor)
        Return ret
    End Function

    ''' <summary>
    ''' Makes the account AccountName of DomainName (none: AccountName alone) the owner of a file or
    ''' folder. Windows lets an administrator take a system file, or hand it back to
    ''' TrustedInstaller, only with SeTakeOwnershipPrivilege and SeRestorePrivilege enabled.
    ''' </summary>
    Public Function SetSecurityOwner(ByVal Path As String, ByVal ObjectType As SE_OBJECT_TYPE, ByVal AccountName As String, ByVal DomainName As String) As Integer
        Dim cbSid As Integer
        Dim cchDomain As Integer
        Dim SidUse As Integer
        Dim Domain As String = ""
        Dim FullName As String = AccountName
        Dim ret As Integer
        If DomainName <> "" Then FullName = DomainName & "\" & AccountName
        EnablePrivilege("SeTakeOwnershipPrivilege")
        EnablePrivilege("SeRestorePrivilege")
        ' Two-call pattern: the first call reports the sizes of the SID and of the domain name.
        If Not LookupAccountName(Nothing, FullName, IntPtr.Zero, cbSid, Domain, cchDomain, SidUse) AndAlso Err.LastDllError <> ERROR_INSUFFICIENT_BUFFER Then
            Return Err.LastDllError
        End If
        Dim pSid As IntPtr = Marshal.AllocHGlobal(cbSid)
        Domain = StrDup(cchDomain, Chr(0))
        If LookupAccountName(Nothing, FullName, pSid, cbSid, Domain, cchDomain, SidUse) Then
            ret = SetNamedSecurityInfo(Path, ObjectType, OWNER_SECURITY_INFORMATION, pSid, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        Else
            ret = Err.LastDllError
        End If
        Marshal.FreeHGlobal(pSid)
        Return ret
    End Function

    ''' <summary>
    ''' Returns the name that the well-known group GroupName, named in English, has on this system
    ''' (it differs on a localized Windows), or "" when it can't be found.
    ''' </summary>
    Public Function ConstructUniversalAndNTWellKnownSids(ByVal GroupName As String) As String
        Dim pSid As IntPtr
        Dim AccountName As String = ""
        Dim DomainName As String = ""
        If GroupName <> "Administrators" OrElse Not AllocateAdministratorsSid(pSid) Then Return ""
        If GetSidAccount(pSid, AccountName, DomainName) <> 0 Then AccountName = ""
        FreeSid(pSid)
        Return AccountName
    End Function

    Public Function DoFullAccessFileFolder_Administrators(ByVal Path As String) As Integer
        Return SetAccessFileFolder_Administrators(Path, FILE_ALL_ACCESS, ACCESS_MODE.GRANT_ACCESS)
    End Function

    Public Function RevokeAccessFileFolder_Administrators(ByVal Path As String) As Integer
        Return SetAccessFileFolder_Administrators(Path, 0, ACCESS_MODE.REVOKE_ACCESS)
    End Function

    Public Function DoReadExecuteAccessFileFolder_Administrators(ByVal Path As String) As Integer
        Return SetAccessFileFolder_Administrators(Path, FILE_GENERIC_READ Or FILE_GENERIC_EXECUTE, ACCESS_MODE.GRANT_ACCESS)
    End Function

    ''' <summary>
    ''' Merges one entry for the Administrators group into the DACL of a file or folder.
    ''' </summary>
    Private Function SetAccessFileFolder_Administrators(ByVal Path As String, ByVal AccessPermissions As Integer, ByVal AccessMode As ACCESS_MODE) As Integer
        Dim pSid As IntPtr
        Dim pDacl As IntPtr
        Dim pNewDacl As IntPtr
        Dim pSecurityDescriptor As IntPtr
        Dim Access As EXPLICIT_ACCESS
        Dim ret As Integer
        If Not AllocateAdministratorsSid(pSid) Then Return Err.LastDllError
        ret = GetNamedSecurityInfo(Path, SE_OBJECT_TYPE.SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, IntPtr.Zero, IntPtr.Zero, pDacl, IntPtr.Zero, pSecurityDescriptor)
        If ret = 0 Then
            Access.grfAccessPermissions = AccessPermissions
            Access.grfAccessMode = AccessMode
            Access.grfInheritance = NO_INHERITANCE
            Access.Trustee.TrusteeForm = TRUSTEE_IS_SID
            Access.Trustee.TrusteeType = TRUSTEE_IS_GROUP
            Access.Trustee.ptstrName = pSid
            ret = SetEntriesInAcl(1, Access, pDacl, pNewDacl)
            If ret = 0 Then
                ret = SetNamedSecurityInfo(Path, SE_OBJECT_TYPE.SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, IntPtr.Zero, IntPtr.Zero, pNewDacl, IntPtr.Zero)
                LocalFree(pNewDacl)
            End If
            LocalFree(pSecurityDescriptor)
        End If
        FreeSid(pSid)
        Return ret
    End Function

    ''' <summary>
    ''' Builds S-1-5-32-544, the SID of the Administrators group; FreeSid releases it.
    ''' </summary>
    Private Function AllocateAdministratorsSid(ByRef pSid As IntPtr) As Boolean
        Return AllocateAndInitializeSid(SECURITY_NT_AUTHORITY, 2, SECURITY_BUILTIN_DOMAIN_RID, DOMAIN_ALIAS_RID_ADMINS, 0, 0, 0, 0, 0, 0, pSid)
    End Function

    ''' <summary>
    ''' Reads the account name and the domain name of a SID.
    ''' </summary>
    Private Function GetSidAccount(ByVal pSid As IntPtr, ByRef AccountName As String, ByRef DomainName As String) As Integer
        Dim cchName As Integer
        Dim cchDomain As Integer
        Dim SidUse As Integer
        Dim Name As String = ""
        Dim Domain As String = ""
        ' Two-call pattern: the first call reports the sizes of both names, terminating null
        ' included.
        If Not LookupAccountSid(Nothing, pSid, Name, cchName, Domain, cchDomain, SidUse) AndAlso Err.LastDllError <> ERROR_INSUFFICIENT_BUFFER Then
            Return Err.LastDllError
        End If
        Name = StrDup(cchName, Chr(0))
        Domain = StrDup(cchDomain, Chr(0))
        If Not LookupAccountSid(Nothing, pSid, Name, cchName, Domain, cchDomain, SidUse) Then Return Err.LastDllError
        AccountName = Split(Name, Chr(0))(0)
        DomainName = Split(Domain, Chr(0))(0)
        Return 0
    End Function

    Private Sub EnablePrivilege(ByVal PrivilegeName As String)
        Dim hToken As IntPtr
        Dim NewState As TOKEN_PRIVILEGES
        If Not OpenProcessToken(GetCurrentProcess(), TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, hToken) Then Exit Sub
        NewState.PrivilegeCount = 1
        NewState.Attributes = SE_PRIVILEGE_ENABLED
        If LookupPrivilegeValue(Nothing, PrivilegeName, NewState.Luid) Then
            AdjustTokenPrivileges(hToken, False, NewState, 0, IntPtr.Zero, IntPtr.Zero)
        End If
        CloseHandle(hToken)
    End Sub

End Module
