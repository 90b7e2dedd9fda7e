' Shows the ModemFixForm window if the IsAdministrator check passes, otherwise passes the
' program's own executable path to ExecuteProcessAndExit; AddLog writes each message to the form's
' debug box and to a log file.
Imports System.Diagnostics
Imports System.IO
Imports System
Imports System.Windows.Forms

Module ModuleMain


    Public Form1 As ModemFixForm

    <STAThread>
    Public Sub Main()
        If m_Authorization.IsAdministrator() Then
            Call Application.EnableVisualStyles()
            Form1 = New ModemFixForm
            Application.Run(Form1)
        Else
            m_Shell.ExecuteProcessAndExit(Application.ExecutablePath, ProcessWindowStyle.Normal, Nothing, True)
        End If
    End Sub

    Public Sub AddLog(str As String)
        ' Form1 is only set in Main, so AddLog needs the form to exist first.
        Form1.TextBoxDebug.Text = Form1.TextBoxDebug.Text & str + vbCrLf
        Form1.TextBoxDebug.SelectionStart = Len(Form1.TextBoxDebug.Text)
        Form1.TextBoxDebug.ScrollToCaret()

        ' True opens the file for appending, so lines from earlier runs stay.
        Using writer As New StreamWriter(Path.Combine(Application.StartupPath, "FixModem_log.txt"), True, System.Text.Encoding.UTF8)
            writer.WriteLine(str)
        End Using
    End Sub

End Module
