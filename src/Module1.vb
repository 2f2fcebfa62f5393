' Backs up one SQL Server database to a .bak file named from the current time. Main reads five
' settings from the "Connect" section of 設定.ini in the working folder and stops at the first one
' that is missing. It then checks that the backup folder exists, logs in as sa through SQL-DMO,
' and runs a full database backup. Success and errors are appended to バックアップ.log in the same
' folder, and Finally always closes the server object.
Imports SQLDMO
Module Module1

    Public Declare Sub Sleep Lib "kernel32" (ByVal sec As Integer)
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lplFilename As String) As Integer

    Public pszServer, pszPw, pszDbName, pszDir, psz接続文字列, pszTimeOut As String
    Public Const pc設定iniFile = "\設定.ini"
    Public Const pcLogFile = "\バックアップ.log"

    ''' <summary>
    ''' Created once when the module loads; Main sets its properties and runs it.
    ''' </summary>
    Dim WithEvents sqlDmoBackup As New SQLDMO.Backup

    Sub Main()
        Dim sqlServer1 As New SQLDMO.SQLServer
        Try
            ' A missing key exits without a log entry; only the reader's console message shows.
            If Not (fncサーバー情報読込みini("ServerName", pszServer)) Then
                Exit Sub
            End If
            If Not (fncサーバー情報読込みini("DbName", pszDbName)) Then
                Exit Sub
            End If
            If Not (fncサーバー情報読込みini("Pw", pszPw)) Then
                Exit Sub
            End If
            If Not (fncサーバー情報読込みini("Dir", pszDir)) Then
                Exit Sub
            End If
            If Not (fncサーバー情報読込みini("TimeOut", pszTimeOut)) Then
                Exit Sub
            End If
            ' This is the only pre-check that writes to the log.
            If Not (IO.Directory.Exists(pszDir)) Then
                Dim sz As String
                sz = "エラー発生！：バックアップ用のフォルダが存在しません。"
                Call fncLog保存(sz)
                Exit Sub
            End If


            Console.WriteLine("SQLServerに接続中．．．" & vbCrLf & vbCrLf)
            With sqlServer1
                ' The string is converted implicitly; non-numeric text throws and goes to the
                ' Catch below.
                .LoginTimeout = pszTimeOut
                .Connect(pszServer, "sa", pszPw) 'sqlserver名 、ユーザー、パスワード
            End With

            Console.WriteLine("バックアップ中．．．" & vbCrLf)
            With sqlDmoBackup
                .Action = SQLDMO_BACKUP_TYPE.SQLDMOBackup_Database   'SQLDMOBackup_Database:=０
                .Database = pszDbName			  'Database名
                ' The name has one-second resolution, so two runs in the same second target the
                ' same file.
                .Files = pszDir & "\" & Format(Now(), "yyyy_MM_dd_HH_mm_ss") & ".bak"			  'バックアップファイル名
                .SQLBackup(sqlServer1)			  'バックアップ実行
            End With

            Call fncLog保存("「バックアップ完了しました。」")

        Catch ex As Exception
            Dim sz As String
            sz = "エラー発生！" & ex.Message & "：" & ex.StackTrace
            Console.WriteLine(sz)
            Call fncLog保存(sz)
        Finally
            sqlServer1.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sets szAns and returns True only when the API returns at least one character; otherwise
    ''' szAns keeps its old value.
    ''' </summary>
    Private Function fncサーバー情報読込みini(ByVal szKey As String, ByRef szAns As String) As Boolean
        fncサーバー情報読込みini = False

        Try
            Dim rtn As Integer

            Dim szFilePath As String
            Dim szCurFolder As String
            Dim szS As String

            Dim strINIsection As String

            ' CurDir is the process working folder, so both files depend on where the program is
            ' started.
            szCurFolder = CurDir()                           'カレントフォルダ
            szFilePath = szCurFolder & pc設定iniFile

            ' The size includes the terminating null, so values longer than 49 characters come
            ' back cut short.
            szS = Space(50)                             '50 <パラメータの数>
            strINIsection = "Connect"
            rtn = GetPrivateProfileString(strINIsection, szKey, "", szS, 50, szFilePath)
            If 0 < rtn Then
                ' For the value SRV01, rtn is 5 and a null follows, so InStr gives 6 and Mid keeps
                ' the 5 characters.
                szAns = Mid(szS, 1, InStr(szS, vbNullChar) - 1)
                fncサーバー情報読込みini = True
            Else
                Console.WriteLine("設定ファイル読込みエラーです。：" & szFilePath)
            End If


        Catch ex As Exception
            Console.WriteLine(ex.Message & vbCr & vbCr & ex.StackTrace)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Opens, appends and closes on each call; a failure only reaches the console and returns
    ''' False.
    ''' </summary>
    Private Function fncLog保存(ByVal szMessage As String) As Boolean
        fncLog保存 = False
        Try
            Dim f読書込みFiles1 As Integer

            Dim szFilePath As String
            Dim szCurFolder As String

            szCurFolder = CurDir()                           'カレントフォルダ
            szFilePath = szCurFolder & pcLogFile

            'Log書込み
            f読書込みFiles1 = FreeFile()
            FileOpen(f読書込みFiles1, szFilePath, OpenMode.Append)
            PrintLine(f読書込みFiles1, Format(Now(), "yyyy/MM/dd HH:mm ss") & "[s]：" & szMessage)
            FileClose(f読書込みFiles1)
            fncLog保存 = True

        Catch ex As Exception
            Console.WriteLine(ex.Message & vbCr & vbCr & ex.StackTrace)
        Finally
        End Try
    End Function
End Module
