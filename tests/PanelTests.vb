''' <summary>
''' The hidden test panel's buttons, each one step of the fix on the paths in the form's boxes.
''' </summary>
Public Class PanelTests

    ''' <summary>
    ''' The panel buttons below act on the paths in the form's boxes, so Get Paths is clicked first
    ''' to fill them.
    ''' </summary>
    Private Shared Function ShowWithPaths(Work As WorkFolder) As ModemFixForm
        Dim Form = Work.ShowForm()
        Work.Click(Form.ButtonGetPaths)
        Return Form
    End Function

    <Fact>
    Public Sub OwnerButtonsReadTakeAndHandBackTheOwner()
        Using Work As New WorkFolder
            Dim Form = ShowWithPaths(Work)
            Work.Click(Form.ButtonOwnerBack)
            ' Handing the owner back before Get Owner has filled the owner boxes is expected to
            ' give a message starting with code 1332 and to leave the owner unchanged.
            Assert.StartsWith("1332 ", Work.Messages.Single())
            Assert.Equal(WorkFolder.TrustedInstaller, Work.Owner())
            Work.Click(Form.ButtonGetOwner)
            Assert.Equal("NT SERVICE", Form.TextBoxOwnerDomain.Text)
            Assert.Equal("TrustedInstaller", Form.TextBoxOwnerAccount.Text)
            Work.Click(Form.ButtonChangeOwnerToAdmin)
            Assert.StartsWith("0 ", Work.Messages.Single())
            ' S-1-5-32-544 is the Administrators SID that AllocateAdministratorsSid builds.
            Assert.Equal("S-1-5-32-544", Work.Owner())
            Work.Click(Form.ButtonOwnerBack)
            Assert.Equal(WorkFolder.TrustedInstaller, Work.Owner())
        End Using
    End Sub

    <Fact>
    Public Sub LocalizedAdministratorsStillTakeOwnershipAndHandItBack()
        ' The Administrators SID gets a non-English account name in win32.state, and taking
        ' ownership must still reach that SID.
        Using Work As New WorkFolder("Администраторы")
            Dim Form = ShowWithPaths(Work)
            ' Shown has already run the automatic fix here; its debug text must report no failure,
            ' and the owner must be back to TrustedInstaller.
            Assert.DoesNotContain("Failed", Form.TextBoxDebug.Text)
            Assert.Equal(WorkFolder.TrustedInstaller, Work.Owner())
            Work.Click(Form.ButtonChangeOwnerToAdmin)
            Assert.Equal("S-1-5-32-544", Work.Owner())
        End Using
    End Sub

    <Fact>
    Public Sub FullAccessThenNoFullAccessLeavesReadAndExecute()
        Using Work As New WorkFolder
            Dim Form = ShowWithPaths(Work)
            Work.Click(Form.ButtonFullAccess)
            Assert.Equal("1f01ff", Work.Administrators())
            Work.Click(Form.ButtonNoFullAccess)
            ' Click clears Messages first, so both codes come from the No Full Access click alone;
            ' the mask left is read Or execute, &H120089 Or &H1200A0.
            Assert.Equal({"0 ", "0 "}, Work.Messages.Select(Function(Message) Message.Substring(0, 2)))
            Assert.Equal("1200a9", Work.Administrators())
        End Using
    End Sub

    <Fact>
    Public Sub DisableAndEnableModemsChangeOnlyTheModems()
        Using Work As New WorkFolder
            Dim Form = Work.ShowForm()
            Work.Click(Form.ButtonDisableModems)
            Assert.Contains("MDM_A" & vbTab & "disabled", Work.State())
            Assert.Contains("MDM_B" & vbTab & "disabled", Work.State())
            Work.Click(Form.ButtonEnableModems)
            Assert.Contains("MDM_A" & vbTab & "enabled", Work.State())
            Assert.Contains("MDM_B" & vbTab & "enabled", Work.State())
            Assert.Contains("PNP0501" & vbTab & "disabled", Work.State())
        End Using
    End Sub

    <Fact>
    Public Sub CopyModemSysCopiesTheExeFoldersFileOnlyWhenThere()
        Using Work As New WorkFolder
            Dim Form = ShowWithPaths(Work)
            ' With no modem.sys beside the exe, the copy button must leave the old driver in
            ' place.
            File.WriteAllText("drivers\modem.sys", "old driver")
            Work.Click(Form.ButtonCopyModemSys)
            Assert.Equal("old driver", File.ReadAllText("drivers\modem.sys"))
            File.WriteAllText(Path.Combine(Application.StartupPath, "modem.sys"), "driver beside the exe")
            Work.Click(Form.ButtonCopyModemSys)
            Assert.Equal("driver beside the exe", File.ReadAllText("drivers\modem.sys"))
        End Using
    End Sub

    <Fact>
    Public Sub GetCatalogNameFindsTheExeFoldersCatalog()
        Using Work As New WorkFolder
            Dim Form = Work.ShowForm()
            Work.Click(Form.ButtonGetCatalogName)
            ' Before new.cat exists beside the exe, the catalog box stays empty.
            Assert.Equal("", Form.TextBoxCatalogFile.Text)
            File.WriteAllText(Path.Combine(Application.StartupPath, "new.cat"), "catalog")
            Work.Click(Form.ButtonGetCatalogName)
            Assert.Equal(Path.Combine(Application.StartupPath, "new.cat"), Form.TextBoxCatalogFile.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CopyAndDeleteCatalogUseTheFixedName()
        Using Work As New WorkFolder
            Dim Form = ShowWithPaths(Work)
            Dim Patch = Path.Combine(WorkFolder.CatalogFolder, "modem_sys_patch.cat")
            ' The box points at the x64\new.cat the constructor wrote, yet the copy is expected
            ' under the fixed name modem_sys_patch.cat.
            Form.TextBoxCatalogFile.Text = Path.Combine(Application.StartupPath, "x64", "new.cat")
            Work.Click(Form.ButtonCopyCatalog)
            Assert.Equal("catalog", File.ReadAllText(Patch))
            Work.Click(Form.ButtonDeleteCatalog)
            Assert.False(File.Exists(Patch))
            ' Delete removes only the fixed-name copy; the new.cat that the automatic fix placed
            ' stays.
            Assert.True(File.Exists(Path.Combine(WorkFolder.CatalogFolder, "new.cat")))
            Work.Click(Form.ButtonDeleteCatalog)
            ' A second delete finds no file and reports it in a single message box.
            Assert.Equal("File not exist!", Work.Messages.Single())
        End Using
    End Sub

End Class
