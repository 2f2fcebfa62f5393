' Stand-in for SQL-DMO, SQL Server's COM library: a PostgreSQL server takes SQL Server's place,
' reached through Debian's PostgreSQL client programs (psql, pg_dump).
Public Enum SQLDMO_BACKUP_TYPE
    SQLDMOBackup_Database = 0
End Enum

Public Class SQLServer
    Public LoginTimeout As Integer
    Private pszServer, pszLogin, pszPw As String

    Public Sub Connect(ByVal szServer As String, ByVal szLogin As String, ByVal szPw As String)
        pszServer = szServer
        pszLogin = szLogin
        pszPw = szPw
        Call fncRun("psql", "postgres", "-c ""select 1""")    'ログインの確認
    End Sub

    Public Sub Close()
        pszServer = Nothing
        pszLogin = Nothing
        pszPw = Nothing
    End Sub

    ' Runs a client program as this login and throws with its message when it fails.
    Friend Sub fncRun(ByVal szExe As String, ByVal szDb As String, ByVal szArgs As String)
        Dim psi As New Diagnostics.ProcessStartInfo(szExe, "-w " & szArgs)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("PGHOST") = pszServer
        psi.EnvironmentVariables("PGUSER") = pszLogin
        psi.EnvironmentVariables("PGPASSWORD") = pszPw
        psi.EnvironmentVariables("PGDATABASE") = szDb
        psi.EnvironmentVariables("PGCONNECT_TIMEOUT") = CStr(LoginTimeout)
        Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            p.StandardOutput.ReadToEnd()
            Dim szErr As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(szErr.Trim())
        End Using
    End Sub
End Class

Public Class Backup
    Public Action As SQLDMO_BACKUP_TYPE
    Public Database As String
    Public Files As String

    Public Sub SQLBackup(ByVal sqlServer As SQLServer)
        ' MONO_IOMAP does not reach a child process: hand the path on with "/".
        sqlServer.fncRun("pg_dump", Database, "-f """ & Files.Replace("\", "/") & """")
    End Sub
End Class
