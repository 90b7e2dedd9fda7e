''' <summary>
''' Module that holds the functions used to start other programs
''' </summary>
''' <remarks></remarks>
Friend Module m_Shell

    ''' <summary>
    ''' Starts FileName, with the "runas" verb (the elevation prompt) when RunAsAdministrator is
    ''' True, and ends this process, also when the start fails or the user declines elevation.
    ''' </summary>
    Public Sub ExecuteProcessAndExit(ByVal FileName As String, ByVal WindowStyle As ProcessWindowStyle, ByVal Arguments As String, ByVal RunAsAdministrator As Boolean)
        Dim StartInfo As New ProcessStartInfo(FileName, Arguments)
        StartInfo.WindowStyle = WindowStyle
        StartInfo.UseShellExecute = True
        If RunAsAdministrator Then StartInfo.Verb = "runas"
        Try
            Process.Start(StartInfo)
        Catch
        End Try
        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' Starts FileName and returns the new process's Id, or 0 when it can't be started; no
    ''' exception leaves this function.
    ''' </summary>
    Public Function Shell_Net(ByVal FileName As String, ByVal Arguments As String, ByVal WindowStyle As ProcessWindowStyle) As Integer
        Try
            Dim StartInfo As New ProcessStartInfo(FileName, Arguments)
            StartInfo.WindowStyle = WindowStyle
            Return Process.Start(StartInfo).Id
        Catch
            Return 0
        End Try
    End Function

End Module
