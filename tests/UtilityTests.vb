Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class UtilityTests

    ''' <summary>
    ''' Makes a fresh temporary folder named with a 32-digit GUID ("N" format has no hyphens), so
    ''' runs never share files; the folder is not deleted afterwards.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "epap_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub NullReplace_ReplacesDBNullAndNonNumericStrings()
        Assert.Equal(12, NullReplace.NInt("12"))
        Assert.Equal(1.5D, NullReplace.NDec(1.5))
        Assert.Equal("abc", NullReplace.NStr("abc"))
        Assert.True(NullReplace.NBool(True))
        ' DBNull maps to each type's default: 0, 0D, an empty string and False.
        Assert.Equal(0, NullReplace.NInt(DBNull.Value))
        Assert.Equal(0D, NullReplace.NDec(DBNull.Value))
        Assert.Equal("", NullReplace.NStr(DBNull.Value))
        Assert.False(NullReplace.NBool(DBNull.Value))
        ' Non-numeric strings also yield 0 instead of throwing a conversion error.
        Assert.Equal(0, NullReplace.NInt("abc"))
        Assert.Equal(0D, NullReplace.NDec("abc"))
    End Sub

    <Fact>
    Public Sub EscapeArg_QuotesAndEscapesQuotesAndBackslashes()
        ' The argument is wrapped in quotes, and each quote gets a backslash. Backslashes directly
        ' before a quote or the closing quote are doubled: a\ becomes "a\\" and a\"b becomes
        ' "a\\\"b", so the closing quote is never escaped.
        Assert.Equal("""abc""", Strings.EscapeArg("abc"))
        Assert.Equal("""a\""b""", Strings.EscapeArg("a""b"))
        Assert.Equal("""a\\""", Strings.EscapeArg("a\"))
        Assert.Equal("""a\\\""b""", Strings.EscapeArg("a\""b"))
    End Sub

    <Fact>
    Public Sub FileEncoder_RoundTripsFilesAndStrings()
        Dim dir As String = NewFolder()
        Dim src As String = Path.Combine(dir, "src.bin")
        Dim enc As String = Path.Combine(dir, "enc.bin")
        Dim dec As String = Path.Combine(dir, "dec.bin")
        ' Mixes Japanese and ASCII text, so multi-byte UTF-8 sequences must survive the round
        ' trip.
        Dim data As Byte() = Encoding.UTF8.GetBytes("暗号化のテスト data 0123456789")
        File.WriteAllBytes(src, data)
        FileEncoder.Encode(src, enc, "KEY")
        Assert.NotEqual(data, File.ReadAllBytes(enc))
        FileEncoder.Decode(enc, dec, "KEY")
        Assert.Equal(data, File.ReadAllBytes(dec))

        Dim bytes As Byte() = FileEncoder.EncodeString("パスワード", "KEY")
        ' The string form is compared with UTF-16 bytes, which shows that EncodeString does more
        ' than plain Unicode encoding.
        Assert.NotEqual(Encoding.Unicode.GetBytes("パスワード"), bytes)
        Assert.Equal("パスワード", FileEncoder.DecodeString(bytes, "KEY"))
    End Sub

    <Fact>
    Public Sub FileEncoder_WrongKeyAndMissingFileThrow()
        ' xUnit's Throws matches the exact type, so the wrong key must surface as a plain
        ' Exception with a fixed message, with the underlying failure kept as InnerException.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() FileEncoder.DecodeString(FileEncoder.EncodeString("secret", "KEY"), "OTHER"))
        Assert.Equal("復号化できません。", ex.Message)
        Assert.NotNull(ex.InnerException)
        Dim dir As String = NewFolder()
        File.WriteAllText(Path.Combine(dir, "plain.txt"), "secret")
        FileEncoder.Encode(Path.Combine(dir, "plain.txt"), Path.Combine(dir, "enc.bin"), "KEY")
        ex = Assert.Throws(Of Exception)(Sub() FileEncoder.Decode(Path.Combine(dir, "enc.bin"), Path.Combine(dir, "dec.txt"), "OTHER"))
        Assert.Equal("復号化できません。", ex.Message)
        ' A missing source file gives the encryption-failure message, and the inner exception
        ' carries its own fixed "file does not exist" text.
        ex = Assert.Throws(Of Exception)(Sub() FileEncoder.Encode(Path.Combine(dir, "none.bin"), Path.Combine(dir, "out.bin"), "KEY"))
        Assert.Equal("暗号化処理に失敗しました。", ex.Message)
        Assert.Equal("指定されたファイルは存在しません", ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub RegUtil_SavesAndReadsEachTypeAndMissingKeysGiveDefaults()
        ' A unique subkey per run keeps these values apart from earlier runs.
        Dim sub1 As String = "Tests\" & Guid.NewGuid().ToString("N")
        RegUtil.SaveSettingString("S", "文字", sub1)
        RegUtil.SaveSettingInteger("I", 42, sub1)
        RegUtil.SaveSettingBool("B", True, sub1)
        RegUtil.SaveSettingByts("Y", New Byte() {1, 2, 255}, sub1)
        Assert.Equal("文字", RegUtil.GetSettingString("S", sub1))
        Assert.Equal(42, RegUtil.GetSettingInteger("I", sub1))
        Assert.True(RegUtil.GetSettingBool("B", sub1))
        Assert.Equal(New Byte() {1, 2, 255}, RegUtil.GetSettingBytes("Y", sub1))

        ' A subkey that was never written returns Nothing for strings, 0 for integers and False
        ' for booleans rather than throwing.
        Dim missing As String = sub1 & "\None"
        Assert.Null(RegUtil.GetSettingString("S", missing))
        Assert.Equal(0, RegUtil.GetSettingInteger("I", missing))
        Assert.False(RegUtil.GetSettingBool("B", missing))
    End Sub

    <Fact>
    Public Sub Connection_Create_BuildsUnopenedConnectionFromRegistry()
        ' Create reads Server, DataBase, UserID and Password from a named subkey; the password is
        ' stored encoded here and must come back decoded in the connection string.
        Dim key As String = "ePAP\DataBase\ConnTest"
        RegUtil.SaveSettingString("Server", "dbhost,1433", key)
        RegUtil.SaveSettingString("DataBase", "ConnDB", key)
        RegUtil.SaveSettingString("UserID", "papuser", key)
        RegUtil.SaveSettingByts("Password", FileEncoder.EncodeString("p@ss", "DECODE_KEY"), key)
        Using con As SqlClient.SqlConnection = Connection.Create("ConnTest")
            Dim b As New SqlClient.SqlConnectionStringBuilder(con.ConnectionString)
            Assert.Equal("dbhost,1433", b.DataSource)
            Assert.Equal("ConnDB", b.InitialCatalog)
            Assert.Equal("papuser", b.UserID)
            Assert.Equal("p@ss", b.Password)
            ' The connection is only built, never opened, so the test needs no reachable server.
            Assert.Equal(ConnectionState.Closed, con.State)
        End Using
    End Sub

    Private Shared Function NewConfig() As String
        Dim file As String = Path.Combine(NewFolder(), "app.config")
        ' A minimal config with one appSettings entry, A=1, which the following tests update or
        ' read.
        System.IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" &
            "<add key=""A"" value=""1"" /></appSettings></configuration>")
        Return file
    End Function

    <Fact>
    Public Sub ConfigUtil_AppSettingsUpdateAddAndMissingKey()
        Dim file As String = NewConfig()
        ' The first call overwrites an existing key and the second adds a missing one; a key that
        ' is never written reads back as an empty string, not Nothing.
        ConfigUtil.SetAppSettingsProperty("A", "2", file)
        ConfigUtil.SetAppSettingsProperty("B", "new", file)
        Assert.Equal("2", ConfigUtil.GetAppSettingsProperty("A", file))
        Assert.Equal("new", ConfigUtil.GetAppSettingsProperty("B", file))
        Assert.Equal("", ConfigUtil.GetAppSettingsProperty("C", file))
    End Sub

    <Fact>
    Public Sub ConfigUtil_EmptyPathUsesTheExesOwnConfig()
        ' Without a path argument both calls use the running executable's own config file; a new
        ' GUID proves the value was written in this run.
        Dim value As String = Guid.NewGuid().ToString()
        ConfigUtil.SetAppSettingsProperty("DefaultFileKey", value)
        Assert.Equal(value, ConfigUtil.GetAppSettingsProperty("DefaultFileKey"))
    End Sub

    <Fact>
    Public Sub ConfigUtil_ConfigElementCreatesParentUpdatesAndKeepsOthers()
        Dim file As String = NewConfig()
        ' The parent "servers" element does not exist yet and must be created; the child element
        ' is matched by its name attribute equal to "main".
        ConfigUtil.SetConfigElement("servers", "server", "name", "main", New String() {"host", "port"}, New String() {"h1", "10"}, file)
        Assert.Equal("h1", ConfigUtil.GetConfigElement("servers", "server", "name", "main", "host", file))
        ' Updating only host must leave the earlier port value, and an unmatched name attribute
        ' reads as an empty string.
        ConfigUtil.SetConfigElement("servers", "server", "name", "main", New String() {"host"}, New String() {"h2"}, file)
        Assert.Equal("h2", ConfigUtil.GetConfigElement("servers", "server", "name", "main", "host", file))
        Assert.Equal("10", ConfigUtil.GetConfigElement("servers", "server", "name", "main", "port", file))
        Assert.Equal("", ConfigUtil.GetConfigElement("servers", "server", "name", "other", "host", file))
    End Sub

    <Fact>
    Public Sub ConfigUtil_CountMismatchAndMissingFileThrow()
        Dim file As String = NewConfig()
        Dim before As String = System.IO.File.ReadAllText(file)
        ' Two keys with one value must fail with a message built from the file path, and the file
        ' text must stay exactly as before.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() ConfigUtil.SetConfigElement("servers", "server", "name", "main", New String() {"host", "port"}, New String() {"h1"}, file))
        Assert.Equal(file & "の更新に失敗しました。", ex.Message)
        Assert.Equal(before, System.IO.File.ReadAllText(file))
        Dim missing As String = file & ".none"
        ex = Assert.Throws(Of Exception)(Sub() ConfigUtil.GetAppSettingsProperty("A", missing))
        Assert.Equal(missing & "の参照に失敗しました。", ex.Message)
        ' IsAssignableFrom accepts any IOException subtype, such as a file-not-found error.
        Assert.IsAssignableFrom(Of IOException)(ex.InnerException)
    End Sub

    Private Shared Function TodaysLog() As String
        ' Today's log lives under roaming AppData and is named yyyyMMdd_ plus the test host's file
        ' name without extension; a run that crosses midnight would look in a different file.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "JalnorexSoftware", "ePAP", "Temp",
            Now.ToString("yyyyMMdd") & "_" & Path.GetFileNameWithoutExtension(Environment.GetCommandLineArgs(0)) & ".log")
    End Function

    Private Shared Function ReadLog() As String
        Return System.IO.File.ReadAllText(TodaysLog(), Encoding.GetEncoding("Shift_JIS"))
    End Function

    <Fact>
    Public Sub Logger_AppendsTextToTodaysLog()
        Dim text As String = "ログ出力 " & Guid.NewGuid().ToString()
        Logger.WriteLine(text)
        Logger.WriteLine("second")
        Dim log As String = ReadLog()
        Assert.Contains(text, log)
        ' The log is shared with earlier runs, so LastIndexOf finds the newest "second"; that line
        ' must follow this run's unique text.
        Assert.True(log.IndexOf(text) < log.LastIndexOf("second"))
    End Sub

    <Fact>
    Public Sub Logger_WritesFtpFailureStatusAndBanner()
        ' Port 0 lets the OS choose a free port, which is then read back for the request URL.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim server As New Threading.Thread(
            Sub()
                ' A one-connection fake FTP server sends a 220 banner, reads the USER line, and
                ' answers 530. The client then fails login, and the server reads one more line
                ' before closing.
                Using client As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(s, Encoding.ASCII)
                    Dim w As New StreamWriter(s, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                    w.WriteLine("220 test ftp banner")
                    reader.ReadLine()
                    w.WriteLine("530 Login incorrect.")
                    reader.ReadLine()
                End Using
            End Sub)
        server.Start()
        Dim req As FtpWebRequest = CType(WebRequest.Create("ftp://127.0.0.1:" & port & "/x.txt"), FtpWebRequest)
        req.Credentials = New NetworkCredential("user", "bad")
        ' FtpWebRequest turns the 530 reply into a WebException.
        Dim ex As WebException = Assert.Throws(Of WebException)(Sub() req.GetResponse())
        listener.Stop()
        ' Logging with the exception must write the caller's text, a fragment of the exception
        ' message, the response's StatusCode (530 maps to NotLoggedIn) and the server's banner.
        Logger.WriteLine("FTP失敗", ex)
        Dim log As String = ReadLog()
        Assert.Contains("FTP失敗", log)
        Assert.Contains("サーバーから受信した応答は完了しましたが", log)
        Assert.Contains("FtpWebResponse.StatusCode: NotLoggedIn", log)
        Assert.Contains("220 test ftp banner", log)
    End Sub

    <Fact>
    Public Sub ZipUtil_CreatesExtractsAndTestsArchives()
        Dim root As String = NewFolder()
        Dim src As String = Path.Combine(root, "src")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        Directory.CreateDirectory(Path.Combine(src, "empty"))
        System.IO.File.WriteAllText(Path.Combine(src, "a.txt"), "top")
        System.IO.File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "nested")
        Dim zip As String = Path.Combine(root, "a.zip")
        Dim util As New ZipUtil()
        util.CreateZip(zip, src)
        Dim dst As String = Path.Combine(root, "dst")
        util.ExtractZip(zip, dst)
        Assert.Equal("top", System.IO.File.ReadAllText(Path.Combine(dst, "a.txt")))
        Assert.Equal("nested", System.IO.File.ReadAllText(Path.Combine(dst, "sub", "b.txt")))
        ' The empty folder must survive the round trip, not only folders that contain files.
        Assert.True(Directory.Exists(Path.Combine(dst, "empty")))
        Assert.True(util.TestArchive(zip))

        Dim bytes As Byte() = System.IO.File.ReadAllBytes(zip)
        ' Flipping every bit of one byte near the start of the archive must make TestArchive
        ' report the copy as bad while the original passes.
        bytes(14) = bytes(14) Xor CByte(&HFF)
        Dim bad As String = Path.Combine(root, "bad.zip")
        System.IO.File.WriteAllBytes(bad, bytes)
        Assert.False(util.TestArchive(bad))
    End Sub

End Class
