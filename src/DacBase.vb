' Provides data access helpers that derived classes call to run SQL Server commands against the
' database entry named by InstanceName. Each operation comes in two overloads: one opens its own
' connection through Connection.Create, passes it to the other with no transaction, and disposes
' it afterwards. The other overload takes a caller's open connection and optional transaction, so
' several calls can share one transaction. Each inner overload builds a command with no timeout,
' substitutes the %NENDO% token through ReplaceDataVersion, and copies every entry of a
' ParameterCollection into the command.
Imports System.Data.SqlClient


''' <summary>
''' データアクセス層要素
''' </summary>
Public Class DacBase

    ''' <summary>
    ''' データベースインスタンス名を保持するPrivateメンバ
    ''' </summary>
    Private _InstanceName As String

    ''' <summary>
    ''' Defaults to the same database name that Connection.Create uses when none is given. Derived
    ''' classes can assign InstanceName afterwards to target another entry; only the overloads that
    ''' open their own connection read it.
    ''' </summary>
    Public Sub New()
        Me.InstanceName = "Pap05DB"
    End Sub

    ''' <summary>
    ''' データベースインスタンス名を操作するprotectedプロパティ
    ''' </summary>
    Protected Property InstanceName() As String
        Get
            Return _InstanceName
        End Get
        Set(ByVal Value As String)
            _InstanceName = Value
        End Set
    End Property

    ''' <summary>
    ''' SELECT文実行処理
    ''' </summary>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="dt">値受取DataTable</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>実行結果DataTable</returns>
    Protected Function ExecSelect(ByVal comType As CommandType, ByVal dt As DataTable, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As DataTable
        ' Declared outside the Try so that Finally can dispose the connection even when Open
        ' throws. It stays Nothing if Create itself fails, hence the check.
        Dim con As SqlConnection = Nothing
        Try
            con = Connection.Create(_InstanceName)
            con.Open()
            ' The connection is disposed only after the inner overload has filled the table,
            ' because the caller receives a DataTable and no open reader.
            Return Me.ExecSelect(con, Nothing, comType, dt, sql, parameters, DataVersion)
        Catch ex As Exception
            ' This handler takes every exception type, so an error already wrapped by the inner
            ' overload is wrapped a second time. The result is two layers with the same message
            ' above the SqlException.
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            If con IsNot Nothing Then
                con.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' SELECT文実行処理(トランザクション内呼び出し版)
    ''' </summary>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="dt">値受取DataTable</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>実行結果DataTable</returns>
    Protected Function ExecSelect(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal comType As CommandType, ByVal dt As DataTable, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal dataVersion As Integer = 0) As DataTable
        Dim da As SqlDataAdapter = New SqlDataAdapter()
        Try
            da.SelectCommand = New SqlCommand()
            da.SelectCommand.CommandType = comType
            ' A CommandTimeout of 0 lets the command run with no time limit. Long queries are
            ' never cut off by the client.
            da.SelectCommand.CommandTimeout = 0
            ' ReplaceDataVersion swaps each %NENDO% for the digits of dataVersion, or removes it
            ' when dataVersion is 0. For example, FROM T%NENDO% with 12 becomes FROM T12, and with
            ' 0 becomes FROM T.
            da.SelectCommand.CommandText = ReplaceDataVersion(dataVersion, sql)
            da.SelectCommand.Connection = con

            ' With no transaction the command runs on its own. A transaction that is passed in
            ' must belong to the same connection for the command to execute.
            If Not trans Is Nothing Then
                da.SelectCommand.Transaction = trans
            End If

            ' parameters must not be Nothing; an empty collection simply adds none. The value is
            ' set by looking the name up, which reaches the first SqlParameter of that name, so
            ' names must be distinct for every value to land on its own parameter.
            For i As Integer = 0 To parameters.Length - 1
                da.SelectCommand.Parameters.Add(parameters.Items(i).ParameterName, parameters.Items(i).DbType)
                da.SelectCommand.Parameters.Item(parameters.Items(i).ParameterName).Value = parameters.Items(i).Value
            Next
            ' Rows are added to the caller's DataTable, and that same instance is returned, so a
            ' table passed in with rows already present keeps them.
            da.Fill(dt)
            Return dt

        Catch ex As SqlException
            ' Only SqlException is wrapped here. Other exceptions pass out of this overload
            ' unchanged.
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            ' Disposing the adapter does not close the connection, which stays owned by the caller
            ' or by the outer overload.
            da.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' スカラー値を返す実行処理
    ''' </summary>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>スカラー値</returns>
    Protected Function ExecScalar(ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Object
        Dim con As SqlConnection = Nothing
        Try
            con = Connection.Create(_InstanceName)
            con.Open()
            Return Me.ExecScalar(con, Nothing, comType, sql, parameters, DataVersion)
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            If Not con Is Nothing Then
                con.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' スカラー値を返す実行処理(トランザクション内呼び出し版)
    ''' </summary>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>スカラー値</returns>
    Protected Function ExecScalar(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Object
        ' The command is created from the given connection, so only the transaction still needs to
        ' be attached to it.
        Dim cmd As SqlCommand = con.CreateCommand()
        Try
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            cmd.CommandType = comType
            ' With the timeout at 0, a blocked or long-running statement waits indefinitely rather
            ' than failing on time.
            cmd.CommandTimeout = 0
            cmd.CommandText = ReplaceDataVersion(DataVersion, sql)

            For i As Integer = 0 To parameters.Length - 1
                cmd.Parameters.Add(parameters.Items(i).ParameterName, parameters.Items(i).DbType)
                cmd.Parameters.Item(parameters.Items(i).ParameterName).Value = parameters.Items(i).Value
            Next

            ' ExecuteScalar yields the first column of the first row and ignores the rest. It
            ' gives Nothing when the result has no rows.
            Return cmd.ExecuteScalar()
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' INSERT文実行処理
    ''' </summary>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>追加件数</returns>
    Protected Function ExecInsert(ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Integer
        Dim con As SqlConnection = Nothing
        Try
            con = Connection.Create(_InstanceName)
            con.Open()
            ' The caller gets the row count from the inner overload. The connection closes in
            ' Finally once that count has been returned.
            Return Me.ExecInsert(con, Nothing, comType, sql, parameters, DataVersion)
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            If Not con Is Nothing Then
                con.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' INSERT文実行処理(トランザクション内呼び出し版)
    ''' </summary>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>追加件数</returns>
    Protected Function ExecInsert(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Integer
        ' Built like the scalar version. The difference is that execution goes through
        ' ExecuteNonQuery and returns a count instead of a value.
        Dim cmd As SqlCommand = con.CreateCommand()
        Try
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            cmd.CommandType = comType
            cmd.CommandTimeout = 0
            cmd.CommandText = ReplaceDataVersion(DataVersion, sql)

            For i As Integer = 0 To parameters.Length - 1
                cmd.Parameters.Add(parameters.Items(i).ParameterName, parameters.Items(i).DbType)
                cmd.Parameters.Item(parameters.Items(i).ParameterName).Value = parameters.Items(i).Value
            Next

            ' The inner handler wraps an SqlException raised by execution. The Exception it
            ' creates is not an SqlException, so the outer handler does not wrap it again and only
            ' sees SqlExceptions from the earlier steps.
            Try
                ' ExecuteNonQuery returns the number of rows affected, so a single-row INSERT
                ' normally reports 1.
                Return cmd.ExecuteNonQuery()
            Catch ex As SqlException
                Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
            End Try
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' UPDATE文実行処理
    ''' </summary>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>更新件数</returns>
    Protected Function ExecUpdate(ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Integer
        Dim con As SqlConnection = Nothing
        Try
            con = Connection.Create(_InstanceName)
            con.Open()
            ' As with the other standalone overloads, each call opens and closes its own
            ' connection, so several updates made through this form are not in one transaction.
            Return Me.ExecUpdate(con, Nothing, comType, sql, parameters, DataVersion)
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            If Not con Is Nothing Then
                con.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' UPDATE文実行処理(トランザクション内呼び出し版)
    ''' </summary>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>更新件数</returns>
    Protected Function ExecUpdate(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Integer
        ' Same command setup as ExecInsert. Pass the connection and transaction of a running unit
        ' of work here so the update commits or rolls back together with the other statements.
        Dim cmd As SqlCommand = con.CreateCommand()
        Try
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            cmd.CommandType = comType
            cmd.CommandTimeout = 0
            cmd.CommandText = ReplaceDataVersion(DataVersion, sql)

            For i As Integer = 0 To parameters.Length - 1
                cmd.Parameters.Add(parameters.Items(i).ParameterName, parameters.Items(i).DbType)
                cmd.Parameters.Item(parameters.Items(i).ParameterName).Value = parameters.Items(i).Value
            Next

            Try
                ' The returned count can be 0 when the WHERE clause matches nothing; that case is
                ' not treated as an error here.
                Return cmd.ExecuteNonQuery()
            Catch ex As SqlException
                Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
            End Try
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' DELETE文実行処理
    ''' </summary>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>削除件数</returns>
    Protected Function ExecDelete(ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Integer
        Dim con As SqlConnection = Nothing
        Try
            con = Connection.Create(_InstanceName)
            con.Open()
            ' The connection opened here is used for this one statement only. A delete that must
            ' join other work goes through the overload taking a transaction.
            Return Me.ExecDelete(con, Nothing, comType, sql, parameters, DataVersion)
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            If Not con Is Nothing Then
                con.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' DELETE文実行処理(トランザクション内呼び出し版)
    ''' </summary>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="comType">SQLコマンドタイプ</param>
    ''' <param name="sql">実行SQL</param>
    ''' <param name="parameters">パラメタコレクション</param>
    ''' <returns>削除件数</returns>
    Protected Function ExecDelete(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal comType As CommandType, ByVal sql As String, _
                                 ByVal parameters As ParameterCollection _
                                 , Optional ByVal DataVersion As Integer = 0) As Integer
        ' The command is disposed in Finally on every path, including when parameter setup or
        ' execution throws.
        Dim cmd As SqlCommand = con.CreateCommand()
        Try
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            cmd.CommandType = comType
            cmd.CommandTimeout = 0
            cmd.CommandText = ReplaceDataVersion(DataVersion, sql)

            For i As Integer = 0 To parameters.Length - 1
                cmd.Parameters.Add(parameters.Items(i).ParameterName, parameters.Items(i).DbType)
                cmd.Parameters.Item(parameters.Items(i).ParameterName).Value = parameters.Items(i).Value
            Next

            Try
                ' The count is the number of rows removed, and 0 means no row matched.
                Return cmd.ExecuteNonQuery()
            Catch ex As SqlException
                Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
            End Try
        Catch ex As SqlException
            Throw New Exception("データベースアクセス時にエラーが発生しました。", ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' データバージョンを適用する
    ''' </summary>
    ''' <param name="sql">SQL</param>
    Protected Function ReplaceDataVersion(ByVal DataVersion As Integer, _
                                          ByVal sql As String) As String
        '呼出し元にデータバージョン指定がある場合
        If Not DataVersion = 0 Then
            '引数のデータバージョンで置換する
            Return sql.Replace("%NENDO%", DataVersion.ToString)
        Else
            '置換するバージョン自体がない場合
            Return sql.Replace("%NENDO%", "")
        End If
    End Function

    ''' <summary>
    ''' パラメタセット用クラス
    ''' </summary>
    Protected Class ParameterCollection
        ''' <summary>
        ''' 要素リスト
        ''' </summary>
        Private m_Parameters As Parameter() = New Parameter() {}

        ''' <summary>
        ''' パラメタ配列インデクサ
        ''' </summary>
        Default Public Property Items(ByVal n As Integer) As Parameter
            Get
                ' An index outside 0 to Length - 1 throws IndexOutOfRangeException. The setter
                ' replaces an existing entry but cannot grow the array.
                Return Me.m_Parameters(n)
            End Get
            Set(ByVal Value As Parameter)
                Me.m_Parameters(n) = Value
            End Set
        End Property

        ''' <summary>
        ''' パラメタオブジェクトインデクサ
        ''' </summary>
        ''' <param name="n">パラメタ名</param>
        ''' <returns>パラメタオブジェクト</returns>
        Default Public Property Items(ByVal n As String) As Parameter
            Get
                ' The first entry with a matching name wins, and an unknown name gives Nothing.
                ' Because the stored object itself is returned, assigning to its Value changes the
                ' parameter inside the collection.
                For Each p As Parameter In Me.m_Parameters
                    If p.ParameterName = n Then
                        Return p
                    End If
                Next
                Return Nothing
            End Get
            Set(ByVal Value As Parameter)
                ' Setting by an unknown name does nothing: it never adds an entry, so Add is the
                ' only way to grow the collection.
                For i As Integer = 0 To Me.m_Parameters.Length - 1
                    If Me.m_Parameters(i).ParameterName = n Then
                        Me.m_Parameters(i) = Value
                        Exit For
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' パラメタの長さを返す
        ''' </summary>
        Public ReadOnly Property Length() As Integer
            Get
                ' The command builders loop from 0 to Length - 1, so this count decides how many
                ' parameters reach each SqlCommand.
                Return Me.m_Parameters.Length
            End Get
        End Property

        ''' <summary>
        ''' パラメタオブジェクト生成
        ''' </summary>
        ''' <param name="parameterName">パラメタ名</param>
        Public Sub Add(ByVal parameterName As String)
            ' This short form stores Nothing as the value and types the parameter as BigInt. The
            ' value can be assigned later through the string indexer.
            Me.Add(parameterName, Nothing, SqlDbType.BigInt)
        End Sub

        ''' <summary>
        ''' パラメタオブジェクト生成
        ''' </summary>
        ''' <param name="parameterName">パラメタ名称</param>
        ''' <param name="value">値</param>
        ''' <param name="dbType">DBデータタイプ</param>
        Public Sub Add(ByVal parameterName As String, ByVal value As Object, ByVal dbType As SqlDbType)
            Dim p As Parameter = New Parameter()
            p.ParameterName = parameterName
            p.Value = value
            p.DbType = dbType

            ' ReDim Preserve copies the array into one that is one slot longer. With 2 entries it
            ' becomes length 3 and the new parameter goes to index 2; adding a name twice keeps
            ' both entries.
            ReDim Preserve Me.m_Parameters(Me.m_Parameters.Length)
            Me.m_Parameters(Me.m_Parameters.Length - 1) = p
        End Sub

        ''' <summary>
        ''' パラメタのクリア
        ''' </summary>
        Public Sub Clear()
            ' Resets Length to 0, so one collection can be reused for the next command without old
            ' parameters being sent again.
            Me.m_Parameters = New Parameter() {}
        End Sub
    End Class

    ''' <summary>
    ''' パラメタクラス
    ''' </summary>
    Protected Class Parameter
        ''' <summary>
        ''' パラメタ名称
        ''' </summary>
        Private m_ParameterName As String
        ''' <summary>
        ''' 値
        ''' </summary>
        Private m_Value As Object
        ''' <summary>
        ''' DBデータタイプ
        ''' </summary>
        Private m_DbType As SqlDbType

        ''' <summary>
        ''' パラメタ名称プロパティ
        ''' </summary>
        Public Property ParameterName() As String
            Get
                Return Me.m_ParameterName
            End Get
            Set(ByVal Value As String)
                Me.m_ParameterName = Value
            End Set
        End Property

        ''' <summary>
        ''' 値プロパティ
        ''' </summary>
        Public Property Value() As Object
            Get
                Return Me.m_Value
            End Get
            Set(ByVal Value As Object)
                Me.m_Value = Value
            End Set
        End Property

        ''' <summary>
        ''' DBデータタイププロパティ
        ''' </summary>
        Public Property DbType() As SqlDbType
            Get
                ' A Parameter whose DbType was never set holds the default SqlDbType value, which
                ' is BigInt, matching the short Add form.
                Return Me.m_DbType
            End Get
            Set(ByVal Value As SqlDbType)
                Me.m_DbType = Value
            End Set
        End Property
    End Class
End Class
