''' <summary>
''' Quotes one argument for a command line: scanning from the end, it wraps the text in double
''' quotes, puts a backslash before each inner quote, and doubles any backslashes directly before a
''' quote, including the closing one, so a"b becomes "a\"b" and C:\dir\ becomes "C:\dir\\".
''' </summary>
Public Class Strings
    Public Shared Function EscapeArg(ByVal arg As String) As String
        arg = """" & arg & """"
        Dim chars() As Char = arg.ToCharArray
        Dim escapedArg As String = String.Empty
        Dim i As Integer
        For i = arg.Length - 1 To 0 Step -1
            If chars(i) = """" Then
                If i = 0 OrElse i = arg.Length - 1 Then
                    escapedArg = chars(i) & escapedArg
                Else
                    escapedArg = "\" & chars(i) & escapedArg
                End If
                Dim j As Integer
                For j = i - 1 To 0 Step -1
                    If chars(j) = "\" Then
                        escapedArg = "\\" & escapedArg
                        i = j
                    Else
                        Exit For
                    End If
                Next
            Else
                escapedArg = chars(i) & escapedArg
            End If
        Next
        Return escapedArg
    End Function
End Class
