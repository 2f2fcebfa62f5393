' Stand-in for kernel32's GetPrivateProfileString, which Mono does not have: reads one key of an ini file.
Module Kernel32

    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        ' Nothing as section or key name yields the default here, whereas Windows returns all
        ' section or key names.
        Dim sz As String = lpDefault
        Dim szSection As String = ""
        Dim szParts() As String
        If IO.File.Exists(lpFileName) Then
            For Each szLine As String In IO.File.ReadAllLines(lpFileName)
                szLine = Trim(szLine)
                szParts = Split(szLine, "=", 2)
                If szLine.StartsWith("[") And szLine.EndsWith("]") Then
                    szSection = Trim(Mid(szLine, 2, szLine.Length - 2))
                ElseIf szParts.Length = 2 AndAlso String.Compare(szSection, lpAppName, True) = 0 AndAlso String.Compare(Trim(szParts(0)), lpKeyName, True) = 0 Then
                    sz = Trim(szParts(1))
                    Exit For
                End If
            Next
        End If
        sz = Left(sz, nSize - 1)      'null の分を残す
        lpReturnedString = sz & vbNullChar
        Return sz.Length
    End Function
End Module
