' Stands in for the report server's ESCalculator component (the formula calculator). It is not
' the real component.
Namespace ESCalculator

    Public Class Calculator
        Public ServerName As String
        Public DBName As String

        ''' <summary>
        ''' Evaluates a formula with its cell values put in: numbers, + - * /, parentheses and
        ''' double-quoted strings joined with &amp;. A string result comes back in double quotes.
        ''' </summary>
        Public Function Calculate(ByVal spec As String) As Object
            Throw New NotImplementedException("Calculate")
        End Function
    End Class

End Namespace
