Imports System.IO

''' <summary>
''' Whose Shown event runs the whole driver replacement once; the buttons on the hidden test panel
''' run single steps of it by hand, on the paths held in the text boxes.
''' </summary>
Public Class ModemFixForm

    ''' <summary>
    ''' Fills the owner boxes that "Owner -&gt; Back" later reads, so this must run before ownership
    ''' is changed.
    ''' </summary>
    Private Sub ButtonGetOwner_Click(sender As Object, e As EventArgs) Handles ButtonGetOwner.Click
        Dim OldValue As IntPtr
        Dim ret As Integer
        Dim AccountName As String = ""
        Dim DomainName As String = ""
        ' Turns off WOW64 file system redirection for this thread so that a 32-bit process on
        ' 64-bit Windows reaches the real System32 instead of SysWOW64; every handler pairs this
        ' with a revert on the same OldValue.
        Wow64DisableWow64FsRedirection(OldValue)
        ret = GetFileFolderOwner(TextBoxFileName.Text, AccountName, DomainName)
        If ret = 0 Then
            MsgBox("Account owner = " & AccountName & ControlChars.NewLine &
                   "Domain Name = " & DomainName)
            TextBoxOwnerDomain.Text = DomainName
            TextBoxOwnerAccount.Text = AccountName
        Else
            MsgBox(RaiseAPIErrorByNumber(ret))
        End If
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonChangeOwnerToAdmin_Click(sender As Object, e As EventArgs) Handles ButtonChangeOwnerToAdmin.Click
        Dim OldValue As IntPtr
        Dim ret As Integer
        Wow64DisableWow64FsRedirection(OldValue)
        ret = SetSecurityOwner(TextBoxFileName.Text, SE_OBJECT_TYPE.SE_FILE_OBJECT, ConstructUniversalAndNTWellKnownSids("Administrators"), "")
        MsgBox(RaiseAPIErrorByNumber(ret))
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonOwnerBack_Click(sender As Object, e As EventArgs) Handles ButtonOwnerBack.Click
        Dim OldValue As IntPtr
        Dim ret As Integer
        Wow64DisableWow64FsRedirection(OldValue)
        ' Restores the owner from the text boxes, which stay empty until "Owner?" has filled them.
        ret = SetSecurityOwner(TextBoxFileName.Text, SE_OBJECT_TYPE.SE_FILE_OBJECT, TextBoxOwnerAccount.Text, TextBoxOwnerDomain.Text)
        MsgBox(RaiseAPIErrorByNumber(ret))
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonFullAccess_Click(sender As Object, e As EventArgs) Handles ButtonFullAccess.Click
        Dim OldValue As IntPtr
        Dim ret As Integer
        Wow64DisableWow64FsRedirection(OldValue)
        ret = DoFullAccessFileFolder_Administrators(TextBoxFileName.Text)
        MsgBox(RaiseAPIErrorByNumber(ret))
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonNoFullAccess_Click(sender As Object, e As EventArgs) Handles ButtonNoFullAccess.Click
        Dim OldValue As IntPtr
        Dim ret As Integer
        Wow64DisableWow64FsRedirection(OldValue)
        ' Revoking first and then granting read and execute leaves Administrators with only the
        ' reduced right; each result gets its own message box.
        ret = RevokeAccessFileFolder_Administrators(TextBoxFileName.Text)
        MsgBox(RaiseAPIErrorByNumber(ret))
        ret = DoReadExecuteAccessFileFolder_Administrators(TextBoxFileName.Text)
        MsgBox(RaiseAPIErrorByNumber(ret))
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonDisableModems_Click(sender As Object, e As EventArgs) Handles ButtonDisableModems.Click
        Dim OldValue As IntPtr
        Wow64DisableWow64FsRedirection(OldValue)
        EnableDisableModems(False)
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonEnableModems_Click(sender As Object, e As EventArgs) Handles ButtonEnableModems.Click
        Dim OldValue As IntPtr
        Wow64DisableWow64FsRedirection(OldValue)
        EnableDisableModems(True)
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonCopyModemSys_Click(sender As Object, e As EventArgs) Handles ButtonCopyModemSys.Click
        Dim OldValue As IntPtr
        Wow64DisableWow64FsRedirection(OldValue)
        ' Takes modem.sys from the startup folder itself, not from the x64 or Win32 subfolder that
        ' ReplaceModemDriver uses.
        If File.Exists(Path.Combine(Application.StartupPath, "modem.sys")) Then
            Try
                ' Overwrite must be True because the target driver file already exists.
                File.Copy(Path.Combine(Application.StartupPath, "modem.sys"),
                          TextBoxFileName.Text,
                          True)
                MsgBox("OK. Copied.")
            Catch
                MsgBox("error")
            End Try
        Else
            MsgBox("File not exist!")
        End If
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonGetCatalogName_Click(sender As Object, e As EventArgs) Handles ButtonGetCatalogName.Click
        Dim OldValue As IntPtr
        Dim cats() As String
        Wow64DisableWow64FsRedirection(OldValue)
        cats = Directory.GetFiles(Application.StartupPath, "*.cat")
        ' An empty result gives UBound of -1; with several catalogs only the first one returned is
        ' used.
        If UBound(cats) <> -1 Then
            TextBoxCatalogFile.Text = cats(0)
        Else
            MsgBox("No catalog file")
        End If
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonCopyCatalog_Click(sender As Object, e As EventArgs) Handles ButtonCopyCatalog.Click
        Dim OldValue As IntPtr
        Wow64DisableWow64FsRedirection(OldValue)
        If File.Exists(TextBoxCatalogFile.Text) Then
            Try
                ' Copies under the fixed name modem_sys_patch.cat, which is the only name the
                ' delete button removes.
                File.Copy(TextBoxCatalogFile.Text,
                          Path.Combine(TextBoxCatalogFolder.Text, "modem_sys_patch.cat"),
                          True)
                MsgBox("OK. Copied.")
            Catch
                MsgBox("error")
            End Try
        Else
            MsgBox("File not exist!")
        End If
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonDeleteCatalog_Click(sender As Object, e As EventArgs) Handles ButtonDeleteCatalog.Click
        Dim OldValue As IntPtr
        Wow64DisableWow64FsRedirection(OldValue)
        If File.Exists(Path.Combine(TextBoxCatalogFolder.Text, "modem_sys_patch.cat")) Then
            Try
                File.Delete(Path.Combine(TextBoxCatalogFolder.Text, "modem_sys_patch.cat"))
                MsgBox("OK. Deleted.")
            Catch
                MsgBox("error")
            End Try
        Else
            MsgBox("File not exist!")
        End If
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    Private Sub ButtonGetPaths_Click(sender As Object, e As EventArgs) Handles ButtonGetPaths.Click
        Dim OldValue As IntPtr
        Dim SysPath As String
        Dim ModemPath As String
        Dim CatalogPath As String
        Wow64DisableWow64FsRedirection(OldValue)
        SysPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
        MsgBox(SysPath)
        ModemPath = Path.Combine(SysPath, "drivers\modem.sys")
        TextBoxFileName.Text = ModemPath
        ' ReplaceModemDriver builds the same catalog folder path, so both routes write to one
        ' place.
        CatalogPath = Path.Combine(SysPath, "CatRoot\{F750E6C3-38EE-11D1-85E5-00C04FC295EE}")
        TextBoxCatalogFolder.Text = CatalogPath
        Wow64RevertWow64FsRedirection(OldValue)
    End Sub

    ''' <summary>
    ''' Runs every step in sequence and only logs failures; no step stops the run, so permissions
    ''' are reverted and modems re-enabled even when the copy fails.
    ''' </summary>
    Private Sub ReplaceModemDriver()
        Dim OldValue As IntPtr
        ' Deletes FixModem_log.txt before the first AddLog of this run.
        If File.Exists(Path.Combine(Application.StartupPath, "FixModem_log.txt")) Then
            File.Delete(Path.Combine(Application.StartupPath, "FixModem_log.txt"))
        End If
        ' Creates both source folders so Directory.GetFiles below finds an empty folder instead of
        ' throwing DirectoryNotFoundException.
        If Not Directory.Exists(Path.Combine(Application.StartupPath, "x64")) Then
            Directory.CreateDirectory(Path.Combine(Application.StartupPath, "x64"))
        End If
        If Not Directory.Exists(Path.Combine(Application.StartupPath, "Win32")) Then
            Directory.CreateDirectory(Path.Combine(Application.StartupPath, "Win32"))
        End If
        Dim accountname As String = ""
        Dim domainname As String = ""
        ' Write log
        Dim s As String = "-------------------------"
        AddLog(s & Now.ToString & s)
        AddLog("Operation System: " & GetWinVersionExtended())
        Dim bIs64bit As Boolean = Is64bit()
        If bIs64bit Then
            AddLog("Environment: x64")
        Else
            AddLog("Environment: Win32")
        End If
        ' Wow64DisableWow64FsRedirection
        If bIs64bit Then
            ' Redirection is only touched on 64-bit; OldValue must reach the revert below
            ' unchanged.
            If Wow64DisableWow64FsRedirection(OldValue) Then
                AddLog("  Calling Wow64DisableWow64FsRedirection... Done.")
            Else
                AddLog("  Calling Wow64DisableWow64FsRedirection... Failed: " & RaiseAPIErrorByNumber(Err.LastDllError))
            End If
        End If
        Dim SysDir As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
        AddLog("SystemDirectory: " & SysDir)
        Dim PathModemFile As String = Path.Combine(SysDir, "drivers\modem.sys")
        AddLog("Path to modem.sys: " & PathModemFile)
        Dim PathCatalogFolder As String = Path.Combine(SysDir, "CatRoot\{F750E6C3-38EE-11D1-85E5-00C04FC295EE}")
        AddLog("Path to catalog folder: " & PathCatalogFolder)
        ' Run Device Manager
        s = "-------------------------"
        AddLog(s & Now.ToString & s)
        AddLog("Running Device Manager.")
        Shell_Net("rundll32.exe",
                  "devmgr.dll, DeviceManager_Execute",
                  ProcessWindowStyle.Normal)
        ' Disable all modems
        AddLog("Disabling modems.")
        ' Modems are disabled before the driver file is replaced and enabled again only at the
        ' end.
        EnableDisableModems(False)
        AddLog("Disabling modems attempt completed.")
        ' Permissions on modem.sys
        Dim ret As Integer
        s = "-------------------------"
        AddLog(s & Now.ToString & s)
        AddLog("Starting with " & PathModemFile & " permissions definition.")
        ' The owner is read before it is changed, because the restore step sets it back from these
        ' two variables; if this read fails they keep their initial values.
        ret = GetFileFolderOwner(PathModemFile, accountname, domainname)
        If ret = 0 Then
            AddLog("  Getting information about the current owner... Done.")
            AddLog("  Owner = " & domainname & "\" & accountname)
        Else
            AddLog("  Getting information about the current owner... Failed: " & RaiseAPIErrorByNumber(ret))
        End If
        ' Taking ownership first lets the access change below go through.
        ret = SetSecurityOwner(PathModemFile, SE_OBJECT_TYPE.SE_FILE_OBJECT, ConstructUniversalAndNTWellKnownSids("Administrators"), "")
        If ret = 0 Then
            AddLog("  Changing owner to 'Administrators'... Done.")
        Else
            AddLog("  Changing owner to 'Administrators'... Failed: " & RaiseAPIErrorByNumber(ret))
        End If
        ret = DoFullAccessFileFolder_Administrators(PathModemFile)
        If ret = 0 Then
            AddLog("  Providing full access rights for 'Administrators'... Done.")
        Else
            AddLog("  Providing full access rights for 'Administrators'... Failed: " & RaiseAPIErrorByNumber(ret))
        End If
        AddLog(PathModemFile & " permissions definition completed.")
        ' Replacing file
        s = "-------------------------"
        AddLog(s & Now.ToString & s)
        AddLog("Replacing " & PathModemFile & " with new file.")
        Dim PathNewModemFile As String = ""
        If bIs64bit Then
            PathNewModemFile = Path.Combine(Application.StartupPath, "x64\modem.sys")
        Else
            PathNewModemFile = Path.Combine(Application.StartupPath, "Win32\modem.sys")
        End If
        AddLog("  File to be copied: " & PathNewModemFile)
        AddLog("  Copying file " & PathNewModemFile & " to " & PathModemFile)
        Try
            ' Errors here are caught and logged so the permission revert below still runs.
            File.Copy(PathNewModemFile,
                      PathModemFile,
                      True)
            AddLog("  Copying... Done.")
        Catch
            AddLog("  Copying... Failed. Error code: " & Err.Number.ToString & " (" & Err.Description & ")")
        End Try
        ' Revert permissions on modem.sys
        s = "-------------------------"
        AddLog(s & Now.ToString & s)
        AddLog("Reverting " & PathModemFile & " permissions definition.")
        ret = RevokeAccessFileFolder_Administrators(PathModemFile)
        If ret = 0 Then
            AddLog("  Disabling full access rights for 'Administrators'... Done.")
        Else
            AddLog("  Disabling full access rights for 'Administrators'... Failed: " & RaiseAPIErrorByNumber(ret))
        End If
        ret = DoReadExecuteAccessFileFolder_Administrators(PathModemFile)
        If ret = 0 Then
            AddLog("  Providing standard access rights (Read and Execute) for 'Administrators'... Done.")
        Else
            AddLog("  Providing standard access rights (Read and Execute) for 'Administrators'... Failed: " & RaiseAPIErrorByNumber(ret))
        End If
        ' The owner is handed back only after the rights are reduced, since changing rights relies
        ' on Administrators still owning the file.
        ret = SetSecurityOwner(PathModemFile, SE_OBJECT_TYPE.SE_FILE_OBJECT, accountname, domainname)
        If ret = 0 Then
            AddLog("  Changing owner back to '" & domainname & "\" & accountname & "'... Done.")
        Else
            AddLog("  Changing owner back to '" & domainname & "\" & accountname & "'... Failed: " & RaiseAPIErrorByNumber(ret))
        End If
        AddLog("Reverting " & PathModemFile & " permissions definition completed.")
        ' Copying catalog file for digital signature
        s = "-------------------------"
        AddLog(s & Now.ToString & s)
        AddLog("Copying catalog file with digital signature.")
        Dim PathCatalogFile As String = ""
        Dim CatFiles() As String
        If bIs64bit Then
            CatFiles = Directory.GetFiles(Path.Combine(Application.StartupPath, "x64"), "*.cat")
        Else
            CatFiles = Directory.GetFiles(Path.Combine(Application.StartupPath, "Win32"), "*.cat")
        End If
        If UBound(CatFiles) <> -1 Then
            PathCatalogFile = CatFiles(0)
            AddLog("  File to be copied: " & PathCatalogFile)
            ' Unlike the test button, the catalog keeps its own file name in CatRoot.
            AddLog("  Copying file " & PathCatalogFile & " to " & Path.Combine(PathCatalogFolder, Path.GetFileName(PathCatalogFile)))
            Try
                File.Copy(PathCatalogFile,
                          Path.Combine(PathCatalogFolder, Path.GetFileName(PathCatalogFile)),
                          True)
                AddLog("  Copying... Done.")
            Catch
                AddLog("  Copying... Failed. Error code: " & Err.Number.ToString & " (" & Err.Description & ")")
            End Try
        Else
            If bIs64bit Then
                AddLog("  Failed. Catalog file not found in " & Path.Combine(Application.StartupPath, "x64"))
            Else
                AddLog("  Failed. Catalog file not found in " & Path.Combine(Application.StartupPath, "Win32"))
            End If
        End If
        ' Wow64RevertWow64FsRedirection
        s = "-------------------------"
        AddLog(s & Now.ToString & s)
        If bIs64bit Then
            ' The revert comes before re-enabling modems, so EnableDisableModems(True) runs with
            ' redirection back on, unlike the disable call.
            If Wow64RevertWow64FsRedirection(OldValue) Then
                AddLog("  Calling Wow64RevertWow64FsRedirection... Done.")
            Else
                AddLog("  Calling Wow64RevertWow64FsRedirection... Failed: " & RaiseAPIErrorByNumber(Err.LastDllError))
            End If
        End If
        ' Enable all modems
        s = "-------------------------"
        AddLog(s & Now.ToString & s)
        AddLog("Enabling modems.")
        EnableDisableModems(True)
        AddLog("Enabling modems attempt completed.")
    End Sub

    Private Sub ButtonReplaceModemSys_Click(sender As Object, e As EventArgs) Handles ButtonReplaceModemSys.Click
        ReplaceModemDriver()
    End Sub

    Private Sub ModemFixForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Runs automatically once, when the form is first shown.
        ReplaceModemDriver()
    End Sub
End Class
