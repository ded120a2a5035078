Public Class DacBaseTests

    Private Class ParameterDac
        Inherits DacBase

        Public Function ReplaceByName() As Object
            Dim parameters As New ParameterCollection()
            parameters.Add("@name", "a", SqlDbType.NVarChar)
            parameters.Add("@id", 1, SqlDbType.Int)
            Dim p As New Parameter()
            p.ParameterName = "@id"
            p.Value = 2
            parameters("@id") = p
            Return parameters(1).Value
        End Function
    End Class

    <Fact>
    Public Sub ParameterCollection_SetByNameReplacesTheParameter()
        Assert.Equal(2, New ParameterDac().ReplaceByName())
    End Sub

End Class
