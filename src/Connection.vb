' Builds an unopened SqlConnection from server, database, password and user values read through
' RegUtil under a path formed from the DataBase name. The stored password bytes first pass through
' FileEncoder.DecodeString.
Imports System.Data.SqlClient

''' <summary>
''' クラス定義
''' </summary>
Public Class Connection

    ''' <summary>
    ''' SQLConnectionオブジェクト生成
    ''' </summary>
    ''' <param name="DataBase">DB名</param>
    ''' <returns>SQLConnectionオブジェクト</returns>
    Public Shared Function Create(Optional ByVal DataBase As String = "Pap05DB") As SqlConnection

        Dim Str As String = "Server="

        Str &= RegUtil.GetSettingString("Server", "ePAP\DataBase\" & DataBase)
        Str &= ";Database="
        Str &= RegUtil.GetSettingString("DataBase", "ePAP\DataBase\" & DataBase)
        Str &= ";password="
        Str &= FileEncoder.DecodeString(RegUtil.GetSettingBytes("Password", "ePAP\DataBase\" & DataBase), "DECODE_KEY")
        Str &= ";user id="
        Str &= RegUtil.GetSettingString("UserID", "ePAP\DataBase\" & DataBase)

        Return New SqlConnection(Str)
    End Function

End Class
