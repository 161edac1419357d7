' Stand-in for the ERP host's CLELBMENU: the unit-of-measure conversion of a number of packages
' and their measures (in centimetres).
Public Class CLELBMENU

    ''' <summary>
    ''' MQ: packages x measure 1 x measure 2 / 10000; ML: packages x measure 1 / 100; PZ and NR:
    ''' the packages; rounded to nDecimali. Any other unit returns False with strErrore naming it.
    ''' </summary>
    Public Function ConvQuantUMP(ByVal strDitta As String, ByVal strCodArt As String, ByVal strUnMis As String, ByVal decColli As Decimal,
                                 ByVal decMisura1 As Decimal, ByVal decMisura2 As Decimal, ByVal decMisura3 As Decimal,
                                 ByRef decQuant As Decimal, ByRef bFlag As Boolean, ByRef strErrore As String, ByVal nDecimali As Integer,
                                 ByVal strOpz1 As String, ByVal strOpz2 As String, ByVal decOpz1 As Decimal, ByVal strOpz3 As String,
                                 ByVal decOpz2 As Decimal, ByVal strOpz4 As String, ByVal strOpz5 As String) As Boolean
        Select Case UCase(strUnMis)
            Case "MQ"
                decQuant = decColli * decMisura1 * decMisura2 / 10000D
            Case "ML"
                decQuant = decColli * decMisura1 / 100D
            Case "PZ", "NR"
                decQuant = decColli
            Case Else
                strErrore = "Conversione non possibile per l'unità di misura " & strUnMis & " dell'articolo " & strCodArt
                Return False
        End Select
        decQuant = Math.Round(decQuant, nDecimali)
        Return True
    End Function

End Class
