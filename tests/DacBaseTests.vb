Imports System.Data.SqlClient

''' <summary>
''' The tests connect through the registry settings saved by the shared constructor. Tests that
''' write use their own Ids (100, 200 to 201 and 300 to 301), so the counts over Id &lt;= 3 in other
''' tests are unaffected.
''' </summary>
Public Class DacBaseTests

    ''' <summary>
    ''' TestDac gives the tests access to the Exec methods of DacBase; every Param call adds to one
    ''' collection, which the next Exec call then receives.
    ''' </summary>
    Private Class TestDac
        Inherits DacBase

        ''' <summary>
        ''' The collection is per instance, so each test builds a new TestDac to start with no
        ''' parameters.
        ''' </summary>
        Private ReadOnly parameters As New ParameterCollection()

        ''' <summary>
        ''' InstanceName picks which saved settings are used to connect; "WrongPassword" selects the
        ''' entry with the bad password.
        ''' </summary>
        Public Sub New(Optional ByVal instance As String = "Pap05DB")
            InstanceName = instance
        End Sub

        ''' <summary>
        ''' Returns Me so that several parameters can be chained before a single Exec call.
        ''' </summary>
        Public Function Param(ByVal name As String, ByVal value As Object, ByVal type As SqlDbType) As TestDac
            parameters.Add(name, value, type)
            Return Me
        End Function

        ''' <summary>
        ''' version is passed on to ExecSelect, and the %NENDO% test depends on it.
        ''' </summary>
        Public Function SelectInto(ByVal dt As DataTable, ByVal sql As String, Optional ByVal version As Integer = 0) As DataTable
            Return ExecSelect(CommandType.Text, dt, sql, parameters, version)
        End Function

        Public Function Scalar(ByVal sql As String) As Object
            Return ExecScalar(CommandType.Text, sql, parameters)
        End Function

        Public Function Insert(ByVal sql As String) As Integer
            Return ExecInsert(CommandType.Text, sql, parameters)
        End Function

        Public Function Update(ByVal sql As String) As Integer
            Return ExecUpdate(CommandType.Text, sql, parameters)
        End Function

        Public Function Delete(ByVal sql As String) As Integer
            Return ExecDelete(CommandType.Text, sql, parameters)
        End Function

        Public Function Insert(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal sql As String) As Integer
            Return ExecInsert(con, trans, CommandType.Text, sql, parameters)
        End Function

        Public Function ReplaceByName() As Object
            parameters.Add("@name", "a", SqlDbType.NVarChar)
            parameters.Add("@id", 1, SqlDbType.Int)
            Dim p As New Parameter()
            p.ParameterName = "@id"
            p.Value = 2
            parameters("@id") = p
            Return parameters(1).Value
        End Function
    End Class

    ' The connection settings of the SQL Server stand-in that test.sh started, saved as an installer would.
    Shared Sub New()
        ' Both entries share the server, database and user and differ only in the password, so the
        ' WrongPassword instance reaches the server and is refused there with login error 18456.
        SaveSettings("Pap05DB", Environment.GetEnvironmentVariable("EPAP_SQL_PASSWORD"))
        SaveSettings("WrongPassword", "wrong")
    End Sub

    Private Shared Sub SaveSettings(ByVal instance As String, ByVal password As String)
        Dim key As String = "ePAP\DataBase\" & instance
        RegUtil.SaveSettingString("Server", Environment.GetEnvironmentVariable("EPAP_SQL_SERVER"), key)
        RegUtil.SaveSettingString("DataBase", "Pap05DB", key)
        RegUtil.SaveSettingString("UserID", Environment.GetEnvironmentVariable("EPAP_SQL_USER"), key)
        ' The password is saved as encoded bytes with the same FileEncoder key as the example
        ' client program.
        RegUtil.SaveSettingByts("Password", FileEncoder.EncodeString(password, "DECODE_KEY"), key)
    End Sub

    ''' <summary>
    ''' Returns the Name column of every row in row order, so that whole lists can be compared.
    ''' </summary>
    Private Shared Function Names(ByVal dt As DataTable) As String()
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Name"))).ToArray()
    End Function

    <Fact>
    Public Sub ParameterCollection_SetByNameReplacesTheParameter()
        Assert.Equal(2, New TestDac().ReplaceByName())
    End Sub

    <Fact>
    Public Sub ExecSelect_AddsTheSelectedRowsToTheCallersTable()
        ' The second call fills the same dt, so the expected list is the Id 1 row followed by the
        ' rows priced above 200: りんご, then ぶどう.
        Dim dt As DataTable = New TestDac().Param("@id", 1, SqlDbType.Int).SelectInto(New DataTable(), "SELECT Id, Name, Price, Updated, Active FROM Item WHERE Id = @id")
        Dim same As DataTable = New TestDac().Param("@min", 200, SqlDbType.Decimal).SelectInto(dt, "SELECT Id, Name, Price, Updated, Active FROM Item WHERE Price > @min")
        Assert.Same(dt, same)
        Assert.Equal(New String() {"りんご", "ぶどう"}, Names(dt))
        ' Row 0 is the Id 1 row, and its decimal, datetime and bit columns must come back as the
        ' matching .NET values.
        Assert.Equal(120.5D, CDec(dt.Rows(0)("Price")))
        Assert.Equal(New DateTime(2026, 1, 2, 3, 4, 5), CDate(dt.Rows(0)("Updated")))
        Assert.True(CBool(dt.Rows(0)("Active")))
    End Sub

    <Fact>
    Public Sub ExecSelect_ReplacesNendoWithTheDataVersion()
        ' With version 2026, the query is expected to return the single name 2026年度; with the
        ' default version 0, the same pattern must still find three rows with Id <= 3.
        Assert.Equal(New String() {"2026年度"}, Names(New TestDac().SelectInto(New DataTable(), "SELECT Name FROM Item%NENDO%", 2026)))
        Assert.Equal(3, New TestDac().SelectInto(New DataTable(), "SELECT Name FROM Item%NENDO% WHERE Id <= 3").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExecScalar_ReturnsValueNothingOrDBNull()
        ' With the Bit parameter set to True, exactly two of the rows with Id 1 to 3 are expected
        ' to be active.
        Assert.Equal(2, CInt(New TestDac().Param("@active", True, SqlDbType.Bit).Scalar("SELECT COUNT(*) FROM Item WHERE Active = @active AND Id <= 3")))
        ' A query that returns no row gives Nothing, while a row whose column is NULL gives
        ' DBNull.Value, and the two must stay distinct.
        Assert.Null(New TestDac().Scalar("SELECT Name FROM Item WHERE Id = -1"))
        Assert.Equal(DBNull.Value, New TestDac().Scalar("SELECT Note FROM Item WHERE Id = 1"))
    End Sub

    <Fact>
    Public Sub ExecInsertUpdateDelete_ReturnTheirRowCounts()
        Dim insert As String = "INSERT INTO Item (Id, Name, Price, Updated, Active) VALUES (@id, @name, @price, @updated, @active)"
        ' The single insert must report 1, and the select that follows checks that the decimal and
        ' datetime parameters were stored unchanged.
        Assert.Equal(1, New TestDac().Param("@id", 100, SqlDbType.Int).Param("@name", "新規", SqlDbType.NVarChar) _
            .Param("@price", 9.75D, SqlDbType.Decimal).Param("@updated", New DateTime(2026, 12, 1), SqlDbType.DateTime) _
            .Param("@active", False, SqlDbType.Bit).Insert(insert))
        Dim dt As DataTable = New TestDac().Param("@id", 100, SqlDbType.Int).SelectInto(New DataTable(), "SELECT Name, Price, Updated, Active FROM Item WHERE Id = @id")
        Assert.Equal("新規", dt.Rows(0)("Name"))
        Assert.Equal(9.75D, CDec(dt.Rows(0)("Price")))
        Assert.Equal(New DateTime(2026, 12, 1), CDate(dt.Rows(0)("Updated")))

        ' The name is sent as VarChar, not NVarChar, so the Japanese text has to survive the
        ' non-Unicode path and still read back equal.
        Assert.Equal(1, New TestDac().Param("@id", 100, SqlDbType.Int).Param("@name", "更新", SqlDbType.VarChar).Update("UPDATE Item SET Name = @name WHERE Id = @id"))
        Assert.Equal("更新", New TestDac().Param("@id", 100, SqlDbType.Int).Scalar("SELECT Name FROM Item WHERE Id = @id"))
        ' An update that matches no row returns 0 rather than throwing.
        Assert.Equal(0, New TestDac().Param("@id", -1, SqlDbType.Int).Update("UPDATE Item SET Name = 'x' WHERE Id = @id"))
        Assert.Equal(1, New TestDac().Param("@id", 100, SqlDbType.Int).Delete("DELETE FROM Item WHERE Id = @id"))
        ' The second delete finds nothing, which leaves Id 100 gone, as it was before the test.
        Assert.Equal(0, New TestDac().Param("@id", 100, SqlDbType.Int).Delete("DELETE FROM Item WHERE Id = @id"))
        Assert.Equal(0, CInt(New TestDac().Param("@id", 100, SqlDbType.Int).Scalar("SELECT COUNT(*) FROM Item WHERE Id = @id")))
    End Sub

    ''' <summary>
    ''' Opens its own connection and transaction, inserts firstId and firstId + 1 through the Insert
    ''' overload that takes them, and then either commits or rolls back.
    ''' </summary>
    Private Shared Sub InsertTwo(ByVal commit As Boolean, ByVal firstId As Integer)
        Using con As SqlConnection = Connection.Create()
            con.Open()
            Using trans As SqlTransaction = con.BeginTransaction()
                For id As Integer = firstId To firstId + 1
                    ' Call lets the statement begin with a New expression, because the returned
                    ' row count is not used.
                    Call New TestDac().Param("@id", id, SqlDbType.Int).Insert(con, trans, "INSERT INTO Item (Id, Name) VALUES (@id, 'tx')")
                Next
                If commit Then trans.Commit() Else trans.Rollback()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TransactionOverloads_CommitKeepsBothAndRollbackNeither()
        ' Ids 200 to 201 are committed and 300 to 301 are rolled back; the counts below then check
        ' each pair through the Scalar path, which is outside the transaction.
        InsertTwo(True, 200)
        InsertTwo(False, 300)
        Dim count As String = "SELECT COUNT(*) FROM Item WHERE Id BETWEEN @from AND @from + 1"
        Assert.Equal(2, CInt(New TestDac().Param("@from", 200, SqlDbType.Int).Scalar(count)))
        Assert.Equal(0, CInt(New TestDac().Param("@from", 300, SqlDbType.Int).Scalar(count)))
    End Sub

    <Fact>
    Public Sub Errors_AreWrappedAroundTheSqlException()
        ' DacBase is expected to throw a plain Exception with a fixed Japanese message, keeping
        ' the SqlException as its innermost cause.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New TestDac().SelectInto(New DataTable(), "SELECT * FROM NoSuchTable"))
        Assert.Equal("データベースアクセス時にエラーが発生しました。", ex.Message)
        Assert.IsType(Of SqlException)(ex.GetBaseException())
        ex = Assert.Throws(Of Exception)(Function() New TestDac().Insert("INSERT INTO NoSuchTable VALUES (1)"))
        Assert.IsType(Of SqlException)(ex.GetBaseException())
        ' The wrong password fails at login, before any SQL runs, and comes back through the same
        ' wrapper carrying login failure number 18456.
        ex = Assert.Throws(Of Exception)(Function() New TestDac("WrongPassword").SelectInto(New DataTable(), "SELECT Name FROM Item"))
        Assert.Equal("データベースアクセス時にエラーが発生しました。", ex.Message)
        Assert.Equal(18456, CType(ex.GetBaseException(), SqlException).Number)
    End Sub

End Class
