' Runs the form end to end inside a WorkFolder, then checks the win32.state lines, the log and the
' path boxes it leaves. Parallel runs are off because WorkFolder changes the process-wide current
' directory and writes fixed files beside the exe, which two tests at once would share.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests

    <Fact>
    Public Sub AutomaticFixReplacesTheDriverAndCatalogAndPutsBackOwnerRightsAndModems()
        Using Work As New WorkFolder
            ' Showing the form with the test panel hidden still runs the automatic fix from Shown,
            ' so no click is needed.
            Work.ShowForm(False)
            Assert.Equal("new driver", File.ReadAllText("drivers\modem.sys"))
            Assert.Equal("catalog", File.ReadAllText(Path.Combine(WorkFolder.CatalogFolder, "new.cat")))
            Dim State = Work.State()
            Assert.Contains("owner" & vbTab & "drivers\modem.sys" & vbTab & WorkFolder.TrustedInstaller & vbLf, State)
            ' 1200a9 is FILE_GENERIC_READ Or FILE_GENERIC_EXECUTE (&H120089 Or &H1200A0), so
            ' Administrators end with read and execute rather than full access.
            Assert.Contains("ace" & vbTab & "drivers\modem.sys" & vbTab & "S-1-5-32-544" & vbTab & "1200a9" & vbLf, State)
            Assert.DoesNotContain("MDM_A" & vbTab & "disabled", State)
            Assert.DoesNotContain("MDM_B" & vbTab & "disabled", State)
            Assert.Contains("PNP0501" & vbTab & "disabled", State)
            Dim Log = File.ReadAllText(Path.Combine(Application.StartupPath, "FixModem_log.txt"))
            Assert.Contains("Owner = NT SERVICE\TrustedInstaller", Log)
            Assert.DoesNotContain("Failed", Log)
        End Using
    End Sub

    <Fact>
    Public Sub GetPathsFillsTheDriverAndCatalogFolderBoxes()
        Using Work As New WorkFolder
            Dim Form = Work.ShowForm()
            Work.Click(Form.ButtonGetPaths)
            Assert.Equal(1, Work.Messages.Count)
            Assert.Equal("drivers\modem.sys", Form.TextBoxFileName.Text)
            Assert.Equal(WorkFolder.CatalogFolder, Form.TextBoxCatalogFolder.Text)
        End Using
    End Sub

End Class
