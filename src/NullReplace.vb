''' <summary>
''' Converts values that may be DBNull, Nothing or text into Integer, Decimal, String or Boolean,
''' substituting 0, an empty string or False when unusable; numeric conversions test with IsNumeric,
''' so "abc" gives 0 and "12" gives 12, while the Boolean one falls back only for DBNull and lets
''' CType throw on text such as "abc".
''' </summary>
Public Class NullReplace
    'IntegerのNULL置換
    Public Shared Function NInt(ByVal obj As Object) As Integer

        Dim retVal As Integer = 0
        If IsNumeric(obj) = True Then
            retVal = CInt(obj)
        End If

        Return retVal

    End Function

    'DecimalのNULL置換
    Public Shared Function NDec(ByVal obj As Object) As Decimal

        Dim retVal As Decimal = 0
        If IsNumeric(obj) = True Then
            retVal = CDec(obj)
        End If

        Return retVal

    End Function

    'StringのNULL置換
    Public Shared Function NStr(ByVal obj As Object) As String

        Dim retVal As String = ""
        If IsDBNull(obj) OrElse obj Is Nothing Then
        Else
            retVal = CType(obj, String)
        End If

        Return retVal

    End Function

    'BooleanのNULL置換
    Public Shared Function NBool(ByVal obj As Object) As Boolean

        Dim retVal As Boolean = False
        If IsDBNull(obj) Then
        Else
            retVal = CType(obj, Boolean)
        End If

        Return retVal

    End Function
End Class
