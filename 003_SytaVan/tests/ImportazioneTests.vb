Imports System.Data.SqlClient

''' <summary>
''' The price-list script as the host runs it: FRMMGLISE of a company in the SQL Server stand-in
''' (SQLSERVER_STANDIN), Exec("InitControls") when it opens, Exec("cmdImporta_Click") on its button.
''' </summary>
Public Class ImportazioneTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance, so each gets a fresh temporary folder named "Lise_" plus
    ''' the first 8 hex digits of a new GUID.
    ''' </summary>
    Private ReadOnly strCartella As String = Path.Combine(Path.GetTempPath(), "Lise_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    ''' <summary>
    ''' The last 8 characters of the folder name are those same GUID digits, so folder
    ''' …Lise_1a2b3c4d pairs with database AZL_1a2b3c4d.
    ''' </summary>
    Private ReadOnly strDb As String = "AZL_" & strCartella.Substring(strCartella.Length - 8)
    Private ReadOnly oApp As CLE__APP
    Private frm As FRMMGLISE
    Private ReadOnly oScript As New BNMGSTLIVBS

    Public Sub New()
        ' The script reads the workbook from the Asc subfolder of the server folder and writes its
        ' ArticoliNonTrovati and ArticoliInseriti reports there.
        Directory.CreateDirectory(Path.Combine(strCartella, "Asc"))
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(ImportazioneTests).Assembly.Location), "ImportazioneFornitoriVari.xls"), Path.Combine(strCartella, "Asc", "ImportazioneFornitoriVari.xls"))
        ' ServerDir ends in "/" while the script appends "Asc\", which is why the expected path
        ' checked in InitControls_AggiungeIControlliEIlFile mixes both separators.
        oApp = New CLE__APP With {.Ditta = "AZI", .ServerDir = strCartella & "/",
            .ConnAzi = "Server=" & Environment.GetEnvironmentVariable("SQLSERVER_STANDIN") & ";Database=" & strDb & ";UID=sa;pwd=segreta"}
        ' Runs the schema script, then seeds the data: supplier 501 and 502, which the insertion
        ' check rejects; two articles; one catalogue row (code 125 of 501), so artest starts with
        ' 1 row; and four price-list codes, one of them in lower case (ab124).
        Esegui(File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(ImportazioneTests).Assembly.Location), "azienda.sql")) &
               "INSERT INTO anagra VALUES (501, 'F'), (502, 'C');" &
               "INSERT INTO artico (codditt, ar_codart, ar_descr) VALUES ('AZI', 'AB123', 'Vetro'), ('AZI', 'AB777', 'Altro');" &
               "INSERT INTO artest (codditt, ae_codartf, ae_forn, ae_descr) VALUES ('AZI', '125', 501, 'Gia in catalogo');" &
               "INSERT INTO listses (codditt, ls_codart) VALUES ('AZI', 'AB123'), ('AZI', 'ab124'), ('AZI', 'AB125'), ('AZI', 'AB777');")
        ' The form is built only after seeding, because its constructor reads listses into dsLise
        ' once.
        frm = New FRMMGLISE(oApp)
        ' InitControls must run first, since it creates edData and the other script controls the
        ' tests set.
        oScript.Exec("InitControls", oApp, frm, Nothing)
        ' The import stamps this date into ls_dadataN, which
        ' Importa_ListiniSpuntatiInGrigliaEReportNonTrovati compares with New Date(2026, 12,
        ' 15).ToString().
        oScript.edData.Text = "2026-12-15"
    End Sub

    ''' <summary>
    ''' Runs a whole SQL batch on its own connection and loads the result set the reader returns
    ''' into a DataTable, which is empty for a batch of INSERTs.
    ''' </summary>
    Private Function Esegui(ByVal strSql As String) As DataTable
        Using conn As New SqlConnection(oApp.ConnAzi), cmd As New SqlCommand(strSql, conn)
            Dim dt As New DataTable
            conn.Open()
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' The dialog helper is created before the click, with a function that picks each answer from
    ''' the prompt text: "=ab" for the supplier prefix, "No" to updating descriptions or stopping
    ''' messages, and "" otherwise.
    ''' </summary>
    Private Function Importa() As Dialoghi
        Dim dlg As New Dialoghi(Function(t)
                                    If t.Contains("sigla del fornitore") Then Return "=ab"
                                    If t.Contains("aggiornare le descrizioni") OrElse t.Contains("stoppare i messaggi") Then Return "No"
                                    Return ""
                                End Function)
        oScript.Exec("cmdImporta_Click", oApp, frm, Nothing)
        ' It is disposed after the click but still returned, so the tests can read the texts it
        ' collected through Testi and Tutti.
        dlg.Dispose()
        Return dlg
    End Function

    Private Function Riga(ByVal strCodice As String) As DataRow
        ' Matches the code exactly and case-sensitively, so "ab124" and "AB123" are distinct rows.
        ' First throws when the code is not in the grid.
        Return frm.dsLise.Tables("LISTSES").Rows.Cast(Of DataRow)().First(Function(r) CStr(r("ls_codart")) = strCodice)
    End Function

    <Fact>
    Public Sub InitControls_AggiungeIControlliEIlFile()
        Dim nomi = frm.fmFiltriColonna.Controls.Cast(Of Control)().Select(Function(c) c.Name).ToList()
        For Each strNome In {"cmdImporta", "edData", "lbData", "lbForn", "edForn", "lbCodIva", "edCodIva", "ckInserisci"}
            Assert.Contains(strNome, nomi)
        Next
        ' The workbook path is a private field, so it is read by reflection.
        Dim fiPath = GetType(BNMGSTLIVBS).GetField("path", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Assert.Equal(strCartella & "/Asc\ImportazioneFornitoriVari.xls", fiPath.GetValue(oScript))
    End Sub

    <Fact>
    Public Sub Importa_ListiniSpuntatiInGrigliaEReportNonTrovati()
        ' Only lists 1 and 3 are ticked, so list 2 of AB123 must keep price 0 and a null date.
        frm.ckListino1.Checked = True
        frm.ckListino3.Checked = True
        ' The workbook was saved with its NOTE sheet active: codes and descriptions still come
        ' from CATALOGO.
        Dim dlg = Importa()

        Dim strData As String = New Date(2026, 12, 15).ToString()
        Assert.Equal(10.5, CDbl(Riga("AB123")("ls_prz1")))
        Assert.Equal(12.5, CDbl(Riga("AB123")("ls_prz3")))
        Assert.Equal(strData, CStr(Riga("AB123")("ls_dadata1")))
        Assert.Equal(strData, CStr(Riga("AB123")("ls_dadata3")))
        Assert.Equal(0.0, CDbl(Riga("AB123")("ls_prz2")))
        Assert.True(IsDBNull(Riga("AB123")("ls_dadata2")))
        ' For ab124 list 1 stays unset while list 3 gets 7.
        Assert.Equal(0.0, CDbl(Riga("ab124")("ls_prz1")))
        Assert.True(IsDBNull(Riga("ab124")("ls_dadata1")))
        Assert.Equal(7.0, CDbl(Riga("ab124")("ls_prz3")))
        Assert.Equal(3.0, CDbl(Riga("AB125")("ls_prz1")))
        ' AB777 is in the grid but not among the imported codes, so its price is untouched.
        Assert.Equal(0.0, CDbl(Riga("AB777")("ls_prz1")))
        Assert.Contains("Valore alla cella (3, 6) non valido", dlg.Testi)
        Assert.Contains("Articolo: AB999 non trovato in griglia", dlg.Testi)
        ' 3 of 4: AB123, ab124 and AB125 are found in the grid, while AB999 goes to the not-found
        ' report.
        Assert.Contains("Totale articoli importati: 3 su 4.", dlg.Tutti())
        Dim strNonTrovati As String = File.ReadAllText(Path.Combine(strCartella, "Asc", "ArticoliNonTrovati.txt"))
        Assert.Contains("AB999 - SCONOSCIUTO", strNonTrovati)
        Assert.DoesNotContain("AB123", strNonTrovati)
        ' Without ckInserisci the supplier catalogue is left at its single seeded row.
        Assert.Equal(1, Esegui("SELECT COUNT(*) FROM artest").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Importa_ConInserimento_CatalogoFornitoreEReport()
        oScript.ckInserisci.Checked = True
        oScript.edForn.Text = "501"
        oScript.edCodIva.Text = "22"
        Importa()

        Dim dt = Esegui("SELECT ae_codartf, ae_siglaforn, ae_descr, ae_desint, ae_unmis, ae_codiva, ae_famprod, ae_codart FROM artest WHERE ae_forn = 501 ORDER BY ae_codartf")
        ' Catalogue codes are stored without the "AB" prefix answered in the prompt.
        Assert.Equal({"123", "124", "125", "999"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToArray())
        ' The row of 123 gets the prefix upper-cased, the unit and family, the VAT code from
        ' edCodIva, and the link to the existing article AB123.
        Assert.Equal({"AB", "Vetro 4 mm", "float", "MQ", "22", "F1", "AB123"}, dt.Rows(0).ItemArray.Skip(1).Select(Function(v) CStr(v)).ToArray())
        ' The apostrophe survives because the values are written as SQL literals with doubled
        ' quotes.
        Assert.Equal("O'Neil", dt.Rows(1)("ae_descr"))
        Assert.True(IsDBNull(dt.Rows(1)("ae_famprod")))
        Assert.True(IsDBNull(dt.Rows(1)("ae_codart")))
        ' Code 125 was already in the catalogue and the description update was answered "No", so
        ' its text stays.
        Assert.Equal("Gia in catalogo", dt.Rows(2)("ae_descr"))
        Dim strInseriti As String = File.ReadAllText(Path.Combine(strCartella, "Asc", "ArticoliInseriti.txt"))
        Assert.Contains("'AB' --- '123' ---  ASSOCIATO", strInseriti)
        Assert.Contains("'AB' --- '124'" & Environment.NewLine, strInseriti)
        ' Rows already in the catalogue are not reported as inserted.
        Assert.DoesNotContain("'125'", strInseriti)
    End Sub

    ''' <summary>
    ''' Supplier 502 is rejected, and the VAT code is rejected when empty, blank or 0.
    ''' </summary>
    <Theory>
    <InlineData("502", "22", "Il fornitore inserito non è valido")>
    <InlineData("501", "", "Codice IVA non valido")>
    <InlineData("501", " ", "Codice IVA non valido")>
    <InlineData("501", "0", "Codice IVA non valido")>
    Public Sub Importa_ConInserimento_FornitoreOIvaNonValidiFermano(ByVal strForn As String, ByVal strIva As String, ByVal strMessaggio As String)
        oScript.ckInserisci.Checked = True
        frm.ckListino1.Checked = True
        oScript.edForn.Text = strForn
        oScript.edCodIva.Text = strIva
        Dim dlg = Importa()

        ' Exactly the two messages appear, then the import stops: no price is set and no catalogue
        ' row is added.
        Assert.Equal({strMessaggio, "Impossibile procedere con l'importazione"}, dlg.Testi.ToArray())
        Assert.Equal(0.0, CDbl(Riga("AB123")("ls_prz1")))
        Assert.Equal(1, Esegui("SELECT COUNT(*) FROM artest").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Importa_DataVuotaOFileMancante()
        ' An empty date stops the import with a single message.
        oScript.edData.Text = ""
        Assert.Equal({"Formato data non corretto"}, Importa().Testi.ToArray())
        oScript.edData.Text = "2026-12-15"
        ' Without the workbook the import stops, and the not-found report is not created.
        File.Delete(Path.Combine(strCartella, "Asc", "ImportazioneFornitoriVari.xls"))
        Assert.Equal("Il file non è stato trovato!", Importa().Testi(0))
        Assert.False(File.Exists(Path.Combine(strCartella, "Asc", "ArticoliNonTrovati.txt")))
    End Sub

    <Fact>
    Public Sub DaNumeroALetteraExcelEExtract()
        ' 1→A, 26→Z, 28 = 26 + 2→AB and 52 = 2×26→AZ.
        Assert.Equal({"A", "Z", "AB", "AZ"}, {1, 26, 28, 52}.Select(Function(n) oScript.DaNumeroALetteraExcel(n)).ToArray())
        Dim oExcel As New Excel.Application
        Dim oFoglio As Excel.Worksheet = oExcel.Workbooks.Open(Path.Combine(strCartella, "Asc", "ImportazioneFornitoriVari.xls")).Worksheets("CATALOGO")
        ' extract gives the cell as an SQL literal: quoted with doubled apostrophes, or the bare
        ' word NULL.
        Assert.Equal("'O''Neil'", oScript.extract(3, 3, oFoglio))
        Assert.Equal("NULL", oScript.extract(3, 4, oFoglio))
    End Sub

    ''' <summary>
    ''' Runs after each test, closing the form and removing its folder with everything the script
    ''' wrote there.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        frm.Dispose()
        Directory.Delete(strCartella, True)
    End Sub

End Class
