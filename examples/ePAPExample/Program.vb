''' <summary>
''' ライブラリを使うクライアントプログラムの例
''' </summary>
Module Program

    ''' <summary>
    ''' 引数(サーバー, データベース, ユーザー, パスワード)があれば、インストーラと同じく既定インスタンスの
    ''' 接続設定として保存してから画面を開く。引数が無ければ保存済みの設定を使う。
    ''' </summary>
    Sub Main(ByVal args As String())
        ' Settings are saved only when exactly four arguments are given; any other count leaves
        ' the saved settings as they were.
        If args.Length = 4 Then
            Dim key As String = "ePAP\DataBase\Pap05DB"
            RegUtil.SaveSettingString("Server", args(0), key)
            RegUtil.SaveSettingString("DataBase", args(1), key)
            RegUtil.SaveSettingString("UserID", args(2), key)
            ' The password is saved as encoded bytes rather than a string, with the same
            ' FileEncoder key that the tests use.
            RegUtil.SaveSettingByts("Password", FileEncoder.EncodeString(args(3), "DECODE_KEY"), key)
        End If
        Application.EnableVisualStyles()
        Application.Run(New MainForm())
    End Sub

End Module
