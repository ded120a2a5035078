''' <summary>
''' 商品テーブルのデータアクセス
''' </summary>
Public Class ProductDac
    Inherits DacBase

    ''' <summary>
    ''' 全商品を取得する
    ''' </summary>
    Public Function SelectAll() As DataTable
        ' The query takes no parameters, so the collection is empty, and rows come back ordered by
        ' Code.
        Return ExecSelect(CommandType.Text, New DataTable(), "SELECT Code, Name, Price FROM Product ORDER BY Code", New ParameterCollection())
    End Function

End Class
