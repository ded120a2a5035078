Imports System.Text
Imports System.IO

''' <summary>
''' Appends timestamped entries to a per-day, per-program log file in the user's roaming AppData
''' folder; the WebException overloads format failure details into one text and pass it to the
''' string overload, which alone touches the file.
''' </summary>
Public Class Logger
    ''' <summary>
    ''' Serializes threads of this process around building the path and appending; it does not
    ''' coordinate with other processes writing the same file.
    ''' </summary>
    Private Shared lockMe As New Object()

    Public Shared Sub WriteLine(ByVal log As String)
        SyncLock (lockMe)
            Dim LastLogFileName As String = String.Empty

            ' ApplicationData is the roaming per-user folder, so each Windows user gets separate
            ' logs.
            LastLogFileName = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            LastLogFileName = LastLogFileName & "\JalnorexSoftware\ePAP\Temp\"
            ' Built from Now on every call, so entries written after midnight go to the next day's
            ' file.
            LastLogFileName = LastLogFileName & Format(Now(), "yyyyMMdd") & "_"
            ' Argument zero is the program path and only its base name is kept, so
            ' C:\apps\tool.exe logs to yyyyMMdd_tool.log and each program has its own file.
            LastLogFileName = LastLogFileName & Path.GetFileNameWithoutExtension(System.Environment.GetCommandLineArgs(0)) & ".log"

            'output string
            Dim sb As New StringBuilder()
            ' Each entry is a header line with millisecond timestamp and AppDomain name, then the
            ' text, then CRLF; text that already ends in CRLF, as from the WebException overload,
            ' leaves a blank line.
            sb.Append(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff "))
            sb.Append("[" & AppDomain.CurrentDomain.FriendlyName & "]" & vbCrLf)
            sb.Append(log)
            sb.Append(vbCrLf)

            ''存在しない場合はフォルダの作成
            Dim dirPath As New FileInfo(LastLogFileName)
            ' FileInfo is used only to split off the directory; CreateDirectory builds every
            ' missing level of it.
            If Not System.IO.Directory.Exists(dirPath.DirectoryName) Then
                System.IO.Directory.CreateDirectory(dirPath.DirectoryName)
            End If

            ' Opened in append mode and closed after each entry by Using; characters Shift_JIS
            ' cannot represent are replaced by the encoding's fallback.
            Using sw As New System.IO.StreamWriter(LastLogFileName, True, _
            System.Text.Encoding.GetEncoding("Shift_JIS"))
                sw.Write(sb)
            End Using
        End SyncLock
    End Sub


    Public Shared Sub WriteLine(ByVal ex As System.Net.WebException)
        ' Passes an empty message so the leading message line is skipped.
        WriteLine("", ex)
    End Sub
    '+----------------------------------------------+
    '| この関数は、Net.WebExceptionの情報を出力します。 |
    '+----------------------------------------------+


    Public Shared Sub WriteLine(ByVal msg As String, ByVal ex As System.Net.WebException)

        Dim sb As StringBuilder
        sb = New StringBuilder
        Dim FtpResponse As System.Net.FtpWebResponse
        FtpResponse = Nothing

        If msg <> String.Empty Then
            sb.AppendLine(msg)
        End If


        '+----------------------------+
        '|　WebExceptionのステータス別情報の出力　|
        '+----------------------------+
        Select Case ex.Status

            '指定したキャッシュ エントリが見つかりませんでした。
            '(FTPプロトコルは,CacheEntryNotFoundエラーを発生させない)
            Case System.Net.WebExceptionStatus.CacheEntryNotFound
                sb.AppendLine("指定したキャッシュ エントリが見つかりませんでした。")

                'トランスポート レベルで、リモート サービス ポイントと通信できませんでした。
            Case System.Net.WebExceptionStatus.ConnectFailure
                sb.AppendLine("トランスポート レベルで、リモート サービス ポイントと通信できませんでした。")

                '接続を終了するのが早すぎました。
            Case System.Net.WebExceptionStatus.ConnectionClosed
                sb.AppendLine("接続を終了するのが早すぎました。")

                'Keep-alive ヘッダーを指定する要求のための接続が予期せずに閉じられました。
            Case System.Net.WebExceptionStatus.KeepAliveFailure
                sb.AppendLine("Keep-alive ヘッダーを指定する要求のための接続が予期せずに閉じられました。")

                'サーバーに要求を送信、またはサーバーからの応答を受信しているときに、制限長を超えるメッセージが渡されました。
            Case System.Net.WebExceptionStatus.MessageLengthLimitExceeded
                sb.AppendLine("サーバーに要求を送信、またはサーバーからの応答を受信しているときに、制限長を超えるメッセージが渡されました。")

                '名前解決サービスがホスト名を解決できませんでした。
            Case System.Net.WebExceptionStatus.NameResolutionFailure
                sb.AppendLine("名前解決サービスがホスト名を解決できませんでした。")

                '内部非同期要求が保留中です。
            Case System.Net.WebExceptionStatus.Pending
                sb.AppendLine("内部非同期要求が保留中です。")

                '要求がパイプライン処理された要求で、応答の受信前に接続が閉じられました。
            Case System.Net.WebExceptionStatus.PipelineFailure
                sb.AppendLine("要求がパイプライン処理された要求で、応答の受信前に接続が閉じられました。")

                'サーバーから受信した応答は完了しましたが、プロトコルレベルのエラーを示しています。たとえば、「401 アクセス拒否」 などの HTTP プロトコル エラーは、このステータスを使用します。 
            Case System.Net.WebExceptionStatus.ProtocolError
                sb.AppendLine("サーバーから受信した応答は完了しましたが、プロトコルレベルのエラーを示しています。たとえば、「401 アクセス拒否」 などの HTTP プロトコル エラーは、このステータスを使用します。 ")

                '名前解決サービスがプロキシ ホスト名を解決できませんでした。
            Case System.Net.WebExceptionStatus.ProxyNameResolutionFailure
                sb.AppendLine("名前解決サービスがプロキシ ホスト名を解決できませんでした。")

                'リモート サーバーから完全な応答が受信されませんでした。
            Case System.Net.WebExceptionStatus.ReceiveFailure
                sb.AppendLine("リモート サーバーから完全な応答が受信されませんでした。")

                '要求がキャンセルされたか、WebRequest.Abort メソッドが呼び出されたか、または分類できないエラーが発生しました。これは Status の既定値です。
            Case System.Net.WebExceptionStatus.RequestCanceled
                sb.AppendLine("要求がキャンセルされたか、WebRequest.Abort メソッドが呼び出されたか、または分類できないエラーが発生しました。これは Status の既定値です。")


                '要求はキャッシュ ポリシーで許可されませんでした。これは通常、要求をキャッシュに保存できず、有効なポリシーによってサーバーへの要求の送信が禁止されている場合に発生します。このステータスは、要求メソッドが要求本体の存在を示している場合、要求メソッドがサーバーとの直接の対話を要求している場合、または要求に条件ヘッダーが含まれている場合に受け取ることがあります。
            Case System.Net.WebExceptionStatus.RequestProhibitedByCachePolicy
                ' The long description is built from several Append calls and ended once by
                ' AppendLine, so it stays one line like the other cases.
                sb.Append("要求はキャッシュ ポリシーで許可されませんでした。")
                sb.Append("これは通常、要求をキャッシュに保存できず、")
                sb.Append("有効なポリシーによってサーバーへの要求の送信が禁止されている場合に発生します。")
                sb.Append("このステータスは、")
                sb.Append("要求メソッドが要求本体の存在を示している場合、")
                sb.Append("要求メソッドがサーバーとの直接の対話を要求している場合、")
                sb.AppendLine("または要求に条件ヘッダーが含まれている場合に受け取ることがあります。")

                'この要求はプロキシで許可されませんでした。
            Case System.Net.WebExceptionStatus.RequestProhibitedByProxy
                sb.AppendLine("この要求はプロキシで許可されませんでした。")

                'SSL を使用して接続を確立する際にエラーが発生しました。
            Case System.Net.WebExceptionStatus.SecureChannelFailure
                sb.AppendLine("SSL を使用して接続を確立する際にエラーが発生しました。")

                '完全な要求をリモート サーバーに送信できませんでした。
            Case System.Net.WebExceptionStatus.SendFailure
                sb.AppendLine("完全な要求をリモート サーバーに送信できませんでした。")

                'サーバー応答が有効な HTTP 応答ではありません。
            Case System.Net.WebExceptionStatus.ServerProtocolViolation
                sb.AppendLine("サーバー応答が有効な HTTP 応答ではありません。")

                'エラーは発生しませんでした。
            Case System.Net.WebExceptionStatus.Success
                sb.AppendLine("エラーは発生しませんでした。")

                '要求のタイムアウト時間中に応答が受信されませんでした。
            Case System.Net.WebExceptionStatus.Timeout
                sb.AppendLine("要求のタイムアウト時間中に応答が受信されませんでした。")

                'サーバー証明書を検証できませんでした。
            Case System.Net.WebExceptionStatus.TrustFailure
                sb.AppendLine("サーバー証明書を検証できませんでした。")

                '未知の種類の例外が発生しました。
            Case System.Net.WebExceptionStatus.UnknownError
                ' A status not listed in these cases adds no description; the general fields below
                ' are written in every case.
                sb.AppendLine("未知の種類の例外が発生しました。")

        End Select


        '+----------------------------+
        '|　WebException関連情報全般の出力　　|
        '+----------------------------+
        sb.AppendLine("WebException.Message: " & ex.Message)
        sb.AppendLine("WebException.ToString: " & ex.ToString())

        ' Response is Nothing when no server reply was received, and then only the general fields
        ' are logged.
        If Not ex.Response Is Nothing Then
            '+----------------------------+
            '|　FtpWebResponse関連情報全般の出力　|
            '+----------------------------+
            FtpResponse = ex.Response

            ' The assignment above converts Response to FtpWebResponse, so this block expects
            ' exceptions from FTP requests; StatusCode is the FTP reply code, such as 550 when a
            ' file is unavailable.
            sb.AppendLine("FtpWebResponse.StatusCode: " & FtpResponse.StatusCode.ToString())
            sb.AppendLine("FtpWebResponse.StatusDescription: " & FtpResponse.StatusDescription)
            sb.AppendLine("FtpWebResponse.BannerMessage: " & FtpResponse.BannerMessage)
            sb.AppendLine("FtpWebResponse.WelcomeMessage: " & FtpResponse.WelcomeMessage)
            sb.AppendLine("FtpWebResponse.ExitMessage: " & FtpResponse.ExitMessage)
            sb.AppendLine("FtpWebResponse.ToString: " & FtpResponse.ToString())

        End If


        ' Hands everything to the string overload, which adds the header and takes the lock;
        ' building the text needs no lock because sb is local to this call.
        WriteLine(sb.ToString)


        If Not FtpResponse Is Nothing Then
            ' The response is closed only after its fields have been read into the log text.
            FtpResponse.Close()
        End If

        sb.Length = 0
    End Sub
End Class
