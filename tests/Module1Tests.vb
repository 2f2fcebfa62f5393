Imports System.IO
Imports Xunit

' Each test starts the built conSQLbak.exe under mono, in a fresh folder holding its own 設定.ini, as a scheduler does.
Public Class Module1Tests
    ''' <summary>
    ''' Climbs four folders from the test output to the program built by the src project, so that
    ''' program must already be built as Debug/net48.
    ''' </summary>
    Private ReadOnly szExe As String = Path.GetFullPath(AppContext.BaseDirectory & "../../../../src/bin/Debug/net48/conSQLbak.exe")
    Private ReadOnly szFolder As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' The program runs in szFolder, which holds its 設定.ini and its log, while backups are written
    ''' to the separate szDir.
    ''' </summary>
    Private ReadOnly szDir As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly szLog As String = szFolder & "/バックアップ.log"

    ' The shipped 設定.ini with Dir pointed at szDir and szFrom replaced by szTo; returns the console output.
    Private Function fncRun(ByVal szFrom As String, ByVal szTo As String) As String
        Dim sz As String = File.ReadAllText(Path.GetDirectoryName(szExe) & "/設定.ini")
        ' Dir is rewritten first, so a szFrom such as "Dir=" & szDir matches the rewritten line,
        ' and an empty szFrom leaves the text unchanged.
        File.WriteAllText(szFolder & "/設定.ini", Replace(Replace(sz, "Dir=/tmp", "Dir=" & szDir), szFrom, szTo))
        Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & szExe & """")
        psi.WorkingDirectory = szFolder
        psi.Environment("MONO_IOMAP") = "all"
        psi.RedirectStandardOutput = True
        Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            ' Output is read to the end before waiting, so a full pipe cannot stall the child.
            sz = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
        Return sz
    End Function

    <Fact>
    Public Sub BacksUpTheDatabaseAndLogsIt()
        fncRun("", "")
        Dim pszBak() As String = Directory.GetFiles(szDir)
        Assert.Single(pszBak)
        ' Four digits, then five groups of two digits, all joined by underscores.
        Assert.Matches("^\d{4}(_\d\d){5}\.bak$", Path.GetFileName(pszBak(0)))
        Assert.Contains("りんご", File.ReadAllText(pszBak(0)))
        Assert.EndsWith("「バックアップ完了しました。」", File.ReadAllLines(szLog).Last())
    End Sub

    <Fact>
    Public Sub MissingSettingIsOnlyShownOnTheConsole()
        ' Dropping "TimeOut=" leaves that line without a key, so the setting cannot be read.
        Dim sz As String = fncRun("TimeOut=", "")
        ' The program reports the path with a backslash even though szFolder uses "/".
        Assert.Contains("設定ファイル読込みエラーです。：" & szFolder & "\設定.ini", sz)
        Assert.False(File.Exists(szLog))
        Assert.Empty(Directory.GetFiles(szDir))
    End Sub

    <Fact>
    Public Sub MissingDirIsLogged()
        fncRun("Dir=" & szDir, "Dir=" & szDir & "/none")
        Assert.Contains("エラー発生！：バックアップ用のフォルダが存在しません。", File.ReadAllText(szLog))
    End Sub

    <Fact>
    Public Sub WrongPwIsLoggedWithTheRefusal()
        ' The password gets "wrong" put in front of it, so the login is refused.
        fncRun("Pw=", "Pw=wrong")
        Assert.Matches("エラー発生！.*password authentication failed", File.ReadAllText(szLog))
        Assert.Empty(Directory.GetFiles(szDir))
    End Sub
End Class
