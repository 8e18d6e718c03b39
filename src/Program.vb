''' <summary>
''' Reads a settings file named by the second command-line argument through UpdateMain, then asks it
''' for update information and shows the outcome in a message box. With fewer than two arguments it
''' quits silently. A "Found" result triggers one more check at the moved location. An empty result
''' reports the new version, and "NOUPDATE", "INETERR" and "DATAERR" get their own notices; any
''' other result shows nothing.
''' </summary>
Module Program
    '使い方: OnLineUpdater2.exe --no-comfig "設定ファイル"
    Sub Main(ByVal args() As String)
        If args.Length < 2 Then Exit Sub
        Dim up As New UpdateMain
        up.LoadData(args(1))
        If Not up.Loaded Then
            MsgBox("設定ファイルが正しくありません。", MsgBoxStyle.Critical)
            Exit Sub
        End If
        Dim res As String = up.CheckUpdate()
        '更新情報が移動した場合は移動先をもう一度確認する
        If res = "Found" Then res = up.CheckUpdate()
        Select Case res
            Case ""
                Dim msg As String = up.Softname & " の新しいバージョンがあります。" & vbCrLf & _
                    "現在のバージョン: " & up.Ver & vbCrLf & "新しいバージョン: " & up.Newver & vbCrLf & up.Gaiyo
                If up.Upmsg <> "" Then msg &= vbCrLf & up.Upmsg
                MsgBox(msg, MsgBoxStyle.Information)
            Case "NOUPDATE"
                MsgBox(up.Softname & " は最新バージョンです。", MsgBoxStyle.Information)
            Case "INETERR"
                MsgBox("サーバーに接続できませんでした。", MsgBoxStyle.Exclamation)
            Case "DATAERR"
                MsgBox("更新情報が正しくありません。", MsgBoxStyle.Exclamation)
        End Select
    End Sub
End Module
