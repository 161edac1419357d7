' Adds an Excel price-list import to the FRMMGLISE list form: InitControls places an Importa
' button, a start date, supplier, VAT code and an insert checkbox on the form, and Exec routes the
' button click to ImportaFile. ImportaFile reads the CATALOGO sheet row by row, prefixes each
' supplier code with a typed sigla, and writes the checked prices and the start date into matching
' rows of the form's LISTSES table through findCodInGridAndWrite. When the insert box is ticked,
' it also adds missing codes to the artest supplier catalogue and links them to artico. Unmatched
' and inserted codes are written to text files and opened in Notepad, and optional description
' updates run as one SQL batch at the end. The module-level lists gather results during a run and
' are emptied in ImportaFile's Finally block. Option Compare Text makes every = and <> between
' strings here case-insensitive, while .Equals stays case-sensitive.
Option Compare Text
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLE__APP
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms


Public Class BNMGSTLIVBS
    Inherits SytaVan.INT__SCRIPT
    Private fErr As StreamWriter = Nothing
    Private fiErr As FileInfo = Nothing
    Public oApp2 As CLE__APP
    Private strNomeFileLog As String = ""

    ''' <summary>
    ''' Set only when the host form is FRMMGLISE; findCodInGridAndWrite reads its dsLise LISTSES
    ''' table and its ckListino1 to ckListino4 checkboxes, so the import depends on InitControls
    ''' having run on that form.
    ''' </summary>
    Private frmParent As FRMMGLISE
    Public WithEvents cmdImporta As SOLNONEXButton
    Public WithEvents edData As SOLNONEXTextBoxData
    Public WithEvents edForn As SOLNONEXTextBoxNum
    Public WithEvents edCodIva As SOLNONEXTextBoxNum

    Public lbData As SOLNONEXLabel
    Public lbForn As SOLNONEXLabel
    Public lbCodIva As SOLNONEXLabel

    Public lbSigla As SOLNONEXLabel
    Public edSigla As SOLNONEXTextBoxStr

    Public lbCheck As SOLNONEXLabel
    Public ckInserisci As SOLNONEXCheckBox
    ''' <summary>
    ''' These are 1-based sheet column numbers. DaNumeroALetteraExcel turns them into letters for
    ''' Range addresses, for example 6 becomes F, 9 becomes I, 11 becomes K and 13 becomes M, while
    ''' extract passes them straight to Cells.
    ''' </summary>
    Private INDEX_PREZZO1 As Integer = 6, INDEX_PREZZO2 As Integer = 9, INDEX_PREZZO3 As Integer = 11, INDEX_PREZZO4 As Integer = 13
    Private INDEX_DESC As Integer = 3, INDEX_DESC2 As Integer = 4, INDEX_CODARTFORN As Integer = 2, INDEX_UNMIS As Integer = 5, INDEX_FAMIGLIA As Integer = 1
    ''' <summary>
    ''' Data starts on this sheet row, so row 1 is never read.
    ''' </summary>
    Private FIRST_ROW As Integer = 2
    Private path As String
    Private strSQL As String
    Private oCldBase As CLD__BASE
    ''' <summary>
    ''' Copied from edData at the start of ImportaFile and written as text into each ls_dadataN
    ''' column whose price is set.
    ''' </summary>
    Private nDate As Date
    ''' <summary>
    ''' These lists last across calls because they are fields. ImportaFile's Finally block clears
    ''' them so that a second import starts empty.
    ''' </summary>
    Private listNotFound As New ArrayList
    Private listInsert As New ArrayList
    ''' <summary>
    ''' UpDBCod, UpDBDesc and UpDBDesc2 are parallel lists. findCodInGridAndWrite adds exactly one
    ''' item to each per matched row, using "NULL" when a cell can't be read, so index i refers to
    ''' the same article in all three.
    ''' </summary>
    Private UpDBCod As New ArrayList
    Private UpDBDesc As New ArrayList
    Private UpDBDesc2 As New ArrayList
    Private listErr As New ArrayList

    ''' <summary>
    ''' Dispatches on the command name sent by the host. Any exception from the called routine is
    ''' shown in a message box, and Nothing is returned for InitControls, for unknown commands and
    ''' after an error.
    ''' </summary>
    Public Function Exec(ByVal strCommand As String, ByRef oApp As Object, ByRef oIn As Object,
                      ByRef oParam As Object) As Object
        Try
            Select Case strCommand
                Case "InitControls"
                    InitControls(oIn, oApp)
                Case "cmdImporta_Click"
                    Return ImportaFile(oIn, oApp)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the import controls to the form's fmFiltriColonna panel, all on the row at y 57, and
    ''' sets the workbook path. oApp2 is stored even when the form is not FRMMGLISE, because later
    ''' helpers use it for messages and database access.
    ''' </summary>
    Public Sub InitControls(ByRef oIn As Object, ByRef oApp As Object)
        Try
            If oIn.Name = "FRMMGLISE" Then
                frmParent = oIn
            End If
            oApp2 = oApp
            If oIn.Name = "FRMMGLISE" Then
                cmdImporta = New SOLNONEXButton
                cmdImporta.Location = New Point(10, 57)
                cmdImporta.Name = "cmdImporta"
                cmdImporta.Size = New Size(74, 19)
                cmdImporta.Text = "Importa"
                cmdImporta.ToolTip = "Importa listini da file Excel"
                frmParent.fmFiltriColonna.Controls.Add(cmdImporta)


                edData = New SOLNONEXTextBoxData
                edData.Location = New Point(190, 57)
                edData.Name = "edData"
                edData.Size = New System.Drawing.Size(84, 20)
                frmParent.fmFiltriColonna.Controls.Add(edData)

                lbData = New SOLNONEXLabel
                lbData.Location = New System.Drawing.Point(85, 57)
                lbData.Name = "lbData"
                lbData.Text = "Data inizio listino:"
                lbData.Size = New System.Drawing.Size(100, 20)
                frmParent.fmFiltriColonna.Controls.Add(lbData)

                lbForn = New SOLNONEXLabel
                lbForn.Location = New System.Drawing.Point(800, 57)
                lbForn.Name = "lbForn"
                lbForn.Text = "Forn.:"
                lbForn.Size = New System.Drawing.Size(50, 20)
                frmParent.fmFiltriColonna.Controls.Add(lbForn)

                edForn = New SOLNONEXTextBoxNum
                edForn.Location = New Point(850, 57)
                edForn.Name = "edForn"
                edForn.Size = New System.Drawing.Size(72, 20)
                edForn.SOLNONEXSetParamZoom("ZOOMANAGRAF")
                frmParent.fmFiltriColonna.Controls.Add(edForn)

                lbCodIva = New SOLNONEXLabel
                lbCodIva.Location = New System.Drawing.Point(950, 57)
                lbCodIva.Name = "lbCodIva"
                lbCodIva.Text = "Cod. IVA:"
                lbCodIva.Size = New System.Drawing.Size(60, 20)
                frmParent.fmFiltriColonna.Controls.Add(lbCodIva)

                edCodIva = New SOLNONEXTextBoxNum
                edCodIva.Location = New Point(1020, 57)
                edCodIva.Name = "edCodIva"
                edCodIva.Size = New System.Drawing.Size(72, 20)
                edCodIva.SOLNONEXSetParamZoom("ZOOMTABCIVA")
                frmParent.fmFiltriColonna.Controls.Add(edCodIva)


                ckInserisci = New SOLNONEXCheckBox
                ckInserisci.Location = New Point(280, 60)
                ckInserisci.Name = "ckInserisci"
                ckInserisci.Text = "Effettua Inserimento"
                ckInserisci.Size = New System.Drawing.Size(150, 15)
                frmParent.fmFiltriColonna.Controls.Add(ckInserisci)


                ' The workbook name is fixed, so ImportaFile looks only for this file in the
                ' server's Asc folder.
                path = oApp.ServerDir & "Asc\ImportazioneFornitoriVari.xls"
            End If
        Catch ex As Exception
            CLN__STD.GestError(ex, Nothing, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when the insert checkbox is ticked. CInt on non-numeric supplier text raises an
    ''' exception here, which reaches Exec's message box instead of returning False.
    ''' </summary>
    Private Function checkForImportazione() As Boolean
        If isFornitore(CInt(edForn.Text)) = False Then
            oApp2.MsgBoxInfo("Il fornitore inserito non è valido")
            Return False
        End If
        ' Blank, a single space and "0" all count as a missing VAT code. Any other text reaches
        ' CInt later in ImportaFile.
        If edCodIva.Text.Equals("") Or edCodIva.Text.Equals(" ") Or edCodIva.Text.Equals("0") Then
            oApp2.MsgBoxInfo("Codice IVA non valido")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the first anagra row for the account has an_tipo "F". Because of
    ''' Option Compare Text, "f" also matches. A query error is shown and gives False.
    ''' </summary>
    Public Overridable Function isFornitore(ByVal cod As Integer) As Boolean
        Dim str As String = ""
        oCldBase = New CLD__BASE
        oCldBase.Init(oApp2)
        Try
            ' The Integer parameter is concatenated directly, so no quoting is needed for this
            ' account number.
            str = "SELECT an_tipo FROM anagra WHERE an_conto = " & cod
            Dim ds As DataSet = oCldBase.OpenRecordset(str, CLE__APP.DBTIPO.DBAZI, "anagra", Nothing, Nothing)
            If ds.Tables("anagra").Rows.Count > 0 Then
                If ds.Tables("anagra").Rows(0).Item("an_tipo") = "F" Then
                    Return True
                End If
            End If
        Catch ex As Exception
            oApp2.MsgBoxInfo(ex.Message)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' codArtForn must already be a quoted SQL literal as built by extract, because it is
    ''' concatenated without CStrSQL. The supplier number comes from edForn, and only rows with
    ''' ae_codmarc 0 are considered.
    ''' </summary>
    Private Function isInCatFornitore(ByVal codArtForn As String) As Boolean
        oCldBase = New CLD__BASE
        oCldBase.Init(oApp2)
        Dim str As String = "SELECT 'SI' FROM artest WHERE codditt = " & CLN__STD.CStrSQL(oApp2.Ditta) & " AND " &
                             "ae_codartf = " & codArtForn & " AND " &
                             "ae_forn = " & CInt(edForn.Text) & " AND " &
                             "ae_codmarc = 0"

        Dim ds As DataSet
        Try
            ' A query failure is treated as "not present", so the caller goes on to attempt an
            ' insert.
            ds = oCldBase.OpenRecordset(str, CLE__APP.DBTIPO.DBAZI, "ARTEST", Nothing, Nothing)
        Catch ex As Exception
            Return False
        End Try

        Return ds.Tables("ARTEST").Rows.Count > 0
    End Function

    ''' <summary>
    ''' Adds one artest row for the current supplier and then tries to link it to artico. The string
    ''' arguments, apart from fullCod, codForn and sigla, arrive as quoted literals or the unquoted
    ''' word NULL from extract. row is used only in the error message.
    ''' </summary>
    Private Function insertInCatFornitore(ByVal fullCod As String, ByVal codForn As String, ByVal codArtForn As String, ByVal sigla As String, ByVal des1 As String, ByVal des2 As String,
                                          ByVal uMis As String, ByVal codIva As Integer, ByVal famiglia As String, ByVal row As Integer) As Boolean
        oCldBase = New CLD__BASE
        oCldBase.Init(oApp2)
        ' The unquoted NULL marker from extract means the cell was empty or unreadable. Code,
        ' first description, unit of measure and full code must all be present, while des2 may go
        ' in as SQL NULL.
        If Not (codArtForn.Equals("NULL") Or des1.Equals("NULL") Or uMis.Equals("NULL") Or fullCod.Equals("NULL")) Then
            If Not sigla.Equals("") Then
                sigla = CLN__STD.CStrSQL(sigla)
            Else
                ' An empty sigla is stored as a single-space literal rather than SQL NULL.
                sigla = "' '"
            End If
            Dim str As String
            ' The family column is left out of the column list when column A was empty or held
            ' only a dot, so the database default applies to ae_famprod.
            If Not famiglia.Equals("NULL") Then
                str = "INSERT INTO dbo.artest " &
                         "(codditt, ae_codartf, ae_forn, ae_siglaforn, ae_descr, ae_desint, " &
                         "ae_unmis, ae_codiva, ae_famprod, ae_ultagg)" &
                         "VALUES (" & CLN__STD.CStrSQL(oApp2.Ditta) & ", " & codArtForn & ", " & CInt(codForn) & ", " & sigla & ", " & des1 & ", " & des2 & ", " &
                         uMis & ", " & codIva & ", " & famiglia & ", " & CLN__STD.CDataOraSQL(Now) & ")"
            Else
                str = "INSERT INTO dbo.artest " &
                         "(codditt, ae_codartf, ae_forn, ae_siglaforn, ae_descr, ae_desint, " &
                         "ae_unmis, ae_codiva, ae_ultagg)" &
                         "VALUES (" & CLN__STD.CStrSQL(oApp2.Ditta) & ", " & codArtForn & ", " & CInt(codForn) & ", " & sigla & ", " & des1 & ", " & des2 & ", " &
                             uMis & ", " & codIva & ", " & CLN__STD.CDataOraSQL(Now) & ")"
            End If
            Try
                oCldBase.Execute(str, CLE__APP.DBTIPO.DBAZI, Nothing)
            Catch ex As Exception
                CLN__STD.GestError(ex, Nothing, "", oApp2.InfoError, oApp2.ErrorLogFile, True)
                Return False
            End Try
            ' The log line keeps sigla in its quoted form. For example, sigla ABC and code X1 give
            ' "'ABC' --- 'X1'", followed by " ---  ASSOCIATO" when associa found the article.
            If (associa(fullCod, codArtForn) = False) Then
                listInsert.Add(sigla + " --- " + codArtForn)
            Else
                listInsert.Add(sigla + " --- " + codArtForn + " ---  ASSOCIATO")
            End If
            Return True
        Else
            oApp2.MsgBoxInfo("Non è possibile inserire uno dei seguenti elementi: CODICE, DESCRIZIONE e UM con valore nullo, controlla che i valori alla riga " + CStr(row) + " siano correttamente compilati")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Links the supplier-catalogue row to an existing article: only when artico already holds
    ''' fullCod (the sigla plus supplier code) does it set ae_codart on the matching artest row.
    ''' Returns False when the article is missing or either statement fails.
    ''' </summary>
    Private Function associa(ByVal fullCod As String, ByVal codArtForn As String) As Boolean
        oCldBase = New CLD__BASE
        oCldBase.Init(oApp2)
        Dim str As String = "SELECT 'SI' FROM artico WHERE codditt = " & CLN__STD.CStrSQL(oApp2.Ditta) & " AND " &
                             "ar_codart = " & CLN__STD.CStrSQL(fullCod)
        Dim ds As DataSet
        Try
            ds = oCldBase.OpenRecordset(str, CLE__APP.DBTIPO.DBAZI, "ARTICO", Nothing, Nothing)
        Catch ex As Exception
            Return False
        End Try
        If ds.Tables("ARTICO").Rows.Count <= 0 Then
            Return False
        Else
            str = "UPDATE artest " &
                      "SET ae_codart = " & CLN__STD.CStrSQL(fullCod) & ", " &
                          "ae_ultagg = " & CLN__STD.CDataOraSQL(Now) &
                      " WHERE codditt = " & CLN__STD.CStrSQL(oApp2.Ditta) & " AND " &
                          "ae_codartf = " & codArtForn & " AND " &
                          "ae_forn = " & CInt(edForn.Text) & " AND " &
                          "ae_codmarc = 0"

            Try
                oCldBase.Execute(str, CLE__APP.DBTIPO.DBAZI, Nothing)
                Return True
            Catch ex As Exception
                CLN__STD.GestError(ex, Nothing, "", oApp2.InfoError, oApp2.ErrorLogFile, True)
                Return False
            End Try
        End If

    End Function


    ''' <summary>
    ''' Turns a cell into an SQL string literal, doubling embedded quotes, so O'Neil becomes
    ''' 'O''Neil'. An empty cell has a Nothing value, so ToString throws and the unquoted marker
    ''' NULL is returned. Callers compare against that marker.
    ''' </summary>
    Public Function extract(ByVal row As Integer, ByVal col As Integer, ByVal oSheetFoglio As Excel.Worksheet) As String
        Try
            Return "'" & oSheetFoglio.Cells(row, col).value.ToString.Replace("'", "''") & "'"
        Catch ex As Exception
            Return "NULL"
        End Try
    End Function

    ''' <summary>
    ''' Searches LISTSES row by row for the first ls_codart equal to codArt, ignoring case because
    ''' of Option Compare Text. On a match it queues description updates if asked, then writes each
    ''' checked price list's price and start date. It returns True for a match even when a price
    ''' cell fails, and False when no row matches.
    ''' </summary>
    Private Function findCodInGridAndWrite(ByVal rowIndex As Integer,
                                            ByVal codArt As String,
                                             ByVal oSheetFoglio As Excel.Worksheet,
                                            ByVal updateDB As Boolean,
                                            ByRef oIn As Object, ByRef oApp As Object) As Boolean
        Dim colonna As Integer = 0
        Dim dtTable As DataTable = frmParent.dsLise.Tables("LISTSES")
        Dim strCampo As String = ""
        For index = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(index)("ls_codart").ToString = codArt Then
                If updateDB Then
                    UpDBCod.Add(codArt)
                    Try
                        ' The column number is turned into a letter address, so INDEX_DESC 3 reads
                        ' cell C plus the row number, for example C15.
                        strCampo = CLN__STD.NTSCStr(oSheetFoglio.Range(DaNumeroALetteraExcel(INDEX_DESC) + CStr(rowIndex)).Value).Trim
                        UpDBDesc.Add(strCampo)
                    Catch ex As Exception
                        UpDBDesc.Add("NULL")
                    End Try
                    Try
                        strCampo = CLN__STD.NTSCStr(oSheetFoglio.Range(DaNumeroALetteraExcel(INDEX_DESC2) + CStr(rowIndex)).Value).Trim
                        UpDBDesc2.Add(strCampo)
                    Catch ex As Exception
                        UpDBDesc2.Add("NULL")
                    End Try
                End If
                ' colonna is updated before each price so that the catch block can report which
                ' column was being read when the exception happened.
                Try
                    colonna = INDEX_PREZZO1
                    If frmParent.ckListino1.Checked = True Then
                        strCampo = CLN__STD.NTSCStr(oSheetFoglio.Range(DaNumeroALetteraExcel(INDEX_PREZZO1) + CStr(rowIndex)).Value).Trim
                        ' A negative price is reported and that list is skipped, leaving the
                        ' grid's existing price and date for that list unchanged. The other
                        ' checked lists are still processed.
                        If CLN__STD.NTSCDec(strCampo) < 0 Then
                            oApp.msgBoxInfo("Valore alla cella (" & CStr(rowIndex) & ", " & INDEX_PREZZO1 & ") non valido")
                        Else
                            dtTable.Rows(index)("ls_prz1") = CLN__STD.NTSCDec(strCampo)
                            dtTable.Rows(index)("ls_dadata1") = nDate.ToString
                        End If
                    End If
                    colonna = INDEX_PREZZO2
                    If frmParent.ckListino2.Checked = True Then
                        strCampo = CLN__STD.NTSCStr(oSheetFoglio.Range(DaNumeroALetteraExcel(INDEX_PREZZO2) + CStr(rowIndex)).Value).Trim
                        If CLN__STD.NTSCDec(strCampo) < 0 Then
                            oApp.msgBoxInfo("Valore alla cella (" & CStr(rowIndex) & ", " & INDEX_PREZZO2 & ") non valido")
                        Else
                            dtTable.Rows(index)("ls_prz2") = CLN__STD.NTSCDec(strCampo)
                            dtTable.Rows(index)("ls_dadata2") = nDate.ToString
                        End If
                    End If
                    colonna = INDEX_PREZZO3
                    If frmParent.ckListino3.Checked = True Then
                        strCampo = CLN__STD.NTSCStr(oSheetFoglio.Range(DaNumeroALetteraExcel(INDEX_PREZZO3) + CStr(rowIndex)).Value).Trim
                        If CLN__STD.NTSCDec(strCampo) < 0 Then
                            oApp.msgBoxInfo("Valore alla cella (" & CStr(rowIndex) & ", " & INDEX_PREZZO3 & ") non valido")
                        Else
                            dtTable.Rows(index)("ls_prz3") = CLN__STD.NTSCDec(strCampo)
                            dtTable.Rows(index)("ls_dadata3") = nDate.ToString
                        End If
                    End If
                    colonna = INDEX_PREZZO4
                    If frmParent.ckListino4.Checked = True Then
                        strCampo = CLN__STD.NTSCStr(oSheetFoglio.Range(DaNumeroALetteraExcel(INDEX_PREZZO4) + CStr(rowIndex)).Value).Trim
                        If CLN__STD.NTSCDec(strCampo) < 0 Then
                            oApp.msgBoxInfo("Valore alla cella (" & CStr(rowIndex) & ", " & INDEX_PREZZO4 & ") non valido")
                        Else
                            dtTable.Rows(index)("ls_prz4") = CLN__STD.NTSCDec(strCampo)
                            dtTable.Rows(index)("ls_dadata4") = nDate.ToString
                        End If
                    End If
                Catch ex As Exception
                    oApp.msgBoxErr("Valore alla cella (" & CStr(rowIndex) & ", " & CStr(colonna) & ") non valido")
                    oApp.msgBoxErr("La riga relativa all'articolo " + dtTable.Rows(index)("ls_codArt").ToString + " non è stata completamente importata")
                    listErr.Add(dtTable.Rows(index)("ls_codArt").ToString + " - " + dtTable.Rows(index)("xx_descart").ToString)
                End Try
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True when the supplier-code column of row i is not blank. ImportaFile uses this on
    ''' the next row to decide whether to go on, so the first blank code cell ends the import even
    ''' if data follows it.
    ''' </summary>
    Private Function checkFinalRow(ByVal i As Integer, ByVal oSheetFoglio As Excel.Worksheet) As Boolean
        Try
            Dim strRet As String = ""
            strRet = CLN__STD.NTSCStr(oSheetFoglio.Range(DaNumeroALetteraExcel(INDEX_CODARTFORN) + CStr(i)).Value).Trim
            Console.WriteLine(strRet)
            If strRet = "" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Runs the whole import. It validates the date, and the supplier and VAT code if inserting,
    ''' then asks for confirmation. Next it opens the sheet, loops the rows and writes the reports,
    ''' and finally runs any description batch. Excel objects are closed and released in the Finally
    ''' block whatever happens inside.
    ''' </summary>
    Public Function ImportaFile(ByRef oIn As Object, ByRef oApp As Object) As Boolean
        Dim ris As DialogResult
        Dim strCampo As String = ""
        Dim fErr As StreamWriter

        ' The formatted date is compared with a fixed sentinel value that stands for an empty or
        ' invalid date field.
        If edData.TextData.Date.ToString("dd/MM/yyyy") = "01/01/1900" Then
            oApp.msgBoxErr("Formato data non corretto")
            Return False
        End If
        Dim inserisci As Boolean = ckInserisci.Checked
        Dim myFoglio As String = "CATALOGO"
        Dim myFilePath As String = oApp.ServerDir() & "\Asc\ArticoliNonTrovati.txt"
        Dim myFileForInserimento As String = oApp.ServerDir() & "\Asc\ArticoliInseriti.txt"
        Dim add_art_not_found As Boolean = False
        Dim add_art_cat_forn As Boolean = False
        nDate = edData.TextData
        Dim update_descr As Boolean = False
        Dim counter As Integer = 0
        Dim finishedForError As Boolean = False
        Dim read_row As Integer = 0
        Dim written_row As Integer = 0
        Dim strErrMsg As String = " "
        ' A single space marks "no description batch built". After the Excel block, the code
        ' checks whether strSQL still equals it to decide whether to run the batch.
        strSQL = " "

        If inserisci = True Then
            If checkForImportazione() = False Then
                oApp2.MsgBoxErr("Impossibile procedere con l'importazione")
                Return False
            End If
        End If

        If Not File.Exists(path) Then
            oApp.msgBoxErr("Il file non è stato trovato!")
            oApp.msgBoxErr("E' necessario che il file si trovi nella cartella Asc di Business, rinominato come: ImportazioneFornitoriVari.xls")
            Return False
        ElseIf File.Exists(path) Then
            ris = oApp.MsgBoxInfoYesNo_DefYes("Procedere con l'importazione del file '" & UCase(path) & "?")
            If ris = DialogResult.No Then
                Return False
            End If


            ' Variabili Excel
            Dim oExcel As Excel.Application = Nothing
            ' Declared outside the Try so that the Finally block can close and release whatever
            ' was opened.
            Dim oBook As Excel.Workbook = Nothing
            Dim oSheet As Excel.Worksheet = Nothing
            Try
                Try
                    oExcel = New Excel.Application()
                    ' Controllo che l'instanza di Excel esista
                    If (Not oExcel Is Nothing) Then
                        ' Carico il file
                        oBook = oExcel.Workbooks.Open(path)
                        ' The sheet is fetched by name, so a workbook without a CATALOGO sheet
                        ' lands in the catch below with the "not recoverable" message. The outer
                        ' Finally still runs on that Return.
                        oSheet = CType(oBook.Worksheets(myFoglio), Excel.Worksheet)
                    Else
                        oApp.MsgBoxErr("Impossibile procedere, Excel non è presente sul computer")
                        Return False
                    End If
                Catch ex As Exception
                    oApp.MsgBoxErr("Foglio: " & myFoglio & " non recuperabile")
                    Return False
                End Try

                ' The sigla is prefixed to every supplier code to form the grid's article code.
                ' For example, sigla "abc" and cell "12A" give ABC12A, and a cancelled box gives
                ' codes with no prefix.
                Dim sigla As String = UCase(oApp.inputboxnew("Inserire la sigla del fornitore:"))
                Dim r As DialogResult = oApp.MsgBoxInfoYesNo_DefYes("Si desidera aggiornare le descrizioni?")
                If r = DialogResult.Yes Then
                    update_descr = True
                End If
                ' The upper bound is the sheet's full row count, but the loop normally ends early
                ' through checkFinalRow when the next code cell is blank.
                For index = FIRST_ROW To oSheet.Rows.Count - 1
                    ' written_row counts rows examined and read_row counts grid matches. Together
                    ' they make the "x su y" total in the final message.
                    written_row = written_row + 1
                    strCampo = CLN__STD.NTSCStr(oSheet.Range(DaNumeroALetteraExcel(INDEX_CODARTFORN) + CStr(index)).Value).Trim
                    Dim cod_work As String = UCase(sigla & strCampo)
                    If findCodInGridAndWrite(index, cod_work, oSheet, update_descr, oIn, oApp) Then
                        read_row = read_row + 1
                    Else
                        If finishedForError = False Then
                            ' counter counts only misses that were reported. Every tenth one (10,
                            ' 20, ...) offers to silence further messages, and after Yes, misses
                            ' are still added to listNotFound but no longer shown.
                            oApp.msgBoxErr("Articolo: " & cod_work & " non trovato in griglia")
                            counter = counter + 1
                        End If
                        Try
                            strCampo = CLN__STD.NTSCStr(oSheet.Range(DaNumeroALetteraExcel(INDEX_DESC) + CStr(index)).Value).Trim
                            listNotFound.Add(UCase(cod_work + " - " + strCampo))
                        Catch ex As Exception
                            listNotFound.Add(cod_work + " - Nessuna descrizione")
                        End Try
                        If finishedForError = False And counter Mod 10 = 0 Then
                            r = oApp.MsgBoxInfoYesNo_DefYes("Si desiderano stoppare i messaggi sugli articoli non trovati?")
                            If r = DialogResult.Yes Then
                                finishedForError = True
                            End If
                        End If
                    End If
                    ' The insert path runs for every row, matched in the grid or not, and skips
                    ' codes already in the supplier catalogue.
                    If inserisci Then
                        Dim cod_forn As String = extract(index, INDEX_CODARTFORN, oSheet)
                        Dim des1 As String = extract(index, INDEX_DESC, oSheet)
                        Dim des2 As String = extract(index, INDEX_DESC2, oSheet)
                        Dim uMis As String = extract(index, INDEX_UNMIS, oSheet)
                        If Not isInCatFornitore(cod_forn) Then
                            Dim famiglia As String
                            ' Column A of just "." or an empty cell means no family. Otherwise the
                            ' quoted literal from extract is passed on.
                            If Not (extract(index, INDEX_FAMIGLIA, oSheet).Equals("'.'") Or extract(index, INDEX_FAMIGLIA, oSheet).Equals("NULL")) Then
                                famiglia = extract(index, INDEX_FAMIGLIA, oSheet)
                            Else
                                famiglia = "NULL"
                            End If
                            ' edCodIva was already checked by checkForImportazione, since that
                            ' check is required whenever inserisci is True.
                            insertInCatFornitore(cod_work, edForn.Text, cod_forn, UCase(sigla), des1, des2, uMis, CInt(edCodIva.Text), famiglia, index)
                        End If
                    End If
                    If checkFinalRow(index + 1, oSheet) Then
                        Continue For
                    Else
                        Exit For
                    End If
                Next
                oApp.msgBoxInfo("OPERAZIONE TERMINATA" & vbNewLine & vbNewLine &
                                "Totale articoli importati: " & CStr(read_row) & " su " & CStr(written_row) & ".")
                If listErr.Count > 0 Then
                    strErrMsg = strErrMsg + "ARTICOLI NON IMPORTATI CORRETTAMENTE: " + vbNewLine
                    For Each element As String In listErr
                        strErrMsg = strErrMsg + element + vbNewLine
                    Next
                End If
                ' Builds one UPDATE per matched article, joined with semicolons and line breaks,
                ' and runs them together later. Both descriptions are cut to 40 characters with
                ' Mid. A stored "NULL" marker gives a blank ar_descr and a NULL ar_desint.
                If update_descr Then
                    For i = 0 To UpDBCod.Count - 1
                        strSQL = strSQL + "UPDATE artico SET "
                        ' The = here ignores case, so a sheet description that is literally "null"
                        ' is treated like a missing one.
                        If Not Mid(UpDBDesc(i).ToString, 1, 40) = "NULL" Then
                            strSQL = strSQL + "artico.ar_descr = " + CStrSQL(Mid(UpDBDesc(i).ToString, 1, 40)) + ", "
                        Else
                            strSQL = strSQL + "artico.ar_descr = ' ', "
                        End If
                        If Not Mid(UpDBDesc2(i).ToString, 1, 40) = "NULL" Then
                            strSQL = strSQL + "artico.ar_desint = " + CStrSQL(Mid(UpDBDesc2(i).ToString, 1, 40)) + " "
                        Else
                            strSQL = strSQL + "artico.ar_desint = NULL "
                        End If
                        strSQL = strSQL + "WHERE codditt = " + CStrSQL(oApp.Ditta) + " AND ar_codart = " + CStrSQL(UpDBCod(i).ToString) + ";" + vbNewLine
                    Next
                End If
                If listNotFound.Count > 0 Then
                    ' An old report is deleted and then overwritten, so each file lists only the
                    ' current run.
                    Dim myFile As New FileInfo(myFilePath)
                    If myFile.Exists Then
                        myFile.Delete()
                    End If
                    fErr = New StreamWriter(myFilePath, False)
                    fErr.Write("ARTICOLI SENZA CORRISPONDENZE IN GRIGLIA" & vbNewLine & vbNewLine)
                    fErr.Write("-----------------------------------------" & vbNewLine & vbNewLine)
                    For Each element As String In listNotFound
                        fErr.Write(element + vbNewLine)
                    Next
                    fErr.Flush()
                    fErr.Close()
                    add_art_not_found = True
                End If
                If listInsert.Count > 0 Then
                    Dim myFile As New FileInfo(myFileForInserimento)
                    If myFile.Exists Then
                        myFile.Delete()
                    End If
                    fErr = New StreamWriter(myFileForInserimento, False)
                    fErr.Write("ARTICOLI INSERITI IN CATALOGO FORNITORE: " + edForn.Text + vbNewLine + vbNewLine)
                    fErr.Write("----------------------------------" + vbNewLine + vbNewLine)
                    fErr.WriteLine("  SIGLA  --- CODART  ")
                    For Each element As String In listInsert
                        fErr.WriteLine(element)
                    Next
                    fErr.Flush()
                    fErr.Close()
                    add_art_cat_forn = True
                End If
                If (Not strErrMsg = " ") Then
                    oApp.msgBoxInfo(strErrMsg)
                End If
            Catch ex As Exception
                CLN__STD.GestError(ex, Nothing, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Finally
                ' Clearing here, not at the start, means a run that fails midway still leaves the
                ' lists empty for the next click.
                UpDBCod.Clear()
                UpDBDesc.Clear()
                UpDBDesc2.Clear()
                listNotFound.Clear()
                listErr.Clear()
                listInsert.Clear()
                If Not oBook Is Nothing Then
                    oBook.Close(False)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oBook)
                End If
                oBook = Nothing
                ' Quit and ReleaseComObject let the Excel process end instead of staying open in
                ' the background after the import.
                oExcel.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcel)
                oExcel = Nothing
                If Not oSheet Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheet)
                oSheet = Nothing
            End Try
            ' The Notepad reports open in both branches. The description batch runs only after the
            ' user sees the warning message, and it is sent as a single Execute call, so a failure
            ' is reported once by GestError.
            If strSQL = " " Then
                If add_art_not_found Then
                    Shell("Notepad " + myFilePath, AppWinStyle.NormalFocus)
                End If
                If add_art_cat_forn Then
                    Shell("Notepad " + myFileForInserimento, AppWinStyle.NormalFocus)
                End If
            Else
                oApp.msgBoxInfo(UCase("Aggiornamento delle descrizioni sul database!" + vbNewLine + "Protrebbe richiedere un po' di tempo"))
                Try
                    If add_art_not_found Then
                        Shell("Notepad " + myFilePath, AppWinStyle.NormalFocus)
                    End If
                    If add_art_cat_forn Then
                        Shell("Notepad " + myFileForInserimento, AppWinStyle.NormalFocus)
                    End If
                    oCldBase = New CLD__BASE
                    oCldBase.Init(oApp)
                    oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
                Catch ex As Exception
                    CLN__STD.GestError(ex, Nothing, "", oApp.InfoError, oApp.ErrorLogFile, True)
                End Try
                oApp.msgBoxInfo(UCase("Aggiornamento terminato!"))
            End If
        Else
            oApp.msgBoxErr("Il file di excel indicato non è rintracciabile")
            Return False
        End If

    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Converts a 1-based column number to Excel letters, recursing for the leading letters. For
    ''' example, 28 gives (27 \ 26) = 1 → "A", then 28 Mod 26 = 2 → "B", which makes "AB". For 52
    ''' the remainder is 0 and is turned into 26, giving "AZ".
    ''' </summary>
    Function DaNumeroALetteraExcel(ByVal lCount As Integer) As String
        Dim strConv As String = ""
        Try
            If lCount > 26 Then
                strConv &= DaNumeroALetteraExcel(CLN__STD.NTSCInt((lCount - 1) \ 26))
                lCount = lCount Mod 26
                If lCount < 1 Then
                    lCount = 26
                End If
            End If
            ' Adding 64 maps 1 to 26 onto the character codes of A to Z.
            lCount = lCount + 64
            Return strConv + Chr(lCount)
        Catch ex As Exception
            CLN__STD.GestError(ex, Me, "", oApp2.InfoError, oApp2.ErrorLogFile, True)
            Return ""
        End Try
    End Function

End Class
