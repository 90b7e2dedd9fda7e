''' <summary>
''' A temporary working folder standing for System32, with its own win32.state and
''' drivers\modem.sys, and the new x64\modem.sys and a catalog beside the test's exe; the form is
''' made and shown as Main does it, and every message box it opens is closed and its text kept.
''' </summary>
Public Class WorkFolder
    Implements IDisposable

    ''' <summary>
    ''' SID of TrustedInstaller; win32.state maps it to NT SERVICE\TrustedInstaller and makes it the
    ''' driver's first owner.
    ''' </summary>
    Public Const TrustedInstaller As String = "S-1-5-80-956008885-3418522649-1831038044-1853292631-2271478464"
    Public Const CatalogFolder As String = "CatRoot\{F750E6C3-38EE-11D1-85E5-00C04FC295EE}"
    ''' <summary>
    ''' Text of each modal window Closer has closed since the last Click.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Kept so that Dispose can restore the current directory before it deletes Folder.
    ''' </summary>
    Private ReadOnly OldFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Files beside the test's exe, outside Folder, that Dispose deletes one by one; the
    ''' constructor writes the first two, the form or the tests the rest.
    ''' </summary>
    Private ReadOnly NewFiles() As String = {Path.Combine(Application.StartupPath, "x64\modem.sys"), Path.Combine(Application.StartupPath, "x64", "new.cat"), Path.Combine(Application.StartupPath, "FixModem_log.txt"), Path.Combine(Application.StartupPath, "modem.sys"), Path.Combine(Application.StartupPath, "new.cat")}
    ''' <summary>
    ''' A message box blocks the click that opened it, but this timer still ticks in that box's
    ''' message loop and closes it.
    ''' </summary>
    Private WithEvents Closer As New Timer With {.Interval = 50}

    Public Sub New(Optional Administrators As String = "Administrators")
        Directory.CreateDirectory(Folder)
        ' From here on, relative paths such as drivers\modem.sys and win32.state resolve inside
        ' Folder.
        Directory.SetCurrentDirectory(Folder)
        Directory.CreateDirectory(CatalogFolder)
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "x64"))
        File.WriteAllText("drivers\modem.sys", "old driver")
        File.WriteAllText(NewFiles(0), "new driver")
        File.WriteAllText(NewFiles(1), "catalog")
        ' Tab-separated lines: account maps a SID to domain and name, device gives class, name, id
        ' and state, owner gives a path's owner SID, ace gives one SID's access mask in hex; both
        ' modems and the port start disabled.
        File.WriteAllText("win32.state", String.Join(vbLf,
            "account" & vbTab & "S-1-5-32-544" & vbTab & "BUILTIN" & vbTab & Administrators,
            "account" & vbTab & TrustedInstaller & vbTab & "NT SERVICE" & vbTab & "TrustedInstaller",
            "device" & vbTab & "{2C7089AA-2E0E-11D1-B114-00C04FC2AAE4}" & vbTab & "Modem A" & vbTab & "MDM_A" & vbTab & "disabled",
            "device" & vbTab & "{86E0D1E0-8089-11D0-9CE4-08003E301F73}" & vbTab & "Port" & vbTab & "PNP0501" & vbTab & "disabled",
            "device" & vbTab & "{2C7089AA-2E0E-11D1-B114-00C04FC2AAE4}" & vbTab & "Modem B" & vbTab & "MDM_B" & vbTab & "disabled",
            "owner" & vbTab & "drivers\modem.sys" & vbTab & TrustedInstaller,
            "ace" & vbTab & "drivers\modem.sys" & vbTab & TrustedInstaller & vbTab & "1f01ff",
            "ace" & vbTab & "drivers\modem.sys" & vbTab & "S-1-5-32-544" & vbTab & "1200a9") & vbLf)
    End Sub

    ''' <summary>
    ''' Makes and shows the form as Main does; Shown runs the automatic fix at once.
    ''' </summary>
    Public Function ShowForm(Optional ShowPanel As Boolean = True) As ModemFixForm
        ' Closer runs from before Show, so every message box the form opens, the automatic fix's
        ' included, gets closed.
        Closer.Start()
        ' Closer_Tick and Dispose tell the main form apart through Form1.
        Form1 = New ModemFixForm
        Form1.Show()
        Form1.PanelTests.Visible = ShowPanel
        Return Form1
    End Function

    Public Sub Click(Button As Button)
        ' Cleared first, so Messages holds only what this click opens.
        Messages.Clear()
        Button.PerformClick()
    End Sub

    Public Function State() As String
        Return File.ReadAllText("win32.state")
    End Function

    Public Function Owner() As String
        ' Third field of the one owner line, the owner SID; Single throws if that line is missing
        ' or repeated.
        Return State().Split(CChar(vbLf)).Single(Function(Line) Line.StartsWith("owner" & vbTab)).Split(CChar(vbTab))(2)
    End Function

    Public Function Administrators() As String
        ' Fourth field of the Administrators ace on drivers\modem.sys: its access mask in hex,
        ' such as 1200a9.
        Return State().Split(CChar(vbLf)).Single(Function(Line) Line.StartsWith("ace" & vbTab & "drivers\modem.sys" & vbTab & "S-1-5-32-544" & vbTab)).Split(CChar(vbTab))(3)
    End Function

    Private Sub Closer_Tick(sender As Object, e As EventArgs) Handles Closer.Tick
        ' ToList copies the open forms first, because closing one changes Application.OpenForms
        ' while it is walked.
        For Each Form As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Form IsNot Form1 AndAlso Form.Modal Then
                ' A message box form keeps its text in the private msgbox_text field; any other
                ' modal form gives its title instead.
                Dim Text = Form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(If(Text Is Nothing, Form.Text, CStr(Text.GetValue(Form))))
                Form.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Closer.Dispose()
        If Form1 IsNot Nothing Then Form1.Dispose()
        ' The current directory goes back to OldFolder before Folder and all it holds are deleted.
        Directory.SetCurrentDirectory(OldFolder)
        Directory.Delete(Folder, True)
        For Each Name In NewFiles
            File.Delete(Name)
        Next
    End Sub

End Class
