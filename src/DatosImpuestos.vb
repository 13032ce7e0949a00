''' <summary>
''' Holds four VAT rates and four surcharge rates, indexed by codes 0–3. It returns the rate for a
''' given code, or builds a nested SQL IIF expression that maps a column's code to its rate.
''' </summary>
Public Class DatosImpuestos
    Public Property EjercicioActual As Integer

    Public Property IVA0 As Decimal
    Public Property IVA1 As Decimal
    Public Property IVA2 As Decimal
    Public Property IVA3 As Decimal

    Public Property RecargoEq0 As Decimal
    Public Property RecargoEq1 As Decimal
    Public Property RecargoEq2 As Decimal
    Public Property RecargoEq3 As Decimal

    Public Function GetIVA(ByVal Valor As Byte) As Decimal
        Try
            Select Case Valor
                Case 1
                    Return IVA1
                Case 2
                    Return IVA2
                Case 3
                    Return IVA3
                ' Every code other than 1–3, including 0 and anything above 3, maps to IVA0.
                Case Else
                    Return IVA0
            End Select
        Catch ex As Exception
            Utils.Log(ex.ToString, Me)
            Return IVA0
        End Try
    End Function

    Public Function GetIvaSQL(ByVal pAlias As String, ByVal pField As String) As String
        ' Each rate is formatted with two decimals and its commas are replaced by dots; e.g. 21
        ' under a comma-decimal culture becomes "21,00" and then "21.00". In this SQL, any field
        ' value other than 0, 1 or 2 falls through to IVA3.
        Return "IIF(" & pField & " = 0, " & Replace(IVA0.ToString("n2"), ",", ".") & ", " &
        "IIF(" & pField & " = 1, " & Replace(IVA1.ToString("n2"), ",", ".") & ", " &
        "IIF(" & pField & " = 2, " & Replace(IVA2.ToString("n2"), ",", ".") & ", " & Replace(IVA3.ToString("n2"), ",", ".") & "))) AS " & pAlias
    End Function
    ''' <summary>
    ''' Same nested IIF shape as GetIvaSQL, built from the surcharge rates.
    ''' </summary>
    Public Function GetRecSQL(ByVal pAlias As String, ByVal pField As String) As String
        Return "IIF(" & pField & " = 0, " & Replace(RecargoEq0.ToString("n2"), ",", ".") & ", " &
        "IIF(" & pField & " = 1, " & Replace(RecargoEq1.ToString("n2"), ",", ".") & ", " &
        "IIF(" & pField & " = 2, " & Replace(RecargoEq2.ToString("n2"), ",", ".") & ", " & Replace(RecargoEq3.ToString("n2"), ",", ".") & "))) AS " & pAlias
    End Function

End Class
