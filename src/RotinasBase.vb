''' <summary>
''' Converts arbitrary values to Integer, Double or String, returning zero or an empty string
''' whenever the conversion throws.
''' </summary>
Module RotinasBase

    Public Function TransformaEmInteiro(ByRef anything As Object) As Integer
        Dim iRet As Integer = 0

        Try
            ' A Double of 2.5 rounds to even and gives 2; overflowing or non-numeric input falls
            ' back to 0.
            iRet = Convert.ToInt32(anything)
        Catch ex As Exception
            ' Não faz nada	
        End Try

        Return iRet
    End Function

    Public Function TransformaEmDouble(ByRef anything As Object) As Double
        Dim dRet As Double = 0.0

        Try
            dRet = Convert.ToDouble(anything)
        Catch ex As Exception
            ' Não faz nada
            dRet = 0.00
        End Try

        Return dRet
    End Function

    Function transformaEmString(valor As Object) As String
        Dim sRet As String = String.Empty

        Try
            ' A Nothing value throws here, so the result becomes an empty string.
            sRet = valor.ToString()
        Catch ex As Exception
            sRet = ""
        End Try

        Return sRet
    End Function

End Module
