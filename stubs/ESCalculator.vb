' Stands in for the report server's ESCalculator component (the formula calculator). It is not
' the real component.
Namespace ESCalculator

    Public Class Calculator
        Public ServerName As String
        Public DBName As String
        Private mSpec As String
        Private mPos As Integer

        ''' <summary>
        ''' Evaluates a formula with its cell values put in: numbers, + - * /, parentheses and
        ''' double-quoted strings joined with &amp;. A string result comes back in double quotes. An
        ''' operand left empty (a blank cell) counts as 0.
        ''' </summary>
        Public Function Calculate(ByVal spec As String) As Object
            mSpec = spec
            mPos = 0
            Dim v As Object = Concat()
            Skip()
            If mPos < mSpec.Length Then Throw New ArgumentException("Unexpected '" & mSpec.Substring(mPos) & "' in " & spec)
            If TypeOf v Is String Then Return """" & v & """"
            Return v
        End Function

        Private Function Peek() As Char
            Skip()
            If mPos < mSpec.Length Then Return mSpec(mPos)
            Return ChrW(0)
        End Function

        Private Sub Skip()
            While mPos < mSpec.Length AndAlso mSpec(mPos) = " "c
                mPos += 1
            End While
        End Sub

        Private Function Concat() As Object
            Dim v As Object = Sum()
            While Peek() = "&"c
                mPos += 1
                v = CStr(v) & CStr(Sum())
            End While
            Return v
        End Function

        Private Function Sum() As Object
            Dim v As Object = Product()
            While Peek() = "+"c OrElse Peek() = "-"c
                mPos += 1
                If mSpec(mPos - 1) = "+"c Then v = CDbl(v) + CDbl(Product()) Else v = CDbl(v) - CDbl(Product())
            End While
            Return v
        End Function

        Private Function Product() As Object
            Dim v As Object = Unary()
            While Peek() = "*"c OrElse Peek() = "/"c
                mPos += 1
                If mSpec(mPos - 1) = "*"c Then v = CDbl(v) * CDbl(Unary()) Else v = CDbl(v) / CDbl(Unary())
            End While
            Return v
        End Function

        Private Function Unary() As Object
            Dim c As Char = Peek()
            If c = "+"c OrElse c = "-"c Then
                mPos += 1
                Return If(c = "-"c, -CDbl(Unary()), CDbl(Unary()))
            End If
            If c = "("c Then
                mPos += 1
                Dim v As Object = Concat()
                If Peek() <> ")"c Then Throw New ArgumentException("Missing ')' in " & mSpec)
                mPos += 1
                Return v
            End If
            If c = """"c Then
                Dim s As New System.Text.StringBuilder
                mPos += 1
                Do
                    If mPos >= mSpec.Length Then Throw New ArgumentException("Unclosed string in " & mSpec)
                    If mSpec(mPos) = """"c Then
                        If mPos + 1 < mSpec.Length AndAlso mSpec(mPos + 1) = """"c Then s.Append(""""c) : mPos += 2 : Continue Do
                        mPos += 1
                        Return s.ToString()
                    End If
                    s.Append(mSpec(mPos))
                    mPos += 1
                Loop
            End If
            Dim start As Integer = mPos
            While mPos < mSpec.Length AndAlso (Char.IsDigit(mSpec(mPos)) OrElse mSpec(mPos) = "."c OrElse mSpec(mPos) = ","c)
                mPos += 1
            End While
            If mPos = start Then Return 0.0
            Return Double.Parse(mSpec.Substring(start, mPos - start).Replace(",", ""), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
