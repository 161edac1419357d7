' Shared globals and helper routines for the OpPreliminari preparation tool. The helpers keep a
' size-capped text log, test whether a folder can be written to, look up a property in the REGEDIT
' table (first for the machine, then for the user), detect the Windows version and process
' bitness, and drop a set of fixed tables. RpiConnection ties the routines together:
' EstraiTabREGEDIT reads through it, while each DropTable routine replaces it with a new
' connection and then closes and disposes it, so a lookup after a drop needs RpiConnection
' assigned again. Every routine logs through AggiungiLogFile to strFileLog. Most routines catch
' their own errors and show a message box or return a fixed value instead of throwing.
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.SqlClient

Module ModuloStandard
    Public DirReport As String = ""
    Public DirRpiServerFromClient As String = ""
    Public DirAgg As String = ""
    Public TipoInstallazione As String = ""
    Public Matricola As String = ""
    Public AltreOpzioni As String = ""
    Public PIva As String = ""
    Public Multkey As String = ""
    Public NomeLicenziatario As String = ""
    Public CittaLicenziatario As String = ""
    Public ItemAcquistati As String = ""
    Public MacroAcquistati As String = ""
    Public TipoKey As String = ""
    Public PWDataBaseStringConnection As String = ""
    Public StrJolly As String = ""
    ''' <summary>
    ''' Holds the most recent SQL text; each routine below overwrites it before logging and running
    ''' it, so its value only reflects the last call.
    ''' </summary>
    Public strSql As String = ""
    Public NomeDb As String = ""
    Public StrfileName As String = ""
    Public StrRecord As String = ""
    Public strRelKey As String = ""
    Public strKey As String = ""
    Public strModuli As String = ""
    Public strModuliExt As String = ""
    Public strModuliSup As String = ""
    Public strModuliSupExt As String = ""
    Public strModuliPtn As String = ""
    Public strModuliPtnExt As String = ""
    Public Parametro1 As String = ""
    Public Parametro2 As String = ""
    Public Parametro3 As String = ""
    Public UnitaCD As String = ""
    ''' <summary>
    ''' Path of the text log that every routine here writes to through AggiungiLogFile; if it is
    ''' empty or invalid, each write fails and shows a message box instead.
    ''' </summary>
    Public strFileLog As String = ""
    Public KeyPrcAdoConnect As String = ""
    Public ServerSQL As String = ""
    Public Pw As String = ""
    Public User As String = ""
    Public KeyPrcName As String = ""
    Public strF As String = ""
    ''' <summary>
    ''' Dataset, table and adapter for the machine-level query in EstraiTabREGEDIT; being
    ''' module-level, each call replaces the instances from the previous call.
    ''' </summary>
    Public DTS As DataSet
    Public DTT As DataTable
    Public MioAdapter As SqlDataAdapter
    Public Cmd As SqlCommand
    Public Risp As Integer
    ''' <summary>
    ''' Command, adapter, dataset and table for the per-user fallback query in EstraiTabREGEDIT,
    ''' created only when the machine-level query does not return exactly one row.
    ''' </summary>
    Public Cmd2 As SqlCommand
    Public MioAdapter2 As SqlDataAdapter
    Public DTS2 As DataSet
    Public DTT2 As DataTable
    Public Buffer As String = ""
    Public ReleaseMaior As String = ""
    Public ReleaseMinor As String = ""
    Public sSQLVersion As String
    ''' <summary>
    ''' Array of DBArray entries, each grouping a code, a name and a connection string.
    ''' </summary>
    Public ListaDB() As DBArray
    ''' <summary>
    ''' Shared SQL Server connection: EstraiTabREGEDIT queries through it, and every DropTable
    ''' routine replaces it with a connection built from its own argument.
    ''' </summary>
    Public RpiConnection As SqlConnection
    Public RpiConnectionAz As SqlConnection
    Public NumRec As Long
    Public FileLibero As Long
    Public nConta As Long
    ''' <summary>
    ''' EstraiTabREGEDIT writes its failure text here when the requested property is missing or
    ''' duplicated at both the machine and the user level.
    ''' </summary>
    Public Steps As String
    Public nFilelog As Long
    Public AzTrovata As Boolean
    ''' <summary>
    ''' Groups three strings per database entry; ListaDB is the array built from it.
    ''' </summary>
    Public Structure DBArray
        Dim CdDB As String
        Dim NameDB As String
        Dim StringaConn As String
    End Structure
    Public strSysDir As String = ""
    Public TipoProcessore As String = ""
    Public gbSQLVersion As String = ""
    Public strServer As String = ""
    Public strLogin As String = ""
    Public strPassword As String = ""
    Public strRisultato As String = ""
    Public SottoistanzaSQL As String = ""
    Public URLRegistroSQL3 As String = ""
    Public strPrcConnect As String = ""
    Public strDatabase As String = ""
    Public strPrcAdoConnect As String = ""
    Public strPrcAdoProvider As String = ""
    Public strPrcSubDataType As String = ""
    Public strPrcDir As String = ""
    Public strDir As String = ""
    Public strTSQL As String = ""
    Public PosizioneStringaServer As Integer
    Public PosizioneStringaUID As Integer
    Public PosizioneStringaDatabase As Integer
    Public PosizioneStringapwd As Integer
    Public PosizioneStringaAPP As Integer
    Public PosizioneStringaLANGUAGE As Integer
    Public PosizioneTrusted_connection As Integer
    Private bMacchina As Boolean
    Public bRetShell As Boolean
    Public lExitCode As Long
    Public NomeServerLatoClient As String = ""
    Public PrimoPunto As Integer
    Public SecondoPunto As Integer
    Public dRet As Double
    Public gbNetFrameworkInstalled As Boolean
    Public gbNetFramework35Installed As Boolean
    Public gbSQLEngineInstalled As Boolean
    Public gbMsiInstalled As Boolean
    Public SaltaInstSQL As Boolean
    Public strSql1 As String = ""
    Public sFileReg As String = ""
    Public ssMachineName As String = ""
    Public CartellaProgrammi As String = ""
    Public PosizioneSingolaBarra As Integer
    Public ret As Long
    Public lRet2 As Long
    Public lMaxLen As Long
    Public ReturnReg As Boolean
    Public nFileReg As Long
    Public bRetCreaFileReg As Boolean
    Public bIsAdmin As Boolean
    Public bSemaforoMsgBackup As Boolean
    Public Pausa
    Public CartellaInstSQL As String = ""
    ''' <summary>
    ''' In this file it is only read into the not-found message of EstraiTabREGEDIT.
    ''' </summary>
    Public ProfiloBus As String = ""
    Public StrProfiloRilevato As String = ""
    Public MyString As String = ""
    Public ParamBusAdminTools As String = ""
    Public PosizioneBarra As Long
    Public KeyNew As Boolean
    Public FlagStpRegRiep As String = ""
    Public bNewProfiloVNET As Boolean
    Public strAdoPrcName As String = ""
    Public strAdoPrcServerName As String = ""
    Public strAdoPrcUser As String = ""
    Public strAdoPrcPw As String = ""
    Public FreeFileTXT As Integer
    Public SemaforoAggRelaseDB As Boolean
    Public KeyRilasciTrovata As Boolean
    Public bAdoPrcTrustedConn As Boolean
    Private strMsg As String = ""
    ''' <summary>
    ''' Appends one line to the log file at strPathFile and creates the file if it does not exist.
    ''' Once the file exceeds 100000 bytes it is deleted before the write, so the log starts over
    ''' with this line instead of growing without limit. Any failure shows a message box and is not
    ''' rethrown, so logging never stops the caller.
    ''' </summary>
    Public Sub AggiungiLogFile(ByVal strPathFile As String, ByVal strMsg As String)
        Try
            Dim file As System.IO.FileInfo
            Dim Length As Long
            Dim str As StreamWriter
            ' Dir returns an empty string when the file does not exist, so the size check only
            ' runs on an existing log.
            If Dir(strPathFile) <> "" Then
                file = New System.IO.FileInfo(strPathFile)
                Length = file.Length
                ' The check happens before the append, so the file can grow slightly past 100000
                ' bytes by the last line written before it is reset.
                If Length > 100000 Then
                    Kill(strPathFile)
                End If
            End If
            ' Passing True opens the writer in append mode; the file is created if the deletion
            ' above removed it.
            str = New StreamWriter(strPathFile, True)
            str.WriteLine(strMsg)
            str.Flush()
            str.Close()
        Catch ex As Exception
            ' The message includes the log path so a wrong strFileLog can be seen on screen, since
            ' the log itself cannot be written.
            MessageBox.Show("Errore durante l'esecuzione del processo di preparazione ambiente OpPreliminari su funzione AggiungiLogFile (" & strPathFile & "), Errore: " & ex.Message & "", "Errore OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Checks that sPath is writable by creating, writing, closing and deleting a file named
    ''' TestFile.txt inside it. It returns True only when all of these steps succeed. sChiaveReg is
    ''' only quoted in the error message.
    ''' </summary>
    Public Function isTestPathTrue(ByVal sPath As String, ByVal sChiaveReg As String) As Boolean
        ' The function value starts at False, so the Catch path below, which has no Return, yields
        ' False.
        isTestPathTrue = False
        Dim str As StreamWriter
        Dim sNomeFileTest As String = ""
        Try
            sNomeFileTest = sPath & "\TestFile.txt"
            str = New StreamWriter(sNomeFileTest)
            str.WriteLine("Test Scrittura file")
            str.Flush()
            str.Close()
            ' The test file is removed straight away, so a successful check leaves the folder as
            ' it was; if deletion fails, the function still returns False even though the write
            ' worked.
            Kill(sNomeFileTest)
            isTestPathTrue = True
            Return isTestPathTrue
        Catch ex As Exception
            ' The message shows both the file tried and the registry key the path came from, to
            ' tell a wrong path apart from missing permissions.
            MessageBox.Show("Errore durante l'esecuzione del processo di preparazione ambiente OpPreliminari su funzione isTestPathTrue di verifica percorso di installazione Business (scrittura file di test verificato: " & sNomeFileTest & ", chiave di registro rilevata da registro Windows: " & sChiaveReg & " &), Errore: " & ex.Message & "", "Errore OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function
    ''' <summary>
    ''' Returns the trimmed re_valprop of the REGEDIT row for this computer, the software
    ''' 'Business', profile sProfilo, detail sActKey and property sNomProp. It first looks for the
    ''' machine-wide row (re_user = '*'). If that query does not return exactly one row, it repeats
    ''' the lookup with the current Windows user name. If the second query also does not return
    ''' exactly one row, it logs the problem, shows a message, sets Steps and returns an empty
    ''' string. RpiConnection must hold a usable connection before the call; SqlDataAdapter.Fill
    ''' opens a closed connection itself and closes it again afterwards.
    ''' </summary>
    Public Function EstraiTabREGEDIT(ByVal sProfilo As String, ByVal sActKey As String, ByVal sNomProp As String) As String
        Dim StrRitorno As String = ""
        Dim DR As DataRow   'dichiaro la mia variabile di tipo riga
        Dim DR2 As DataRow   'dichiaro la mia variabile di tipo riga
        Try
            fmOpPreliminari.StBar.Items("ToolStripStatusLabel").Text = "Estraggo dalla tabella REGEDIT il valore " & sNomProp & ", ATTENDERE !!!!!"   'Stampo il nome della funzione sulla statusbar(di OpPreliminari)
            fmOpPreliminari.Refresh()   'Applico il refresh della statusbar(di OpPreliminari)
            Application.DoEvents()   'Affido valgono le priorità ed i tempi del S.O. del computer
            ' Values are passed as parameters; only the fixed user marker '*' and the software
            ' name are literals in the text.
            strSql = "SELECT REGEDIT.re_pc, REGEDIT.re_user, REGEDIT.re_software, REGEDIT.re_profil, REGEDIT.re_detail, REGEDIT.re_nomprop, REGEDIT.re_valprop FROM REGEDIT WHERE (((REGEDIT.re_pc)=@pc) AND ((REGEDIT.re_user)='*') AND ((REGEDIT.re_software)='Business') AND ((REGEDIT.re_profil)=@profil) AND ((REGEDIT.re_detail)=@detail) AND ((REGEDIT.re_nomprop)=@nomprop))"
            AggiungiLogFile(strFileLog, Now & ": " & "Tentativo di estrazione dati dalla tabella REGEDIT, query eseguita: " & strSql)
            Cmd = New SqlCommand(strSql, RpiConnection)   'PREPARO IL COMANDO
            Cmd.CommandType = CommandType.Text   'Dico il tipo di comando
            ' The machine name is upper-cased, so the lookup relies on re_pc being stored in upper
            ' case.
            Cmd.Parameters.AddWithValue("@pc", UCase(My.Computer.Name))
            ' If() turns a Nothing argument into an empty string, so each parameter always carries
            ' a value.
            Cmd.Parameters.AddWithValue("@profil", If(sProfilo, ""))
            Cmd.Parameters.AddWithValue("@detail", If(sActKey, ""))
            Cmd.Parameters.AddWithValue("@nomprop", If(sNomProp, ""))
            MioAdapter = New SqlDataAdapter(Cmd)   'Associo l'adapter al comando
            DTS = New DataSet   'alloco un nuovo dataset
            DTT = New DataTable("MiaTabellaDB")   'alloco un nuovo datatable
            DTS.Tables.Add(DTT)   'Aggiungo la tabella dentro al dataset
            MioAdapter.Fill(DTT)   'Riempio la tabella dall'adapter
            ' Both zero rows and more than one row fall through to the per-user query, so a
            ' duplicated machine-wide property is treated the same as a missing one.
            If DTT.Rows.Count = 1 Then 'Per ogni riga nella datatable, mi estrae il valore che mi interessa e mi fa terminare il ciclo for
                For Each DR In DTT.Rows
                    ' The loop runs exactly once here. A DBNull in re_valprop cannot be converted
                    ' to a string, so it ends up in the Catch block and the function returns an
                    ' empty string.
                    StrRitorno = Trim(DR("re_valprop"))
                    AggiungiLogFile(strFileLog, Now & ":  " & "Rintracciato valore: " & StrRitorno)
                Next
            Else
                ' Per-user fallback: same filters, but re_user must equal Environment.UserName
                ' instead of '*'.
                fmOpPreliminari.StBar.Items("ToolStripStatusLabel").Text = "Estraggo dalla tabella REGEDIT per UTENTE il valore " & sNomProp & ", ATTENDERE !!!!!"   'Stampo il nome della funzione sulla statusbar(di OpPreliminari)
                fmOpPreliminari.Refresh()   'Applico il refresh della statusbar(di OpPreliminari)
                Application.DoEvents()   'Affido valgono le priorità ed i tempi del S.O. del computer
                strSql = "SELECT REGEDIT.re_pc, REGEDIT.re_user, REGEDIT.re_software, REGEDIT.re_profil, REGEDIT.re_detail, REGEDIT.re_nomprop, REGEDIT.re_valprop FROM REGEDIT WHERE (((REGEDIT.re_pc)=@pc) AND ((REGEDIT.re_user)=@user) AND ((REGEDIT.re_software)='Business') AND ((REGEDIT.re_profil)=@profil) AND ((REGEDIT.re_detail)=@detail) AND ((REGEDIT.re_nomprop)=@nomprop))"
                AggiungiLogFile(strFileLog, "Estraggo dalla tabella REGEDIT per UTENTE lanciando la Query: " & strSql)
                Cmd2 = New SqlCommand(strSql, RpiConnection)   'PREPARO IL COMANDO
                Cmd2.CommandType = CommandType.Text   'Dico il tipo di comando
                Cmd2.Parameters.AddWithValue("@pc", UCase(My.Computer.Name))
                ' Environment.UserName is the account name without the domain, so rows keyed with
                ' a domain-qualified name would not match.
                Cmd2.Parameters.AddWithValue("@user", Environment.UserName)
                Cmd2.Parameters.AddWithValue("@profil", If(sProfilo, ""))
                Cmd2.Parameters.AddWithValue("@detail", If(sActKey, ""))
                Cmd2.Parameters.AddWithValue("@nomprop", If(sNomProp, ""))
                MioAdapter2 = New SqlDataAdapter(Cmd2)   'Associo l'adapter al comando
                DTS2 = New DataSet   'alloco un nuovo dataset
                DTT2 = New DataTable("MiaTabellaDB2")   'alloco un nuovo datatable
                DTS2.Tables.Add(DTT2)   'Aggiungo la tabella dentro al dataset
                MioAdapter2.Fill(DTT2)   'Riempio la tabella dall'adapter
                ' As with the machine query, only a single matching row is accepted; for example,
                ' two rows for the same user and property give an empty result.
                If DTT2.Rows.Count = 1 Then 'Per ogni riga nella datatable, mi estrae il valore che mi interessa e mi fa terminare il ciclo for
                    For Each DR2 In DTT2.Rows
                        StrRitorno = Trim(DR2("re_valprop"))
                        AggiungiLogFile(strFileLog, Now & " :  " & "Rintracciato valore: " & StrRitorno)
                    Next
                Else
                    ' Failure is reported in the log and on screen, but no exception is raised;
                    ' the caller only sees the empty return value and the Steps text.
                    AggiungiLogFile(strFileLog, Now & " :  " & "Valore " & sNomProp & " non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure (Profilo " & ProfiloBus & ") ne per MACCHINA ne per UTENTE, contattare assistenza tecnica DORLEZO.")
                    MessageBox.Show("Valore " & sNomProp & " non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure (Profilo " & ProfiloBus & "), ne per MACCHINA ne per UTENTE, contattare assistenza tecnica DORLEZO, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' Steps and the status bar both receive the same failure text, so the form
                    ' shows why the step stopped.
                    Steps = "Emerso problema, verificare e ritentare."   'Passo non eseguito perchè in errore
                    fmOpPreliminari.StBar.Items("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    fmOpPreliminari.StBar.Refresh()
                End If
                MioAdapter2.Dispose()   'Rilascio l'ADAPTER 
                MioAdapter2 = Nothing   'Rilascio l'ADAPTER
                Cmd2.Dispose()   'Rilascio il COMANDO
                Cmd2 = Nothing   'Rilascio il COMANDO
                DTT2.Clear()   'Pulisco la tabella
                DTT2.Dispose()   'Rilascio la tabella
                DTS2.Clear()   'Pulisco la tabella
                DTS2.Dispose()   'Rilascio la tabella
            End If
            ' The machine-level objects are released on every path that reaches here, whether or
            ' not the fallback ran; the shared RpiConnection itself is left as it was.
            MioAdapter.Dispose()   'Rilascio l'ADAPTER 
            Cmd.Dispose()   'Rilascio il COMANDO
            DTT.Clear()   'Pulisco la tabella
            DTT.Dispose()   'Rilascio la tabella
            DTS.Clear()   'Pulisco la tabella
            DTS.Dispose()   'Rilascio la tabella

            ' StrRitorno is still an empty string when neither query matched exactly one row.
            Return StrRitorno   'lo ritorno al chiamante

        Catch ex As Exception
            MessageBox.Show("Errore durante l'esecuzione del processo di preparazione ambiente OpPreliminari su funzione EstraiTabREGEDIT, Errore: " & ex.Message & "", "Errore OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Reached only after the Catch block, returning whatever value had been set before the
        ' exception, usually an empty string.
        Return StrRitorno

    End Function
    ''' <summary>
    ''' Returns a readable name for the running Windows version. It reads the major and minor
    ''' numbers out of the text of Environment.OSVersion.ToString() and matches "major.minor"
    ''' against a fixed table. Unknown pairs return a "not recognized" text that includes the raw
    ''' version string, and any parsing error returns an error text, so the result is always a
    ''' descriptive string and never Nothing.
    ''' </summary>
    Public Function Return_SO() As String
        Dim LdSO As String = ""
        Dim major As Integer
        Dim build As Integer
        Dim revision As Integer
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Sono dentro alla funzione Return_SO, sistema operativo rilevato: " & Environment.OSVersion.ToString())
            Dim SOInUso As String = "" 'Piattaforma SO
            Dim SOvers As String = ""  'Versione SO
            Dim MajSOvers As String = "" 'Versione maggiore del SO
            Dim MinSOvers As String = "" 'Versione minore del SO
            Dim EdizioneSO As String = "" 'Edizione del SO
            '----------- Valori x Windows 7         -------SOvers.MajSOvers----------
            '                                          *****6.1******
            '----------- Valori x Windows Vista     -------SOvers.MajSOvers----------
            '                                          *****6.0******
            '----------- Valori x Windows XP-xp64    -------SOvers.MajSOvers----------
            '                                          *****5.2******
            '----------- Valori x Windows 2003 x64   -------SOvers.MajSOvers----------
            '                                          *****5.2******
            '----------- Valori x Windows 2003 x86   -------SOvers.MajSOvers----------
            '                                          *****5.1******

            '----------- Valori x Windows 2008 x86   -------SOvers.MajSOvers----------
            '                                          *****6.0******

            '----------- Valori x Windows 2008R2 x86   -------SOvers.MajSOvers----------
            '                                          *****6.1******
            '----------- Valori x Windows 8 x86   -------SOvers.MajSOvers----------
            '                                          *****6.2******
            '----------- Valori x Windows 8.1 x86   -------SOvers.MajSOvers----------
            '                                          *****6.3******
            '----------- Valori x Windows 10 x86   -------SOvers.MajSOvers----------
            '                                          *****10.0******

            SOvers = Environment.OSVersion.ToString() 'Tramite l'oggetto OSVersion del pool ENVIRONMENT ( ambiente di lavoro dell'SO )
            'determino la versione del SO (in OpPreliminari.vb) e la piatta|forma di lavoro; attraverso l'oggetto "Environment" è possibile determinare
            'definire varie proprietà della macchina tra cui anche il sistema operativo. Ovviamente l'utilizzatore di questa proprietà dovrebbe
            'avere l'accortezza di testare questa proprietà prima di lanciare codice che richiame API non supportate da tutte le versioni
            ' di windows. 
            'In Windows Xp la versione di SOvers è, nella proprietà OSVersion, la seguente:
            '                      Microsoft Windows NT 5.1.2600 Service Pack 2
            'Microsoft Windows NT identifica la Piattaforma di lavoro
            '5.1 è la versione maggiore di SOvers (Major version)
            '2600 è la versione minore di SOvers (Minor version)
            'servicePack 2: indica la versione superiore (Major version) di SO
            'Tale corrispondenze valgono anche con Windows Vista al momento della stesura di queste note .NET

            'Individuo la Piattaforma del SO
            SOInUso = ""
            build = 0
            ' 21 is the length of the fixed prefix "Microsoft Windows NT " that precedes the
            ' version number, so the major number starts at position 22.
            major = 21
            ' build holds the position of the first dot, not a build number; for "Microsoft
            ' Windows NT 6.1.7601 Service Pack 1" it is 23.
            build = InStr(SOvers, ".")
            ' revision becomes the absolute position of the second dot: Mid from 24 gives "1.7601
            ' ...", where the dot is at offset 2, so 23 + 2 = 25. Without a second dot the offset
            ' is 0, the length computed for MinSOvers becomes -1, Mid throws, and the Catch
            ' returns the error text.
            revision = InStr(Mid(SOvers, build + 1), ".")
            revision = build + revision
            ' Takes the characters between the prefix and the first dot: Mid(SOvers, 22, 23 - 1 -
            ' 21) = "6". For "10.0.19045.0" the first dot is at 24, which gives a length of 2 and
            ' the value "10".
            MajSOvers = Trim(Mid(SOvers, major + 1, build - 1 - major))
            ' Takes the characters between the two dots: Mid(SOvers, 24, 25 - 1 - 23) = "1", so
            ' the pair compared below is "6.1".
            MinSOvers = Trim(Mid(SOvers, build + 1, revision - 1 - build))
            'Recupero, per confronto le prime due lettere di Edizione
            EdizioneSO = Trim(Mid(SOvers, revision + 1))
            'estraggo l'informazione dell'edizione dell'SO

            'INDIVIDUO LA VERSIONE DEL SO IN USO
            '----------- Valori x Windows 7         -------SOvers.MajSOvers----------
            '                                          *****6.1******
            '----------- Valori x Windows Vista     -------SOvers.MajSOvers----------
            '                                          *****6.0******
            '----------- Valori x Windows XP-xp64    -------SOvers.MajSOvers----------
            '                                          *****5.2******
            '----------- Valori x Windows 2003 x64   -------SOvers.MajSOvers----------
            '                                          *****5.2******
            '----------- Valori x Windows 2003 x86   -------SOvers.MajSOvers----------
            '                                          *****5.1******

            '----------- Valori x Windows 2008 x86   -------SOvers.MajSOvers----------
            '                                          *****6.0******

            '----------- Valori x Windows 2008R2 x86   -------SOvers.MajSOvers----------
            '                                          *****6.1******
            '----------- Valori x Windows 8 x86   -------SOvers.MajSOvers----------
            '                                          *****6.2******
            '----------- Valori x Windows 8.1 x86   -------SOvers.MajSOvers----------
            '                                          *****6.3******
            '----------- Valori x Windows 10 x86   -------SOvers.MajSOvers----------
            '                                          *****10.0******
            If (MajSOvers & "." & MinSOvers) = "5.1" Then
                SOInUso = "Microsoft Windows XP"
            ElseIf (MajSOvers & "." & MinSOvers) = "5.2" Then
                SOInUso = "Microsoft Windows 2003 Server o XP 64 Bit"
            ElseIf (MajSOvers & "." & MinSOvers) = "6.0" Then
                SOInUso = "Microsoft Windows Vista o 2008 Server"
            ElseIf (MajSOvers & "." & MinSOvers) = "6.1" Then
                SOInUso = "Microsoft Windows 7 o 2008R2 Server"
            ElseIf (MajSOvers & "." & MinSOvers) = "6.2" Then
                SOInUso = "Microsoft Windows 8/10 o 2012/2016 Server"
            ElseIf (MajSOvers & "." & MinSOvers) = "6.3" Then
                SOInUso = "Microsoft Windows 8.1/10 o 2012/2016 Server"
            ElseIf (MajSOvers & "." & MinSOvers) = "10.0" Then
                SOInUso = "Microsoft Windows 10.0 o 2016 Server"
            Else
                'SO non standard o non previsto
                SOInUso = "Sistema operativo in uso non riconosciuto: " & Environment.OSVersion.ToString()
            End If

            'Scrivo l'informazione su LdSO e la uso per gestire l'interfaccia con il giusto SO Win XP o Vista o ecc.
            LdSO = SOInUso
            ' The label is matched on the major and minor numbers only, so different editions and
            ' server releases that share a pair, for example 6.1, get the same combined label.
            Return LdSO
        Catch ex As Exception
            ' Errors are returned as text rather than raised, so callers that display the result
            ' show the error message in place of a version name.
            Return "Emerso Errore, impossibile identificare il Sistema Operativo attualmente utilizzato: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reports whether the current process runs as 64-bit, based on pointer size: 4 bytes means
    ''' 32-bit. A 32-bit process on a 64-bit Windows therefore gets False.
    ''' </summary>
    Public Function IsWin64Bit() As Boolean
        Dim bits As Integer = 0
        bits = IntPtr.Size
        ' Any size other than 4, which in practice is 8, is treated as 64-bit.
        If bits = 4 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Opens a new connection from StringaConnessione, runs DROP TABLE HHSCUDO1 and closes the
    ''' connection. The Catch also sets the result to True, so a failed drop, for example because
    ''' the table does not exist, gives the same result as a successful one. The caller therefore
    ''' cannot use the return value to tell whether the table was removed. The other DropTable
    ''' routines below follow the same steps for their own fixed table.
    ''' </summary>
    Public Function DropTableHHSCUDO1(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            ' This overwrites the shared RpiConnection, so any connection EstraiTabREGEDIT was
            ' using is replaced and, at the end of this routine, left closed and disposed.
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            strSql = "DROP TABLE HHSCUDO1"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            ' CommandTimeout is in seconds, so the drop may wait up to 1000 seconds, for example
            ' on locks, before failing into the Catch.
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHSCUDO1 = True
            Exit Function
        Catch ex As Exception
            ' Errors are neither logged nor shown here; only the log line written before the query
            ' records that the drop was attempted.
            DropTableHHSCUDO1 = True
            Exit Function
        Finally
            ' The Finally block runs after both the Exit Function on success and the one in the
            ' Catch, so the connection is closed on both paths.
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as DropTableHHSCUDO1 for table HHSCUDO2, with the same True result whether the
    ''' drop succeeds or fails.
    ''' </summary>
    Public Function DropTableHHSCUDO2(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            ' Replaces the shared RpiConnection with a new connection built from the argument.
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            strSql = "DROP TABLE HHSCUDO2"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHSCUDO2 = True
            Exit Function
        Catch ex As Exception
            ' A failed drop here also returns True, so the result does not show whether HHSCUDO2
            ' existed.
            DropTableHHSCUDO2 = True
            Exit Function
        Finally
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as DropTableHHSCUDO1 for table HHSCUDO3; the result is True on success and on
    ''' a caught failure.
    ''' </summary>
    Public Function DropTableHHSCUDO3(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            strSql = "DROP TABLE HHSCUDO3"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            ' Up to 1000 seconds are allowed before the drop times out into the Catch.
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHSCUDO3 = True
            Exit Function
        Catch ex As Exception
            DropTableHHSCUDO3 = True
            Exit Function
        Finally
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as DropTableHHSCUDO1 for table HHSCUDO4; the result is True on success and on
    ''' a caught failure.
    ''' </summary>
    Public Function DropTableHHSCUDO4(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            strSql = "DROP TABLE HHSCUDO4"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHSCUDO4 = True
            Exit Function
        Catch ex As Exception
            DropTableHHSCUDO4 = True
            Exit Function
        Finally
            ' Runs on both exit paths, leaving the shared RpiConnection closed and disposed.
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as DropTableHHSCUDO1 for table HHMBASE; the result is True on success and on a
    ''' caught failure.
    ''' </summary>
    Public Function DropTableHHMBASE(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            ' The table name is a fixed literal, so no caller input reaches the SQL text.
            strSql = "DROP TABLE HHMBASE"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHMBASE = True
            Exit Function
        Catch ex As Exception
            DropTableHHMBASE = True
            Exit Function
        Finally
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as DropTableHHSCUDO1 for table HHMCLIFOR; the result is True on success and on
    ''' a caught failure.
    ''' </summary>
    Public Function DropTableHHMCLIFOR(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            strSql = "DROP TABLE HHMCLIFOR"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHMCLIFOR = True
            Exit Function
        Catch ex As Exception
            ' A missing HHMCLIFOR table raises an error that is handled here and reported as True.
            DropTableHHMCLIFOR = True
            Exit Function
        Finally
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as DropTableHHSCUDO1 for table HHMIVA; the result is True on success and on a
    ''' caught failure.
    ''' </summary>
    Public Function DropTableHHMIVA(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            strSql = "DROP TABLE HHMIVA"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            ' The same 1000-second limit as the other drops applies here.
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHMIVA = True
            Exit Function
        Catch ex As Exception
            DropTableHHMIVA = True
            Exit Function
        Finally
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as DropTableHHSCUDO1 for table HHMOPER; the result is True on success and on a
    ''' caught failure.
    ''' </summary>
    Public Function DropTableHHMOPER(ByVal StringaConnessione As String) As Boolean
        Try
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Sono dentro alla funzione DropTable")
            RpiConnection = New SqlConnection(StringaConnessione)
            RpiConnection.Open()

            strSql = "DROP TABLE HHMOPER"
            AggiungiLogFile(strFileLog, Now & ": " & "Passaggio 8, Query Transact SQL lanciata: " & strSql)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(strSql, RpiConnection)
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RpiConnection.Close()
            RpiConnection.Dispose()
            DropTableHHMOPER = True
            Exit Function
        Catch ex As Exception
            ' As in the other drops, the error is not logged, so only the attempt line in
            ' strFileLog shows this step ran.
            DropTableHHMOPER = True
            Exit Function
        Finally
            RpiConnection.Close()
            RpiConnection.Dispose()
        End Try

    End Function
End Module
