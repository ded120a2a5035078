Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Shared helpers encrypt or decrypt whole files and byte strings with Rijndael, using a 32-byte
''' key hashed from the password and the fixed 16-byte EncodeIV on every path; since file and string
''' paths derive key and IV the same way, output of one decrypts through the other with the same
''' password.
''' </summary>
Public Class FileEncoder
    '暗号化の初期化ベクトル
    '文字列や回転を加えてはいけません。作成地のファイルを参照するため
    Private Shared EncodeIV As Byte() = { _
                                            &HB, &H3, &HF, &H6, &H0, &H1, &HA, &H5, &HE, &H7, &H4, &H2, &HC, &H9, &HD, &H8 _
                                        }


    '↓↓↓↓↓↓↓↓↓↓↓↓↓
    'メソッド ： Encode
    '機能     ： ファイルを暗号化する
    '戻り値   ： Void
    '引数     ： SourceFile = 暗号化元ファイルパス名
    '              EncodeFile = 暗号化先ファイルパス名
    '              Key = パスワード
    '↑↑↑↑↑↑↑↑↑↑↑↑↑
    Public Shared Sub Encode(ByVal SourceFile As String, ByVal EncodeFile As String, ByVal Key As String)
        ' Encode and Decode differ only in the flag passed to Encoder, so decoding the encoded
        ' file with the same Key restores the original bytes exactly.
        Encoder(SourceFile, EncodeFile, Key, True)
    End Sub

    '↓↓↓↓↓↓↓↓↓↓↓↓↓
    'メソッド ： Decode
    '機能     ： ファイルを復号化する
    '戻り値   ： Void
    '引数     ： SourceFile = 復号化元ファイルパス名
    '              DecodeFile = 復号化先ファイルパス名
    '              Key = パスワード
    '↑↑↑↑↑↑↑↑↑↑↑↑↑
    Public Shared Sub Decode(ByVal SourceFile As String, ByVal DecodeFile As String, ByVal Key As String)
        ' A wrong Key normally shows up as a padding error when the final block is flushed, and
        ' reaches the caller wrapped in the decode failure exception.
        Encoder(SourceFile, DecodeFile, Key, False)
    End Sub

    '↓↓↓↓↓↓↓↓↓↓↓↓↓
    'メソッド ： Encoder
    '機能     ： 暗号・復号化処理
    '戻り値   ： Void
    '引数     ： SourceFile = 変換元ファイルパス名
    '              EncodeFile = 変換先ファイルパス名
    '              Key = パスワード
    '              IsEncode = 暗号化フラグ
    '↑↑↑↑↑↑↑↑↑↑↑↑↑
    Protected Shared Sub Encoder(ByVal SourceFile As String, ByVal EncodeFile As String, ByVal Key As String, ByVal IsEncode As Boolean)

        Dim uniEnc As New UnicodeEncoding
        ' RijndaelManaged defaults to a 128-bit block, CBC mode and PKCS7 padding; the key size
        ' follows the 32-byte hash passed below, giving AES-256, and the IV must be 16 bytes to
        ' match the block.
        Dim aes As RijndaelManaged = New RijndaelManaged
        Dim rb As FileStream = Nothing '読取り
        Dim eb As BinaryReader = Nothing '読取り
        Dim wb As FileStream = Nothing '書込み
        Dim bw As BinaryWriter = Nothing '書込み
        Dim enc() As Byte
        Dim CryptoWriter As MemoryStream = Nothing
        Dim cs As CryptoStream = Nothing

        Try
            'ファイルストリーム生成
            Try
                ' Both open errors are rethrown inside the outer Try, so the outer Catch wraps
                ' them again and callers find them as InnerException of the encrypt or decrypt
                ' failure.
                rb = New FileStream(SourceFile, FileMode.Open, FileAccess.Read)
            Catch e As FileNotFoundException
                Throw New Exception("指定されたファイルは存在しません", e)
            Catch ex As Exception
                Throw New Exception("指定されたファイルが取得できませんでした", ex)
            End Try
            Try
                ' OpenOrCreate neither truncates nor fails on an existing file, so old contents
                ' survive until SetLength below; a destination that did not exist is created empty
                ' even if conversion later fails.
                wb = New FileStream(EncodeFile, FileMode.OpenOrCreate)
            Catch ex As Exception
                Throw New Exception("ファイルが作成できませんでした", ex)
            End Try
            '暗号処理準備
            eb = New BinaryReader(rb)
            bw = New BinaryWriter(wb)
            Dim sCrypt As New SHA256Managed
            ' Key is encoded as UTF-16LE and hashed with SHA-256, so any password length yields
            ' exactly 32 key bytes; StringEncoder derives its key the same way.
            enc = sCrypt.ComputeHash(uniEnc.GetBytes(Key))
            Dim encryptor As ICryptoTransform
            If IsEncode Then
                encryptor = aes.CreateEncryptor(enc, EncodeIV)
            Else
                encryptor = aes.CreateDecryptor(enc, EncodeIV)
            End If
            CryptoWriter = New MemoryStream()
            ' Write mode sends transformed bytes into the MemoryStream, not the file, so the
            ' destination is untouched until the whole transform has succeeded.
            cs = New CryptoStream(CryptoWriter, encryptor, CryptoStreamMode.Write)

            'バイナリ読込み
            Dim EncodeData As Byte() = eb.ReadBytes(rb.Length)

            '暗号・複号化書込み
            cs.Write(EncodeData, 0, EncodeData.Length)

            '暗号化終了
            cs.FlushFinalBlock()

            'バイナリ書込み(変換に成功してから既存の内容を消す)
            Dim buf() As Byte = CryptoWriter.ToArray()
            ' Needed because OpenOrCreate keeps the old length: writing 32 bytes over a 48-byte
            ' file without truncating would leave 16 stale bytes at the end.
            wb.SetLength(0)
            ' When encrypting, buf is the input length rounded up to the next multiple of 16 with
            ' at least one padding byte: 10 bytes give 16, 16 give 32, an empty file gives 16.
            bw.Write(buf)
            bw.Flush()


        Catch ex As Exception
            '失敗した CryptoStream は閉じると同じ例外を再び投げるため、Finally では閉じない
            cs = Nothing
            If IsEncode Then
                Throw New Exception("暗号化処理に失敗しました。", ex)
            Else
                Throw New Exception("復号化できません。", ex)
            End If
        Finally
            'ストリームクローズ
            If rb IsNot Nothing Then
                rb.Close()
            End If
            If wb IsNot Nothing Then
                wb.Close()
            End If
            If eb IsNot Nothing Then
                eb.Close()
            End If
            If bw IsNot Nothing Then
                bw.Close()
            End If
            If cs IsNot Nothing Then
                ' Reached only on success, since the Catch sets cs to Nothing; the final block is
                ' already flushed and buf already written, so disposing it loses nothing.
                cs.Clear()
            End If
            If CryptoWriter IsNot Nothing Then
                CryptoWriter.Close()
            End If

        End Try

    End Sub


#Region "文字列の暗号・復号化"
    '↓↓↓↓↓↓↓↓↓↓↓↓↓
    'メソッド ： EncodeString
    '機能     ： 文字を暗号化する
    '戻り値   ： Byte() 変換後バイナリ
    '引数     ： SourceString = 暗号化元文字
    '              Key = パスワード
    '↑↑↑↑↑↑↑↑↑↑↑↑↑
    Public Shared Function EncodeString(ByVal SourceString As String, ByVal Key As String) As Byte()

        Dim uniEnc As New UnicodeEncoding
        ' UTF-16LE uses two bytes per character, so "abc" becomes 6 bytes and encrypts to 16;
        ' DecodeString turns the result back with the same encoding.
        Dim SourceData As Byte() = uniEnc.GetBytes(SourceString)

        Return StringEncoder(SourceData, Key, True)

    End Function

    '↓↓↓↓↓↓↓↓↓↓↓↓↓
    'メソッド ： DecodeString
    '機能     ： バイナリを復号化する
    '戻り値   ： String 復号化文字
    '引数     ： SourceBinary = 復号化元バイナリ
    '              Key = パスワード
    '↑↑↑↑↑↑↑↑↑↑↑↑↑
    Public Shared Function DecodeString(ByVal SourceBinary As Byte(), ByVal Key As String) As String

        Dim uniEnc As New UnicodeEncoding

        Return uniEnc.GetString(StringEncoder(SourceBinary, Key, False))

    End Function

    '↓↓↓↓↓↓↓↓↓↓↓↓↓
    'メソッド ： StringEncoder
    '機能     ： 暗号・復号化処理
    '戻り値   ： Byte() 変換後バイナリ
    '引数     ： SourceData = 変換元バイナリ
    '              Key = パスワード
    '              IsEncode = 暗号化フラグ
    '↑↑↑↑↑↑↑↑↑↑↑↑↑
    Protected Shared Function StringEncoder(ByVal SourceData As Byte(), ByVal Key As String, ByVal IsEncode As Boolean) As Byte()

        Dim aes As RijndaelManaged = New RijndaelManaged
        Dim enc() As Byte
        Dim uniEnc As New UnicodeEncoding

        Dim CryptoWriter As MemoryStream = Nothing
        Dim cs As CryptoStream = Nothing

        Try
            Dim sCrypt As New SHA256Managed
            enc = sCrypt.ComputeHash(uniEnc.GetBytes(Key))
            Dim encryptor As ICryptoTransform
            If IsEncode Then
                encryptor = aes.CreateEncryptor(enc, EncodeIV)
            Else
                encryptor = aes.CreateDecryptor(enc, EncodeIV)
            End If
            CryptoWriter = New MemoryStream()
            cs = New CryptoStream(CryptoWriter, encryptor, CryptoStreamMode.Write)

            '暗号・複号化書込み
            cs.Write(SourceData, 0, SourceData.Length)

            '暗号化終了
            cs.FlushFinalBlock()

            ' The return value is taken before Finally runs, so closing both streams afterwards
            ' does not affect the returned array.
            Return CryptoWriter.ToArray()


        Catch ex As Exception
            '失敗した CryptoStream は閉じると同じ例外を再び投げるため、Finally では閉じない
            cs = Nothing
            If IsEncode Then
                Throw New Exception("暗号化処理に失敗しました。", ex)
            Else
                Throw New Exception("復号化できません。", ex)
            End If
        Finally
            'ストリームクローズ
            If cs IsNot Nothing Then
                cs.Close()
            End If
            If CryptoWriter IsNot Nothing Then
                CryptoWriter.Close()
            End If

        End Try

    End Function


#End Region


End Class
