' Stand-in for Excel's automation objects: Application, Workbooks, Workbook, Worksheet, Range and
' Rows, with only the members the scripts call. The workbook's cells are read once, on Open,
' through ExcelDataReader; nothing is written back.
Namespace Excel

    Public Class Application
        Public ReadOnly Workbooks As New Workbooks()

        ''' <summary>Nothing to release: the cells were read on Open.</summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        ''' <summary>Reads every sheet of the file.</summary>
        Public Function Open(ByVal strFile As String) As Workbook
            Return New Workbook(strFile)
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Sheets As New List(Of Worksheet)

        Friend Sub New(ByVal strFile As String)
            Dim bXls As Boolean = IO.Path.GetExtension(strFile).ToLowerInvariant() = ".xls"
            Using fs As IO.Stream = IO.File.Open(strFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using rd As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                    Do
                        Dim oSheet As New Worksheet(rd.Name, If(bXls, 65536, 1048576))
                        While rd.Read()
                            Dim aValori(rd.FieldCount - 1) As Object
                            rd.GetValues(aValori)
                            oSheet.Righe.Add(aValori)
                        End While
                        Sheets.Add(oSheet)
                    Loop While rd.NextResult()
                End Using
            End Using
        End Sub

        Public ReadOnly Property Worksheets(ByVal strNome As String) As Worksheet
            Get
                For Each oSheet As Worksheet In Sheets
                    If String.Equals(oSheet.Name, strNome, StringComparison.OrdinalIgnoreCase) Then Return oSheet
                Next
                Throw New ArgumentException("Foglio non trovato: " & strNome)
            End Get
        End Property

        Public Sub Close(Optional ByVal SaveChanges As Boolean = False)
            Sheets.Clear()
        End Sub
    End Class

    Public Class Worksheet
        Public ReadOnly Name As String
        Public ReadOnly Rows As Rows
        Friend ReadOnly Righe As New List(Of Object())

        Friend Sub New(ByVal strNome As String, ByVal nRighe As Integer)
            Name = strNome
            Rows = New Rows(nRighe)
        End Sub

        ''' <summary>The cell at a 1-based row and column.</summary>
        Public Function Cells(ByVal nRiga As Integer, ByVal nColonna As Integer) As Range
            Dim oValore As Object = Nothing
            If nRiga >= 1 AndAlso nRiga <= Righe.Count AndAlso nColonna >= 1 AndAlso nColonna <= Righe(nRiga - 1).Length Then
                oValore = Righe(nRiga - 1)(nColonna - 1)
                If TypeOf oValore Is DBNull Then oValore = Nothing
            End If
            Return New Range(oValore)
        End Function

        ''' <summary>The cell at an address such as "B7" or "AB12".</summary>
        Public Function Range(ByVal strCella As String) As Range
            Dim nColonna As Integer = 0
            Dim i As Integer = 0
            strCella = strCella.Trim().ToUpperInvariant()
            While i < strCella.Length AndAlso Char.IsLetter(strCella(i))
                nColonna = nColonna * 26 + (AscW(strCella(i)) - 64)
                i += 1
            End While
            Return Cells(CInt(strCella.Substring(i)), nColonna)
        End Function
    End Class

    Public Class Rows
        Public ReadOnly Count As Integer

        Friend Sub New(ByVal nRighe As Integer)
            Count = nRighe
        End Sub
    End Class

    Public Class Range
        ''' <summary>The cell's value: Double, String, Date or Boolean; Nothing when empty.</summary>
        Public ReadOnly Value As Object

        Friend Sub New(ByVal oValore As Object)
            Value = oValore
        End Sub
    End Class

End Namespace
