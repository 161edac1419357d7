Imports System.IO
Imports System.Xml

Partial Public Class fmOpPreliminari
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Click handler that drives the whole update preparation on the UI thread: fresh-install
    ''' shortcut, profile parsing, checks on running programs and on SQL Server and Windows
    ''' versions, REGEDIT and release-file reads, backups, customisations, key file and finally
    ''' setup. State passes between steps through ModuloStandard. DoEvents after each status update
    ''' lets the status bar repaint during long blocking work.
    ''' </summary>
    Private Sub cmdProcedi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcedi.Click

        ' The reader variable is reused. It first reads the profile CFG and, in step 6, the local
        ' copy of Rivend.key. Neither reader is closed in Finally, so each use closes its own
        ' reader right after reading.
        Dim OpenFLConf As System.IO.StreamReader = Nothing 'leggo il file delle chiavi di attivazione 
        Dim OpenFLSetup As System.IO.StreamReader = Nothing
        Dim Fileprofilo As System.IO.FileInfo
        Dim drprofilo As System.IO.DirectoryInfo
        Dim afiprofilo() As System.IO.FileInfo
        Dim myAry() As System.IO.FileInfo
        Dim di As System.IO.DirectoryInfo
        Dim tw As System.IO.StreamWriter
        ' Setup exit codes are held as Long although Process.ExitCode is an Integer, so the value
        ' widens without change. exitCodevb serves the fresh-install branch and exitcode serves
        ' the update setup in step 11.
        Dim exitCodevb As Long
        Dim myprocess As System.Diagnostics.Process
        Dim sFileBackup As String
        Dim Sourcefile As String
        Dim sDirBackup As String
        Dim RetNonQue As Integer
        Dim sFileBusSetup As String
        Dim strRiga As String
        Dim strRiga2 As String
        Dim sDirProfilo As String
        Dim sDirReport As String
        Dim sDirScript As String
        Dim sBusnameprogramma As String
        Dim sVersioneRilevata As String
        Dim sVersioneNuova As String
        Dim exitcode As Long
        Dim myargs As String

        ' Strings start as empty text because several later checks test for "" rather than
        ' Nothing. Sourcefile and sFileBusSetup in particular are assigned only when a directory
        ' scan finds a match, so whether they are still empty decides whether the run aborts
        ' before setup.
        strRiga = ""
        sBusnameprogramma = ""
        sDirProfilo = ""
        sDirBackup = ""
        sFileBackup = ""
        tw = Nothing
        Dim myargsSetup As String = ""
        myargs = ""
        ' The XML document is created on every click but loaded only when the release file is
        ' found on the media. On every other path it is never used.
        Dim xmlRilasci As XmlDocument = New XmlDocument()
        sVersioneRilevata = ""
        Sourcefile = ""
        sFileBusSetup = ""
        strRiga2 = ""
        ' The Process object created here is replaced by the one Process.Start returns before any
        ' member is read. Only the object of the started setup is waited on and queried for its
        ' exit code.
        myprocess = New System.Diagnostics.Process
        sDirScript = ""
        sDirReport = ""
        ' The target major version. It names Report23.exe and BusinessV23.key and is compared
        ' with rel_maior in the RELEASE table, so the media files must carry the same number.
        sVersioneNuova = "23"

        ' Every step inside the Try runs on the UI thread, and nothing is undone on failure.
        ' Backups already written, folders renamed or deleted and files already copied stay as
        ' they are when a later step throws into the Catch block.
        Try

            '***************************************************
            If Trim(ComboProfili.Text) = "" Then

                ' Trim makes a combo holding only spaces count as empty. The exact-text
                ' comparisons further down use the untrimmed text, so a leading or trailing space
                ' stops those special entries from matching and sends the text to the profile
                ' parsing instead.
                MessageBox.Show("ATTENZIONE!!!!, nessun Profilo di installazione o funzionalità selezionato su casella di testo, selezionare un idoneo profilo e rilanciare il processo.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                ' The status label is fetched from the strip by its Name key on every update.
                ' Items.Item returns Nothing for an unknown key, so renaming that item in the
                ' designer breaks each of these assignments with a NullReferenceException.
                StBar.Items.Item("ToolStripStatusLabel").Text = "Processo abortito"
                StBar.Refresh()
                ' Refresh repaints the strip at once, and DoEvents then drains pending window
                ' messages. This keeps the form painted while a message box or a long blocking
                ' call follows.
                System.Windows.Forms.Application.DoEvents()

                ' This return happens before the wait cursor is set and before any file or
                ' database is touched. Finally still runs and resets the cursor to the arrow.
                Exit Sub

            End If

            ' Only this exact text triggers a new installation with fixed paths. That branch
            ' returns without reading any profile.
            If ComboProfili.Text = "(Installazione Business Cube EX-Novo [*])" Then

                ' Cutting the last 8 characters off the startup path reaches the media root and
                ' keeps its trailing backslash. Started from D:\OpPrelim (11 characters), the
                ' result is D:\, and "Business" is appended without a separator. A startup path
                ' shorter than 8 characters makes the Mid length negative and ends in the Catch
                ' block.
                If Dir(Trim(Mid(Application.StartupPath, 1, Len(Application.StartupPath) - 8)), FileAttribute.Directory) <> "" Then

                    ' The Dir test above checks only the media root, not the subfolder appended
                    ' here. If that subfolder is missing, GetFiles throws
                    ' DirectoryNotFoundException and the run ends in the Catch block rather than
                    ' at the message in the Else branch.
                    di = New System.IO.DirectoryInfo(Trim(Mid(Application.StartupPath, 1, Len(Application.StartupPath) - 8)) & "Business")
                    ' GetFiles returns only the top-level files of that folder, and their order is
                    ' not guaranteed. Which of several matching setups wins therefore depends on
                    ' the file system.
                    myAry = di.GetFiles()


                    For Each Fileprofilo In myAry

                        ' The name must start with BUSCUBE and end with SETUP.EXE, compared in
                        ' upper case. If several files match, the last one returned by GetFiles is
                        ' used.
                        If UCase(Mid(Fileprofilo.Name, 1, 7)) = "BUSCUBE" And UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 9)) = "SETUP.EXE" Then

                            ' The media root is recomputed from StartupPath each time instead of
                            ' being kept in a variable. Any change to the 8-character cut must be
                            ' repeated in every such expression, including the later UnitaCD
                            ' assignment.
                            Sourcefile = Trim(Mid(Application.StartupPath, 1, Len(Application.StartupPath) - 8)) & "Business\" & Fileprofilo.Name

                        End If

                    Next Fileprofilo

                    ' An empty Sourcefile means the scan found no matching setup file. Only a
                    ' message is shown here. Control then falls through to the concluded status
                    ' and the Exit Sub below, so nothing is started.
                    If Sourcefile = "" Then

                        MsgBox("ATTENZIONE!!!, Setup di Business non rintracciato su cartella di installazione", vbCritical)

                    Else

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Avvio Setup Business in corso"
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        ' Steps is set before the blocking launch. If Process.Start throws, for
                        ' example because the file cannot be run, the Catch block then names this
                        ' phase.
                        ModuloStandard.Steps = "Avvio Setup Business in cors"

                        ' The wait cursor applies to this form only. Finally sets it back to the
                        ' arrow on every exit path, including the early returns after the
                        ' exit-code prompts.
                        Cursor = System.Windows.Forms.Cursors.WaitCursor
                        System.Windows.Forms.Application.DoEvents()

                        ' The directories are wrapped in Chr(34) so the setup reads each path as
                        ' one argument. WaitForExit blocks the UI thread until setup ends.
                        myprocess = System.Diagnostics.Process.Start(Sourcefile, "/APPROVALICENZA /MODALITAINSTALLAZIONE=PREDEFINITA /INSTALLA /SERVER /SQLTRUSTED /INSTALLASQL2014 /APPDIR=" & Chr(34) & "C:\Nortalia" & Chr(34) & " /DATADIR=" & Chr(34) & "C:\Nortalia" & Chr(34) & " /RPTDIR=" & Chr(34) & "C:\Nortalia\Rpt" & Chr(34) & " /OFFICEDIR=" & Chr(34) & "C:\Nortalia\Office" & Chr(34) & " /AGGDIR=" & Chr(34) & "C:\Nortalia\Agg" & Chr(34))
                        ' WaitForInputIdle waits until the setup's message loop is idle. It throws
                        ' InvalidOperationException when the process has no graphical interface,
                        ' so the setup must show a window or the run ends in the Catch block.
                        ' WaitForExit then blocks with no timeout.
                        myprocess.WaitForInputIdle()
                        myprocess.WaitForExit()

                        ' ExitCode may be read only after the process has exited, which the
                        ' preceding WaitForExit guarantees. Reading it earlier would throw
                        ' InvalidOperationException.
                        exitCodevb = myprocess.ExitCode()

                        ' Codes 1 to 8 fall into three messages; 0 and any other code pass without
                        ' a prompt. Button1 is Yes, so pressing Enter continues past the error.
                        If exitCodevb = 1 Then

                            StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                            StBar.Refresh()
                            System.Windows.Forms.Application.DoEvents()

                            ' Answering No ends the run and leaves the form open. Yes carries on
                            ' to the optional update-package prompt, exactly as a zero exit code
                            ' would.
                            If MessageBox.Show("ATTENZIONE!!!!, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitCodevb & " (l'installazione è stata interrotta nella fase iniziale, consultare il file di log dove sono indicate le cause), contattare assistenza tecnica DORLEZO, vuoi comunque continuare l'elaborazione (sconsigliato) ignorando l'anomalia?." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                                Exit Sub

                            End If

                        ElseIf exitCodevb = 2 Or exitCodevb = 5 Then

                            StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                            StBar.Refresh()
                            System.Windows.Forms.Application.DoEvents()

                            ' Codes 2 and 5 share this text. The code itself is embedded in the
                            ' message, so the user can report which of the two was returned.
                            If MessageBox.Show("ATTENZIONE!!!!, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitCodevb & " (l'operatore ha interrotto l'installazione, premendo il pulsante Annulla o Termina), contattare assistenza tecnica DORLEZO, vuoi comunque continuare l'elaborazione (sconsigliato) ignorando l'anomalia?." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                                Exit Sub

                            End If

                        ElseIf exitCodevb = 3 Or exitCodevb = 4 Or exitCodevb = 6 Or exitCodevb = 7 Or exitCodevb = 8 Then

                            StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                            StBar.Refresh()
                            System.Windows.Forms.Application.DoEvents()

                            ' Codes 3, 4, 6, 7 and 8 share the internal-error text. For instance,
                            ' a setup returning 7 shows this prompt with 7 quoted in the message.
                            If MessageBox.Show("ATTENZIONE!!!!, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitCodevb & " (l'installazione è stata interrotta per un errore interno, consultare il file di log dove sono indicate le cause), contattare assistenza tecnica DORLEZO, vuoi comunque continuare l'elaborazione (sconsigliato) ignorando l'anomalia?." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                                Exit Sub

                            End If

                        End If

                        ' The package prompt appears whatever the exit code was, once the user
                        ' chose to continue.
                        If MessageBox.Show("Vuoi procedere con il caricamento aggiornamenti ulteriori ? (Pacchetto Aggironamenti.exe)", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then

                            ' The status and Steps are updated before the file check, so a failure
                            ' while starting the package is reported under this phase.
                            StBar.Items.Item("ToolStripStatusLabel").Text = "Lancio Pachetto Aggiornamenti.exe."
                            StBar.Refresh()
                            System.Windows.Forms.Application.DoEvents()

                            ModuloStandard.Steps = "Lancio Pachetto Aggiornamenti.exe."

                            ' File.Exists also returns False when the path is malformed or cannot
                            ' be accessed. Any of those cases is reported as a missing package and
                            ' ends the run.
                            If System.IO.File.Exists(Trim(Mid(Application.StartupPath, 1, Len(Application.StartupPath) - 8)) & "AGG\Aggiornamenti.exe") = False Then

                                MsgBox("ATTENZIONE!!!!, File Aggiornamenti.exe non rilevato su supporto di installazione, contattare assistenza tecnica DORLEZO, processo abortito", vbCritical, "Processo Abortito")

                                StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                                StBar.Refresh()
                                System.Windows.Forms.Application.DoEvents()

                                ' Leaving here skips the final completion message, while Finally
                                ' still resets the cursor.
                                Exit Sub

                            End If

                            ' Each switch value is wrapped in Chr(34) so the package receives it
                            ' as one argument even if it contains spaces. The switches are
                            ' separated by single spaces.
                            myargs = "/UTENTEAMMINISTRATORE=" & Chr(34) & "nts" & Chr(34) & " /PASSWORDAMMINISTRATORE=" & Chr(34) & "ADMIN_PASSWORD_PLACEHOLDER" & Chr(34)

                            ' Shell waits with no timeout (-1) until Aggiornamenti.exe exits. Its
                            ' exit code is not read and the value Shell returns is discarded.
                            Shell(Chr(34) & Trim(Mid(Application.StartupPath, 1, Len(Application.StartupPath) - 8)) & "AGG\Aggiornamenti.exe" & Chr(34) & " " & myargs, AppWinStyle.MaximizedFocus, True, -1)

                        End If

                        ' This completion message appears whether or not the package was run, as
                        ' long as a setup file was found and the exit-code prompts were passed.
                        MsgBox("Esecuzione ultimata", vbInformation, "Elaborazione Ultimata")

                    End If

                    ' These lines run both after a completed launch and after the not-found
                    ' message, so the status reads as concluded in either case.
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Processo concluso"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    ' Exit Sub inside Try still runs Finally, so the wait cursor is restored.
                    Exit Sub

                Else

                    ' This branch is reached only when Dir reports the media root itself as
                    ' missing, returning an empty string.
                    MsgBox("ATTENZIONE!!!, Cartella ..\Business conentenente il Setup non rilevata sul supporto di installazione, contattare assistenza tecnica Nortalia, processo abortito", vbCritical)
                    Exit Sub


                End If

            End If
            '----------------------------

            Dim IniGraffa As Integer
            Dim FineMeno As Integer
            Dim IniParent As Integer
            ' The combo text is expected as "profile [..] {folder}". The profile is the text
            ' before the first "[". The folder is everything after "{" except the final character.
            ' Example: "P [a] {C:\X}" is 12 characters with "{" at 7, so Mid(text, 8, 11 - 7) =
            ' "C:\X" and the profile is "P". Without a "[", the Mid length becomes -1 and the
            ' Catch block aborts.
            FineMeno = Len(ComboProfili.Text) - 1
            ' InStr returns the 1-based position of the first match, or 0 when the character is
            ' absent. Binary comparison means only the exact character counts.
            IniGraffa = InStr(ComboProfili.Text, "{", CompareMethod.Binary)
            IniParent = InStr(ComboProfili.Text, "[", CompareMethod.Binary)

            ' This parsing also runs for the manual-selection entry, which has a "[" but no "{".
            ' The values it produces are replaced below, but the "[" is still needed to
            ' get past this line.
            ModuloStandard.ProfiloBus = Trim(Mid(ComboProfili.Text, 1, IniParent - 1))
            ' When "{" is missing, IniGraffa is 0 and Mid starts at 1. sDirScript then becomes the
            ' whole text minus its last character instead of an empty string. For the manual entry
            ' that value is discarded when the dialog result replaces it below.
            sDirScript = Trim(Mid(ComboProfili.Text, IniGraffa + 1, FineMeno - IniGraffa))

            '****************************************************************
            If ComboProfili.Text = "(Selezione manuale file di configurazione profilo [*.CFG])" Then

                ' The dialog settings are reapplied on each click, so earlier changes to the
                ' shared component do not carry over. The filter offers only *.CFG names.
                OpenFileDialog.DefaultExt = "CFG"
                OpenFileDialog.Filter = "Programma Cobian Backup Eseguibile (*.CFG) |*.CFG"
                ' The starting folder is the Program Files path of the current process. For a
                ' 32-bit process on 64-bit Windows, that is the x86 folder.
                OpenFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                ' With CheckFileExists off, a typed name that does not exist is accepted;
                ' the File.Exists check on the CFG then takes the missing-file branch.
                OpenFileDialog.CheckFileExists = False
                ' With CheckPathExists also off, even a typed folder that does not exist is
                ' accepted. No validation of the chosen path happens inside the dialog.
                OpenFileDialog.CheckPathExists = False
                OpenFileDialog.Title = "Selezionare un corretto file *.CFG"
                OpenFileDialog.ShowDialog()

                ' Only an empty FileName stops the run; the DialogResult of ShowDialog is not
                ' examined.
                If OpenFileDialog.FileName = "" Then

                    MessageBox.Show("Digitare un file CFG idoneo, Elaboraizone interrotta!!!!", "Attenzione!!!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub

                End If

                ' The folder is the full path minus the file name and keeps its trailing
                ' backslash, which is removed later. The profile name drops the last 4 characters,
                ' assuming a ".CFG" extension. Example: C:\App\PROF1.CFG gives C:\App\ and PROF1.
                sDirScript = Mid(OpenFileDialog.FileName, 1, Len(OpenFileDialog.FileName) - Len(OpenFileDialog.SafeFileName))
                ' A length of Len - 4 needs a name of at least 4 characters. A shorter name gives
                ' a negative length, Mid throws ArgumentException and the Catch block reports it.
                ' Unlike the profile taken from the combo text, this name is not trimmed.
                ModuloStandard.ProfiloBus = Mid(OpenFileDialog.SafeFileName, 1, Len(OpenFileDialog.SafeFileName) - 4)

            End If

            '*********************************************

            Dim bBusNetAttivo As Boolean
            ' The flag collects the result of all eleven name checks below. A single running
            ' process with any of the listed names is enough to raise the warning.
            bBusNetAttivo = False
            ' pTemp is reassigned by each lookup. The Process objects in each array are used for
            ' nothing beyond the Length test.
            Dim pTemp() As System.Diagnostics.Process
            Dim stTemp As String
            stTemp = ""

            ' GetProcessesByName takes the name without ".exe" and looks only at the local
            ' machine. Each hit overwrites stTemp, so the message names only the last process
            ' found in this list order.
            pTemp = Process.GetProcessesByName("BUSNET")
            ' In a single-line If, every statement after Then on that line runs only when the
            ' condition holds, including the one after the colon. stTemp therefore changes only on
            ' a hit.
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSNET"
            pTemp = Process.GetProcessesByName("BUSNET64")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSNET64"
            pTemp = Process.GetProcessesByName("BUSCUBE")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSCUBE"
            pTemp = Process.GetProcessesByName("BUSCUBE64")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSCUBE64"
            pTemp = Process.GetProcessesByName("BUSADMINTOOLS")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSADMINTOOLS"
            pTemp = Process.GetProcessesByName("BUSAGG")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSAGG"
            pTemp = Process.GetProcessesByName("BUSAGG64")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSAGG64"
            pTemp = Process.GetProcessesByName("BUSSERV")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSSERV"
            pTemp = Process.GetProcessesByName("BUSCHAT")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "BUSCHAT"
            pTemp = Process.GetProcessesByName("SBS")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "SBS"
            pTemp = Process.GetProcessesByName("SBS64")
            If pTemp.Length > 0 Then bBusNetAttivo = True : stTemp = "SBS64"


            ' Continuing is allowed, and Yes is the default button.
            If bBusNetAttivo = True Then

                If MessageBox.Show("ATTENZIONE!!!!, sono state rilevate ancora attive della sessioni del gestionale Business o dei programmi di utilità e\o schedulati (" & stTemp & "), si consiglia di abbandonare la procedura, verificare l'esistenza di tali eseguibili nella vaschetta dei programmi di Windows (oppure Gestione Attività) per poterli chiudere prima di rilanciare l'aggiornamento, vuoi comunque continuare l'elaborazione?." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                    Exit Sub

                End If

            End If

            '*********************************************

            If sDirScript = "" Then

                ' This message appears when the text between the braces is empty, for example "P
                ' [x] {}". That text is 8 characters long with "{" at 7, so FineMeno is 7 and
                ' Mid(text, 8, 0) is empty. The manual branch can also leave sDirScript empty when
                ' FileName and SafeFileName have the same length.
                MessageBox.Show("ATTENZIONE!!!!, alcuna installazione di Business uguale o superiore alla V19 rilevata sul PC in cui si sta tentando di scaricare gli aggiornamenti, verificare chiavi di registro Windows (HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\" & sBusnameprogramma & " oppure HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sBusnameprogramma & " , elaborazione abortita, contattare l'assistenza tecnica DORLEZO.", "MEssaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                StBar.Items.Item("ToolStripStatusLabel").Text = "Processo abortito"
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()
                Exit Sub

            End If

            '*********************************************

            If MessageBox.Show("Sei sicuro di voler Procedere con le Operazioni Preliminari di aggiornamento Gestionale DORLEZO ?" & Chr(13) & "Si rammenta che prima di procedere vanno eseguite regolari copie di salvataggio archivi e che il Gestionale DORLEZO va chiuso da tutti i terminali di utilizzo." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()
                Exit Sub

            End If

            ' From here on the form shows the wait cursor until Finally runs, which covers every
            ' abort path below.
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            System.Windows.Forms.Application.DoEvents()

            ' The trailing backslash is removed because every later path adds "\" itself.
            If Microsoft.VisualBasic.Right(sDirScript, 1) = "\" Then sDirScript = Mid(sDirScript, 1, Len(sDirScript) - 1)
            '************************************

            If isTestPathTrue(sDirScript, sDirProfilo) = False Then

                ' A failed path test stops the run before the log file path is assigned. This
                ' failure therefore appears only in the message and the status bar, not in this
                ' run's log.
                ModuloStandard.Steps = "Emerso problema su scrittura file, verificare e ritentare."

                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema su scrittura file su Path: " & sDirScript & ", verificare e ritentare."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                MsgBox("ATTENZIONE!!!!, Emerso problema su scrittura file su cartella di installazione programma (Path: " & sDirScript & "), verificare percorso locale e ritentare.", MsgBoxStyle.Critical, "Processo interrotto")

                Exit Sub

            End If

            ModuloStandard.Steps = "Avvio elaborazione"

            StBar.Items.Item("ToolStripStatusLabel").Text = "Avvio elaborazione"
            StBar.Refresh()
            System.Windows.Forms.Application.DoEvents()
            '************************************

            ModuloStandard.strFileLog = sDirScript & "\OpPrelimNET.log"

            ' From here on every log line goes to OpPrelimNET.log in the profile folder.
            ' AggiungiLogFile receives the path on each call, and the Catch block writes to the
            ' same place.
            AggiungiLogFile(ModuloStandard.strFileLog, "#***************************************")
            ' The header records the time and ProductVersion, which comes from the running
            ' application's assembly version information. Each log can thus be matched to the
            ' build that wrote it.
            AggiungiLogFile(ModuloStandard.strFileLog, "Procedura eseguita da componente OpPreliminari.exe NET : " & Now & " Rel. " & System.Windows.Forms.Application.ProductVersion)
            AggiungiLogFile(ModuloStandard.strFileLog, "Operazioni Preliminari Gestionale DORLEZO Business V" & sVersioneNuova & " eseguito in data : " & Now)
            AggiungiLogFile(ModuloStandard.strFileLog, "Rilevata Chiave di Registro Windows su percorso installazione : " & sDirProfilo)
            AggiungiLogFile(ModuloStandard.strFileLog, "#***************************************")

            ' The full CFG path is logged before the existence check, so a missing file can be
            ' traced from the log as well as from the message shown below.
            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Tento di rintracciare il file CFG del profilo (" & ModuloStandard.ProfiloBus & ") in Questione per attingere la stringa di connessione ad archivio procedure SQL Server, il file che si sta cercando di trovare ed aprire è: " & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG")

            ' The CFG name is the profile name plus ".CFG" inside the profile folder. For example,
            ' profile PROF1 in C:\App gives C:\App\PROF1.CFG, the same path later passed to setup
            ' as /FILEPROFILO.
            If System.IO.File.Exists(sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG") = True Then

                'Apro il file di CONNESSIONE 

                OpenFLConf = New System.IO.StreamReader(sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG")

                ' Only the first line of the CFG is read, so it must hold the whole connection
                ' string.
                ModuloStandard.strPrcAdoConnect = OpenFLConf.ReadLine

                ' The reader is closed right after the first line. The CFG is therefore not held
                ' open while the rest of the run, and later the setup, use the same file.
                OpenFLConf.Close()

                ' ModuloStandard keeps its values between clicks, so the parsed fields are cleared
                ' here. Otherwise a profile using integrated security would inherit the user and
                ' password of a previous SQL-login profile.
                ModuloStandard.strAdoPrcName = ""
                ModuloStandard.bAdoPrcTrustedConn = False
                ModuloStandard.strAdoPrcUser = ""
                ModuloStandard.strAdoPrcPw = ""
                ModuloStandard.strAdoPrcServerName = ""

                'Rintraccio la stringa "Trusted_Connection" per distinguere tra connessione normale e Windows Integrated Security 

                If ModuloStandard.strPrcAdoConnect <> "" Then

                    'Stringa di connesione TRUSTED_CONNECTION
                    ModuloStandard.PosizioneStringaServer = InStr(1, ModuloStandard.strPrcAdoConnect, "Server=", CompareMethod.Binary)
                    ' Each position is 1-based, and 0 marks an absent key. The slicing below
                    ' branches on 0 only for Trusted_Connection and LANGUAGE. For the other keys,
                    ' a 0 shifts the slice, or Mid throws when the computed length turns negative
                    ' and the Catch block reports it.
                    ModuloStandard.PosizioneStringaDatabase = InStr(1, ModuloStandard.strPrcAdoConnect, "Database=", CompareMethod.Binary)
                    ModuloStandard.PosizioneStringaUID = InStr(1, ModuloStandard.strPrcAdoConnect, "UID=", CompareMethod.Binary)
                    ModuloStandard.PosizioneStringapwd = InStr(1, ModuloStandard.strPrcAdoConnect, "pwd=", CompareMethod.Binary)
                    ' LANGUAGE= and APP= are located only to find where the password ends. Their
                    ' own values are never extracted or reused.
                    ModuloStandard.PosizioneStringaLANGUAGE = InStr(1, ModuloStandard.strPrcAdoConnect, "LANGUAGE=", CompareMethod.Binary)
                    ModuloStandard.PosizioneStringaAPP = InStr(1, ModuloStandard.strPrcAdoConnect, "APP=", CompareMethod.Binary)
                    ' The whole phrase is matched, case included. A string written as
                    ' Trusted_Connection=yes or Trusted_Connection=True is therefore parsed as an
                    ' SQL-login string.
                    ModuloStandard.PosizioneTrusted_connection = InStr(1, ModuloStandard.strPrcAdoConnect, "Trusted_Connection=Yes", CompareMethod.Binary)

                    ' Each field is cut from the first line of the CFG by position. A field starts
                    ' right after its key and ends one character before the next key, which drops
                    ' the ";" separator. Example: in
                    ' "Server=SRV1;Database=ARC;UID=sa;pwd=x;APP=B", Server= is at 1 and Database=
                    ' at 13, so Mid(text, 8, 13 - 1 - 8) gives "SRV1". The keys must come in this
                    ' order and in this exact case, because InStr is binary.
                    ModuloStandard.strAdoPrcServerName = Mid(ModuloStandard.strPrcAdoConnect, ModuloStandard.PosizioneStringaServer + 7, ModuloStandard.PosizioneStringaDatabase - 1 - (ModuloStandard.PosizioneStringaServer + 7))

                    If ModuloStandard.PosizioneTrusted_connection = 0 Then 'verifico se la stringa Trusted_Connection è assente sulla connessione

                        ' Continuing the example, Database= at 13 and UID= at 26 give Mid(text,
                        ' 22, 26 - 1 - 22) = "ARC". UID= must therefore come directly after the
                        ' database value and its separator.
                        ModuloStandard.strAdoPrcName = Mid(ModuloStandard.strPrcAdoConnect, ModuloStandard.PosizioneStringaDatabase + 9, ModuloStandard.PosizioneStringaUID - 1 - (ModuloStandard.PosizioneStringaDatabase + 9))

                        ' Likewise, UID= at 26 and pwd= at 33 give Mid(text, 30, 2) = "sa". The
                        ' key must be the lowercase pwd=, because the search is binary.
                        ModuloStandard.strAdoPrcUser = Mid(ModuloStandard.strPrcAdoConnect, ModuloStandard.PosizioneStringaUID + 4, ModuloStandard.PosizioneStringapwd - 1 - (ModuloStandard.PosizioneStringaUID + 4))

                        ' With LANGUAGE= present, the password ends before it; otherwise it ends
                        ' before APP=. Either way the password must sit directly before one of
                        ' those keys. Continuing the example, pwd= at 33 and APP= at 39 give
                        ' Mid(text, 37, 1) = "x".
                        If ModuloStandard.PosizioneStringaLANGUAGE = 0 Then 'verifico se la stringa LANGUAGE è assente sulla connessione

                            ModuloStandard.strAdoPrcPw = Mid(ModuloStandard.strPrcAdoConnect, ModuloStandard.PosizioneStringapwd + 4, ModuloStandard.PosizioneStringaAPP - 1 - (ModuloStandard.PosizioneStringapwd + 4))

                        Else

                            ModuloStandard.strAdoPrcPw = Mid(ModuloStandard.strPrcAdoConnect, ModuloStandard.PosizioneStringapwd + 4, ModuloStandard.PosizioneStringaLANGUAGE - 1 - (ModuloStandard.PosizioneStringapwd + 4))

                        End If

                        ModuloStandard.bAdoPrcTrustedConn = False

                    Else

                        ' In the integrated-security form, the database name runs from Database=
                        ' up to the character before "Trusted_Connection=Yes". That key must
                        ' therefore follow the database name after exactly one separator.
                        ModuloStandard.strAdoPrcName = Mid(ModuloStandard.strPrcAdoConnect, ModuloStandard.PosizioneStringaDatabase + 9, ModuloStandard.PosizioneTrusted_connection - 1 - (ModuloStandard.PosizioneStringaDatabase + 9))
                        ' Example: in "Server=SRV1;Database=ARC;Trusted_Connection=Yes" the phrase
                        ' starts at 26, so Mid(text, 22, 26 - 1 - 22) gives "ARC".
                        ModuloStandard.bAdoPrcTrustedConn = True
                        ModuloStandard.strAdoPrcUser = ""
                        ModuloStandard.strAdoPrcPw = ""

                    End If

                End If

                ' The status text is refreshed before the log write and DoEvents. It therefore
                ' shows even if opening the connection below blocks for the full 90-second connect
                ' timeout.
                StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione in corso, tentativo di apertura archivio procedure, ATTENDERE !!!!!"
                StBar.Refresh()

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Elaborazione in corso, tentativo di apertura archivio procedure, ATTENDERE !!!!!")
                System.Windows.Forms.Application.DoEvents()

                If ModuloStandard.bAdoPrcTrustedConn Then

                    ' The logged string shows **** in place of the password; only the connection
                    ' object receives the real value.
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Stringa di connessione: " & "SERVER=" & ModuloStandard.strAdoPrcServerName & ";Trusted_Connection=Yes;DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;")

                    ' With integrated security the connection authenticates as the Windows account
                    ' running this form. That account needs access to the procedure archive on the
                    ' server named in the CFG.
                    ModuloStandard.RpiConnection = New SqlClient.SqlConnection("SERVER=" & ModuloStandard.strAdoPrcServerName & ";Trusted_Connection=Yes;DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;")

                Else

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Stringa di connessione: " & "SERVER=" & ModuloStandard.strAdoPrcServerName & ";UID=" & ModuloStandard.strAdoPrcUser & ";PWD=****" & ";DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;")

                    ' This method builds the same connection text from the parsed fields in
                    ' several places, and those builders must be kept in step when one of them
                    ' changes. This SQL-login form carries no LANGUAGE setting, while the
                    ' integrated-security form does.
                    ModuloStandard.RpiConnection = New SqlClient.SqlConnection("SERVER=" & ModuloStandard.strAdoPrcServerName & ";UID=" & ModuloStandard.strAdoPrcUser & ";PWD=" & ModuloStandard.strAdoPrcPw & ";DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;")

                End If

                ' Open blocks the UI thread until the server answers or the 90-second connect
                ' timeout expires. A failure throws SqlException and ends the run in the Catch
                ' block.
                ModuloStandard.RpiConnection.Open()

                ' An empty result from EstraiTabREGEDIT stops the run, and the messages treat it
                ' as a missing or duplicated entry. The second argument is the plain re_detail
                ' value, sent as a parameter. sDirReport holds the Dir entry and is the base for the
                ' backups, the key file and the copied release file. DirReport holds RptDir and is
                ' used only for the Pers report folders.
                sDirReport = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "*", "Dir")

                ' The Dir entry is checked first, and RptDir is read only once Dir is known. A
                ' profile missing both entries therefore reports only Dir.
                If sDirReport = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "Percorso DIR non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                    MessageBox.Show("ATTENZIONE!!!, Percorso DIR non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure su profilo " & ModuloStandard.ProfiloBus & ", verificare scelta su tipologia di installazione, in caso di persistenza del problema contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                Else

                    ModuloStandard.DirReport = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "*", "RptDir")

                    If ModuloStandard.DirReport = "" Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "Percorso RptDir non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                        MessageBox.Show("ATTENZIONE!!!, Percorso RptDir non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure su profilo " & ModuloStandard.ProfiloBus & ", verificare scelta su tipologia di installazione, in caso di persistenza del problema contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                        StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        Exit Sub

                    End If

                End If

                ' The serial read here keys three later lookups: the rl_matric match in the
                ' release file, the per-serial report folder and the per-serial component folder
                ' on the media.
                ModuloStandard.Matricola = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "ActKey", "Matricola")

                If ModuloStandard.Matricola = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "Valore Matricola non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                    MessageBox.Show("ATTENZIONE!!!, Valore Matricola non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure su profilo " & ModuloStandard.ProfiloBus & ", contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If

                '*************************************
                ModuloStandard.NomeLicenziatario = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "ActKey", "NomeLic")

                ' NomeLic, PartitaIva, Server and AltreOpzioni follow the same pattern. An empty
                ' value means abort, after a log line, a message box and an updated status text.
                If ModuloStandard.NomeLicenziatario = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "Valore NomeLic non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                    MessageBox.Show("ATTENZIONE!!!, Valore NomeLic non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If

                '*************************************
                ModuloStandard.PIva = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "ActKey", "PartitaIva")

                If ModuloStandard.PIva = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "Valore PartitaIva non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                    MessageBox.Show("ATTENZIONE!!!, Valore PartitaIva non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If
                '*************************************
                ModuloStandard.CittaLicenziatario = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "ActKey", "CittaLic")

                ' The Server entry decides the rest of the run. "S" runs the backup, report, table
                ' and component steps. "N" runs only the shared steps. Anything else aborts at
                ' 700.
                ModuloStandard.TipoInstallazione = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "*", "Server")

                ' CittaLic is read just above without an emptiness test. An empty city is
                ' therefore accepted and goes unchanged into the key file, unless the release file
                ' supplies a value.
                If ModuloStandard.TipoInstallazione = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "Valore Server non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                    MessageBox.Show("ATTENZIONE!!!, Valore Server non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If
                '*************************************
                ModuloStandard.AltreOpzioni = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "ActKey", "AltreOpzioni")

                ' AltreOpzioni must be present because the version test further down reads its
                ' characters 9 to 11. The REGEDIT value is required even though the release file
                ' may replace it later.
                If ModuloStandard.AltreOpzioni = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "valore AltreOpzioni non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                    MessageBox.Show("ATTENZIONE!!!, valore AltreOpzioni non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If


                ' DirAgg comes from the BUSAGG section and has three later uses: the PERS
                ' component folder, the .MODXV1 clean-up and the shared Setup copy that client
                ' runs read.
                ModuloStandard.DirAgg = EstraiTabREGEDIT(ModuloStandard.ProfiloBus, "BUSAGG", "BusAggDir")

                If ModuloStandard.DirAgg = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "valore AltreOpzioni non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica.")

                    MessageBox.Show("ATTENZIONE!!!, valore AltreOpzioni non trovato o duplicato su tabella REGEDIT all'interno dell'archivio procedure, contattare assistenza tecnica, processo abortito.", "Messaggio di OpPreliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If

                ' DirAgg loses its trailing backslash for the same reason as sDirScript.
                If Microsoft.VisualBasic.Right(ModuloStandard.DirAgg, 1) = "\" Then ModuloStandard.DirAgg = Mid(ModuloStandard.DirAgg, 1, Len(ModuloStandard.DirAgg) - 1)

            Else

                ' Without the CFG there is no connection string and no REGEDIT value, so the run
                ' stops here. The log line is written first, then the message.
                AggiungiLogFile(ModuloStandard.strFileLog, "ATTENZIONE!!!!, non è stato rilevato alcun file " & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG di configurazione accesso ad archivio procedure BUSINESS, percorso interrogato: " & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG, impossibile recuperare informazioni sulla stringa di connessione SQL, contattare assistenza Tecnica DORLEZO, processo abortito")

                MsgBox("ATTENZIONE!!!!, non è stato rilevato alcun file " & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG di configurazione accesso ad archivio procedure BUSINESS, percorso interrogato: " & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG, impossibile recuperare informazioni sulla stringa di connessione SQL, contattare assistenza Tecnica DORLEZO, processo abortito", vbCritical, "Processo interrotto")

                ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                Exit Sub

            End If

            ' Each later phase opens a new connection from the same parsed values.
            ModuloStandard.RpiConnection.Close()
            ModuloStandard.RpiConnection.Dispose()

            ' The version probe opens its own connection to the same archive and reads nothing but
            ' @@VERSION.
            StBar.Items.Item("ToolStripStatusLabel").Text = "TEST PRESENZA MOTORE MSD2000 o SQL 2000 o SQL 2005, ATTENDERE !!!!!"
            StBar.Refresh()

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "TEST PRESENZA MOTORE SQL2000 o SQL 2005, reputati obsoleti, ATTENDERE !!!!!")

            System.Windows.Forms.Application.DoEvents()

            If ModuloStandard.bAdoPrcTrustedConn Then

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Stringa di connessione: " & "SERVER=" & ModuloStandard.strAdoPrcServerName & ";Trusted_Connection=Yes;DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;")
                ModuloStandard.RpiConnection = New SqlClient.SqlConnection("SERVER=" & ModuloStandard.strAdoPrcServerName & ";Trusted_Connection=Yes;DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;")

            Else

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Stringa di connessione: " & "SERVER=" & ModuloStandard.strAdoPrcServerName & ";UID=" & ModuloStandard.strAdoPrcUser & ";PWD=****" & ";DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;")
                ModuloStandard.RpiConnection = New SqlClient.SqlConnection("SERVER=" & ModuloStandard.strAdoPrcServerName & ";UID=" & ModuloStandard.strAdoPrcUser & ";PWD=" & ModuloStandard.strAdoPrcPw & ";DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;")

            End If

            ModuloStandard.RpiConnection.Open()
            ModuloStandard.strSql = "SELECT @@VERSION "

            ' The command, adapter and tables live in shared ModuloStandard fields rather than
            ' locals. Each query below rebuilds them, so no phase may rely on objects left by the
            ' previous one.
            ModuloStandard.Cmd = New SqlClient.SqlCommand(ModuloStandard.strSql, ModuloStandard.RpiConnection)
            ModuloStandard.Cmd.CommandType = CommandType.Text

            ModuloStandard.MioAdapter = New SqlClient.SqlDataAdapter(ModuloStandard.Cmd)
            ModuloStandard.DTS = New DataSet
            ModuloStandard.DTT = New DataTable("MiaVersione")
            ModuloStandard.DTS.Tables.Add(ModuloStandard.DTT)
            ' Fill runs on the connection opened above and leaves it open. The single result
            ' column is read by index 0 in the loop below.
            ModuloStandard.MioAdapter.Fill(ModuloStandard.DTT)


            For Each MyRowVersione As DataRow In ModuloStandard.DTT.Rows

                ' Only the first 26 characters of @@VERSION are kept, so the product name can be
                ' compared below. "Microsoft SQL Server  2000", with its double space, is exactly
                ' 26 characters. The 2005 literal is 25 characters, so it matches only when the
                ' 26th character is whitespace that Trim removes. @@VERSION returns one row, so
                ' the loop runs once.
                ModuloStandard.sSQLVersion = Trim(Mid(MyRowVersione.Item(0), 1, 26))

            Next

            ' The adapter and command are disposed and the table and data set cleared before the
            ' connection is released. The shared fields thus hold nothing from this query.
            ModuloStandard.MioAdapter.Dispose()
            ModuloStandard.MioAdapter = Nothing
            ModuloStandard.Cmd.Dispose()
            ModuloStandard.Cmd = Nothing
            ModuloStandard.DTT.Clear()
            ModuloStandard.DTT = Nothing
            ModuloStandard.DTS.Clear()
            ModuloStandard.DTS = Nothing

            ' Close after Dispose does nothing further on a SqlConnection. Each later phase builds
            ' a fresh connection from the parsed values.
            ModuloStandard.RpiConnection.Dispose()
            ModuloStandard.RpiConnection.Close()

            ' Only these two exact strings block the update. Any other text, including an empty
            ' one, lets the run continue.
            If ModuloStandard.sSQLVersion = "Microsoft SQL Server  2000" Or ModuloStandard.sSQLVersion = "Microsoft SQL Server 2005" Then

                ' An unsupported engine stops the run after the log header is written but before
                ' any file or database change.
                ModuloStandard.Steps = "Emerso problema su rilevazione motore SQL, verificare e contattare assistenza."
                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema su rilevazione motore SQL, verificare e contattare assistenza."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                MsgBox("ATTENZIONE!!!!, durante le verifiche preliminari è stata rilevata una versione non più supportata di Microsoft Sql Server SQL Engine (versione rilevata SQL 2000/2005), contattare l'assistenza tecnica NORTALIA perchè prima di proseguire con l'aggiornamento di Business è necessario aggiornare il gestore dei data base, processo abortito.", vbCritical, "Processo interrotto")

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "ATTENZIONE!!!!, durante le verifiche preliminari è stata rilevata una versione non più supportata di Microsoft Sql Server SQL Engine (versione rilevata SQL 2000/2005), contattare l'assistenza tecnica NORTALIA perchè prima di proseguire con l'aggiornamento di Business è necessario aggiornare il gestore dei data base, processo abortito.")

                Exit Sub

            End If

            ' The operating-system check comes after the SQL check. A machine failing both reports
            ' only the SQL problem.
            StBar.Items.Item("ToolStripStatusLabel").Text = "TEST PRESENZA SISTEMA OPARATIVO OBSOLETO, ATTENDERE !!!!!"
            StBar.Refresh()

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "TEST PRESENZA SISTEMA OPARATIVO OBSOLETO, ATTENDERE !!!!!")

            System.Windows.Forms.Application.DoEvents()


            ' Return_SO names the Windows version that Environment.OSVersion reports; only these exact
            ' strings block the run.
            If ModuloStandard.Return_SO = "Microsoft Windows XP" Or ModuloStandard.Return_SO = "Microsoft Windows 2003 Server o XP 64 Bit" Then

                ModuloStandard.Steps = "Emerso problema su rilevazione Sistema Operativo, verificare e contattare assistenza."
                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema su rilevazione Sistema Operativo, verificare e contattare assistenza."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                MsgBox("ATTENZIONE!!!!, durante le verifiche preliminari è stata rilevata una versione del Sistema Operativo Microsoft (Windows XP/2003 Server) non più supportata dagli aggiornamenti di Business, contattare l'assistenza tecnica NORTALIA perchè prima di proseguire con l'aggiornamento di Business è necessario aggiornare il Sistema operativo, processo abortito.", vbCritical, "Processo interrotto")

                Exit Sub

            End If

            ' Vista and 2008 Server get a separate message but the same outcome: the run ends
            ' before anything is changed.
            If ModuloStandard.Return_SO = "Microsoft Windows Vista o 2008 Server" Then

                ModuloStandard.Steps = "Emerso problema su rilevazione Sistema Operativo, verificare e contattare assistenza."
                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema su rilevazione Sistema Operativo, verificare e contattare assistenza."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                MsgBox("ATTENZIONE!!!!, durante le verifiche preliminari è stata rilevata una versione del Sistema Operativo Microsoft (Windows Vista o 2008 Server) non più supportata dagli aggiornamenti di Business, contattare l'assistenza tecnica NORTALIA perchè prima di proseguire con l'aggiornamento di Business è necessario aggiornare il Sistema operativo, processo abortito.", vbCritical, "Processo interrotto")

                Exit Sub

            End If


            ' After this check TipoInstallazione is known to be S or N. Every later server-only
            ' block tests for "S", so N follows the client path.
            If ModuloStandard.TipoInstallazione = "S" Then

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "inizio ELABORAZIONE, rilevata tipo di installazione #SERVER#")

            ElseIf ModuloStandard.TipoInstallazione = "N" Then

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "inizio ELABORAZIONE, rilevata tipo di installazione #CLIENT#")

            Else

                AggiungiLogFile(ModuloStandard.strFileLog, "ATTENZIONE!!!!, non è stata rilevata una giusta tipologia di installazione Client o Server, impossibile stabilire come proseguire con l'elaborazione, contattare assistenza Tecnica DORLEZO, processo abortito")

                MsgBox("ATTENZIONE!!!!, non è stata rilevata una giusta tipologia di installazione Clien o Server, impossibile stabilire come proseguire con l'elaborazione, contattare assistenza Tecnica DORLEZO, processo abortito", vbCritical, "Processo interrotto")

                ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                Exit Sub

            End If

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "controllo Versione congrua 19.0-20.0-21.0-22.0 preesistente")

            ModuloStandard.Steps = "Controllo Versione congrua 19.0-20.0-21.0-22.0 preesistente"

            StBar.Items.Item("ToolStripStatusLabel").Text = "Controllo Versione ccongrua 19.0-20.0-21.0-22.0 preesistente"
            StBar.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' Characters 9 to 11 of AltreOpzioni carry the installed version; J.0, K.0, L.0 and
            ' M.0 map to 19, 20, 21 and 22. If the value is shorter than 9 characters, Mid returns
            ' an empty string, every test fails and the run aborts. The version chosen here names the
            ' backup folder and the renamed Pers folder.
            If (Mid(ModuloStandard.AltreOpzioni, 9, 3) <> "J.0") And (Mid(ModuloStandard.AltreOpzioni, 9, 3) <> "K.0") And (Mid(ModuloStandard.AltreOpzioni, 9, 3) <> "L.0") And (Mid(ModuloStandard.AltreOpzioni, 9, 3) <> "M.0") Then


                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Versione Gestionale DORLEZO attualmente installata incompatibile (diversa da 19.0 o 20.0 o 21.0 o 22.0) con il programma operazioni preliminari preparazione ambiente V" & sVersioneNuova & ", processo fallito, contattare assistenza DORLEZO.")

                MsgBox("ATTENZIONE!!!, Versione Gestionale DORLEZO attualmente installata incompatibile (diversa da 19.0 o 20.0 o 21.0 o 22.0) con il programma operazioni preliminari preparazione ambiente V" & sVersioneNuova & ", processo fallito, contattare assistenza DORLEZO.", vbExclamation, "Processo interrotto")

                StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                StBar.Refresh()

                ModuloStandard.Steps = "Versione Gestionale DORLEZO installata incompatibile (diversa da 19.0 o 20.0 o 21.0 o 22.0) con il programma operazioni preliminari, processo fallito, contattare assistenza DORLEZO."

                System.Windows.Forms.Application.DoEvents()

                Exit Sub

            Else

                ' Exactly one branch matches here, because the outer test already rejected any
                ' other value. For example, AltreOpzioni with "L.0" at positions 9 to 11 sets the
                ' detected version to 21.
                If (Mid(ModuloStandard.AltreOpzioni, 9, 3) = "J.0") Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "rilevata versione 19.0")
                    ' The detected major only names things: the backup folder, such as BK_RPIV19,
                    ' and the renamed Pers_V19_ folder. It does not change which steps run.
                    sVersioneRilevata = "19"

                ElseIf (Mid(ModuloStandard.AltreOpzioni, 9, 3) = "K.0") Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "rilevata versione 20.0")
                    sVersioneRilevata = "20"

                ElseIf (Mid(ModuloStandard.AltreOpzioni, 9, 3) = "L.0") Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "rilevata versione 21.0")
                    sVersioneRilevata = "21"

                ElseIf (Mid(ModuloStandard.AltreOpzioni, 9, 3) = "M.0") Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "rilevata versione 22.0")
                    sVersioneRilevata = "22"

                End If

            End If

            ' Steps is updated even before quick computations so the Catch message stays accurate.
            ' Here, a StartupPath shorter than 8 characters makes Mid throw.
            ModuloStandard.Steps = "Estrazione percorso Unità Cd\Dvd Rom"

            ' Same 8-character cut as the fresh-install branch. Every path built on UnitaCD relies
            ' on its trailing backslash and appends folder names directly.
            ModuloStandard.UnitaCD = Trim(Mid(Application.StartupPath, 1, Len(Application.StartupPath) - 8))

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "rintacciato Unità DVD-Rom\WEB : " & ModuloStandard.UnitaCD)
            ' Example: with the tool started from D:\OpPrelim, the root is D:\ and the release
            ' file is D:\OpPrelim\Reports\Report23.exe. The 8-character cut matches the length of
            ' the OpPrelim folder name that is appended again here.
            ModuloStandard.StrfileName = Trim(ModuloStandard.UnitaCD) & "OpPrelim\Reports\Report" & sVersioneNuova & ".exe"

            ' The flag is module-level and would otherwise keep True from an earlier click, so it
            ' is reset before the release file is searched.
            ModuloStandard.KeyRilasciTrovata = False

            ' Dir with the Archive attribute returns the file name when a matching file exists and
            ' an empty string otherwise. A missing release file aborts in the Else branch at the
            ' end of this block.
            If Dir(ModuloStandard.StrfileName, FileAttribute.Archive) <> "" Then

                ModuloStandard.Steps = "Copia ed estrazione Chiave di attivazione da archivio File Rilasci"

                StBar.Items.Item("ToolStripStatusLabel").Text = "Copia ed estrazione Chiave di attivazione da archivio File Rilasci"
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Tentativo di copia file Report" & sVersioneNuova & ".exe da Cd\Dvd Rom alla Cartella Business per poterlo aprire in lettura\scrittura")

                ' The release file is copied off the media into the Dir folder before decryption.
                ' A copy left by an earlier run is deleted first.
                If Dir(sDirReport & "\" & "Report" & sVersioneNuova & ".exe", FileAttribute.Archive) <> "" Then Kill(sDirReport & "\" & "Report" & sVersioneNuova & ".exe")

                ' FileCopy places the release file in the Dir folder. If that folder is missing or
                ' cannot be written, FileCopy throws and the Catch block reports the release-file
                ' step.
                FileCopy(ModuloStandard.StrfileName, sDirReport & "\" & "Report" & sVersioneNuova & ".exe")

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Tentativo di aprire e decriptare l'archivio delle chiavi di attivazione, sul file : " & sDirReport & "\" & "Report" & sVersioneNuova & ".exe" & " rigenerato su clone decriptato : " & sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml")

                ' Any decrypted file left by an earlier run is removed, so the XML read below is
                ' produced fresh in this run.
                If Dir(sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml", FileAttribute.Archive) <> "" Then Kill(sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml")

                Dim bEncryptKey() As Byte
                Dim bEncryptIV() As Byte

                ' CreateKey and CreateIV turn literal text into the byte arrays that
                ' EncryptOrDecryptFile receives below together with the decrypt action.
                bEncryptKey = CreateKey("ENCRYPTION_KEY_PLACEHOLDER")
                bEncryptIV = CreateIV("ENCRYPTION_KEY_PLACEHOLDER")

                ' Decryption writes a plain XML file next to the copy. Both files are deleted
                ' once reading is done.
                EncryptOrDecryptFile(sDirReport & "\" & "Report" & sVersioneNuova & ".exe", sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml", bEncryptKey, bEncryptIV, CryptoAction.ActionDecrypt)

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Tentativo di lettura dati da archivio " & sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml")

                ' The decrypted file is opened read-only. If decryption produced something that is
                ' not well-formed XML, Load throws XmlException and the run ends in the Catch
                ' block.
                Dim fs As New FileStream(sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml", FileMode.Open, FileAccess.Read)

                ' With no resolver, Load does not fetch DTDs or external entities referenced by
                ' the file.
                xmlRilasci.XmlResolver = Nothing
                ' Load reads the whole document into memory. The stream is not needed for parsing
                ' after this line, though it stays open until the loop ends.
                xmlRilasci.Load(fs)

                ' GetElementsByTagName searches the entire document in document order and matches
                ' names case-sensitively. rl_matric and the other tags must be written exactly so
                ' in the file.
                Dim xnodeliMatr As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_matric")
                Dim xnodeliRelKey As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_relkey")
                Dim xnodeliChiave As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_actkey")
                Dim xnodeliOpzioni As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_altreopz")
                Dim xnodeliModuli As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_moduli")
                Dim xnodeliModuliExt As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_moduliext")
                Dim xnodeliNomeLic As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_nomlic")
                Dim xnodeliCittaLic As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_cittalic")
                Dim xnodeliPartIva As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_parivalic")

                ' The supplementary and partner module lists are collected the same way. Each of
                ' them ends up as its own line in the key file.
                Dim xnodeliModuliSup As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_modulisup")
                Dim xnodeliModuliSupExt As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_modulisupext")
                Dim xnodeliModuliPtn As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_moduliptn")
                Dim xnodeliModuliPtnExt As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_moduliptnext")

                Dim xnodeliMultKey As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_multkey")
                Dim xnodeliTipoKey As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_tipokey")

                Dim xnodeliAcqItem As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_itemacquistati")
                Dim xnodeliAcqMacro As XmlNodeList = xmlRilasci.GetElementsByTagName("rl_macroacquistati")

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Ciclo l'intero XML per rintracciare la matricola della ditta ch stiamo aggiornando")

                ' The tag lists are gathered across the whole document and read with the same
                ' index i. Record i is therefore assumed to carry every tag, in the same order as
                ' the others. Indexing past the end of an XmlNodeList yields Nothing, which the Is
                ' Nothing checks absorb. ChildNodes.Item(0) is Nothing for an empty element.
                For i As Integer = 0 To xnodeliMatr.Count - 1

                    ' The loop does not stop at the first match, so if the serial number appears
                    ' more than once, the last matching record wins. Fields missing from that
                    ' record keep their earlier values. For NomeLicenziatario, PIva,
                    ' CittaLicenziatario and AltreOpzioni, that earlier value is the one read from
                    ' REGEDIT.
                    If xnodeliMatr(i).InnerText.Trim = ModuloStandard.Matricola Then

                        If Not xnodeliRelKey(i) Is Nothing Then

                            If Not xnodeliRelKey(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strRelKey = xnodeliRelKey(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliChiave(i) Is Nothing Then

                            ' strKey decides what follows. An empty key triggers the question
                            ' below and skips step 6; a non-empty key leads to the key file being
                            ' written.
                            If Not xnodeliChiave(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strKey = xnodeliChiave(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliOpzioni(i) Is Nothing Then

                            ' AltreOpzioni is replaced only after the version check has
                            ' used the REGEDIT value. The check therefore reflects the installed
                            ' version, while the key file written in step 6 receives the value
                            ' from the release file.
                            If Not xnodeliOpzioni(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.AltreOpzioni = xnodeliOpzioni(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliModuli(i) Is Nothing Then

                            ' Module values are stored trimmed but otherwise unchanged. They reach
                            ' the key file without any check or transformation.
                            If Not xnodeliModuli(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strModuli = xnodeliModuli(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliModuliExt(i) Is Nothing Then

                            If Not xnodeliModuliExt(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strModuliExt = xnodeliModuliExt(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliNomeLic(i) Is Nothing Then

                            If Not xnodeliNomeLic(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.NomeLicenziatario = xnodeliNomeLic(i).ChildNodes.Item(0).InnerText.Trim

                        End If
                        If Not xnodeliCittaLic(i) Is Nothing Then

                            If Not xnodeliCittaLic(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.CittaLicenziatario = xnodeliCittaLic(i).ChildNodes.Item(0).InnerText.Trim

                        End If
                        If Not xnodeliPartIva(i) Is Nothing Then

                            If Not xnodeliPartIva(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.PIva = xnodeliPartIva(i).ChildNodes.Item(0).InnerText.Trim

                        End If
                        If Not xnodeliModuliSup(i) Is Nothing Then

                            If Not xnodeliModuliSup(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strModuliSup = xnodeliModuliSup(i).ChildNodes.Item(0).InnerText.Trim

                        End If
                        If Not xnodeliModuliSupExt(i) Is Nothing Then

                            If Not xnodeliModuliSupExt(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strModuliSupExt = xnodeliModuliSupExt(i).ChildNodes.Item(0).InnerText.Trim

                        End If
                        If Not xnodeliModuliPtn(i) Is Nothing Then

                            If Not xnodeliModuliPtn(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strModuliPtn = xnodeliModuliPtn(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliModuliPtnExt(i) Is Nothing Then

                            If Not xnodeliModuliPtnExt(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.strModuliPtnExt = xnodeliModuliPtnExt(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliMultKey(i) Is Nothing Then

                            ' The rl_multkey value is written to the key file under the name
                            ' Multikey, so the tag name and the key-file name differ.
                            If Not xnodeliMultKey(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.Multkey = xnodeliMultKey(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliAcqItem(i) Is Nothing Then

                            If Not xnodeliAcqItem(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.ItemAcquistati = xnodeliAcqItem(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliAcqMacro(i) Is Nothing Then

                            If Not xnodeliAcqMacro(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.MacroAcquistati = xnodeliAcqMacro(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        If Not xnodeliTipoKey(i) Is Nothing Then

                            If Not xnodeliTipoKey(i).ChildNodes.Item(0) Is Nothing Then ModuloStandard.TipoKey = xnodeliTipoKey(i).ChildNodes.Item(0).InnerText.Trim

                        End If

                        ' This flag is set as soon as the serial number matches, even when
                        ' rl_actkey is absent. It later decides whether /FILEKEY is passed to
                        ' setup.
                        ModuloStandard.KeyRilasciTrovata = True

                        ' One log line is written per matching record. A serial number present in
                        ' several records therefore shows up several times in the log.
                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Chiave di attivazione trovata su archivio esterno, per la matricola: " & ModuloStandard.Matricola)

                    End If

                Next

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Chiudo ed elimino  distruggo i file xml")
                ' The stream must be closed before the decrypted file can be deleted.
                fs.Close()
                fs = Nothing

                ' The decrypted XML is removed right after reading, before the copied release file
                ' is deleted.
                If Dir(sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml", FileAttribute.Archive) <> "" Then Kill(sDirReport & "\" & "Report" & sVersioneNuova & "_decripted.xml")

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "elimina file ...\NORTALIA\Report" & sVersioneNuova & ".exe precedentemente copiato su disco fisso")

                ModuloStandard.Steps = "Elimina file ...\NORTALIA\Report" & sVersioneNuova & ".exe precedentemente copiato su disco fisso"
                ' Kill runs without a Dir test because the copy was made earlier in this block. If
                ' the copy has vanished, Kill throws and the Catch block reports this phase.
                Kill(sDirReport & "\" & "Report" & sVersioneNuova & ".exe")

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "verifica presenza matricola su chiave di attivazione cliente")
                ModuloStandard.Steps = "Verifica presenza matricola su chiave di attivazione cliente"

                ' An empty key does not stop the run if the user answers Yes. Step 6 is then
                ' skipped and the key has to be loaded by hand.
                If ModuloStandard.strKey = "" Then

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Emersa anomalia su chiave di attivazione"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "ATTENZIONE !!!!, Chiave di attivazione matricola: " & ModuloStandard.Matricola & " non presente su file Rilasci V" & sVersioneNuova & ", per completare il Setup Business Cube occorrerà caricare manualmente una chiave di attivazione adeguata fornita reparto di assistenza tecnica DORLEZO, vuoi proseguire ugualmente con l'elaborazione ?")

                    ModuloStandard.Risp = MessageBox.Show("ATTENZIONE !!!!, Chiave di attivazione matricola: " & ModuloStandard.Matricola & " non presente su file Rilasci V" & sVersioneNuova & ", per completare il Setup Business Cube occorrerà caricare manualmente una chiave di attivazione adeguata fornita dal reparto di assistenza tecnica DORLEZO, vuoi proseguire ugualmente con l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

                    ' Risp holds a DialogResult, while vbNo is a MsgBoxResult. Both enumerations
                    ' give No the value 7, so the comparison works.
                    If ModuloStandard.Risp = vbNo Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "l'utente ha interrotto il processo.")

                        StBar.Items.Item("ToolStripStatusLabel").Text = "l'utente ha abortito il processo."
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        Exit Sub

                    End If

                End If

            Else

                ' Without the release file the run stops here, because no activation key can be
                ' read for this serial.
                StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "ATTENZIONE!!!!, file contenuti le chiavi di attivazione non presente su direttorio di installazione, processo abortito, contattare assistenza DORLEZO.")

                MsgBox("ATTENZIONE!!!, file contenente le chiavi di attivazione non presente su direttorio di installazione, processo abortito, contattare assistenza DORLEZO.", vbCritical, "Elaborazione interrotta")

                Exit Sub

            End If

            ' Another new connection is built from the same parsed fields, this time for the
            ' RELEASE and AZIENDE queries.
            StBar.Items.Item("ToolStripStatusLabel").Text = "Tentativo di connessione ad archivio procedure, ATTENDERE !!!!!"
            StBar.Refresh()

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Tentativo di connessione ad archivio procedure, ATTENDERE !!!!!")
            System.Windows.Forms.Application.DoEvents()

            If ModuloStandard.bAdoPrcTrustedConn Then

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Stringa di connessione: " & "SERVER=" & ModuloStandard.strAdoPrcServerName & ";Trusted_Connection=Yes;DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;")
                ModuloStandard.RpiConnection = New SqlClient.SqlConnection("SERVER=" & ModuloStandard.strAdoPrcServerName & ";Trusted_Connection=Yes;DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;")

            Else

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Stringa di connessione: " & "SERVER=" & ModuloStandard.strAdoPrcServerName & ";UID=" & ModuloStandard.strAdoPrcUser & ";PWD=****" & ";DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;")
                ModuloStandard.RpiConnection = New SqlClient.SqlConnection("SERVER=" & ModuloStandard.strAdoPrcServerName & ";UID=" & ModuloStandard.strAdoPrcUser & ";PWD=" & ModuloStandard.strAdoPrcPw & ";DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;")

            End If

            ModuloStandard.RpiConnection.Open()


            'CONTROLLO SEMAFORI E REGISTRI E CODE
            ModuloStandard.SemaforoAggRelaseDB = False

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Apro l'ARCPROC per appurare che la RELEASE non sia già aggiornata")
            StBar.Items.Item("ToolStripStatusLabel").Text = "Apertura ARCPROC per appurare che la RELEASE non sia già aggiornata"
            StBar.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' The filter uses a literal value, so only rows whose rel_sw equals that text count.
            ' Rows for other software are ignored and do not affect the one-row rule.
            ModuloStandard.strSql = "SELECT release.* FROM release Where rel_sw = 'Business'"

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Tentativo di estrazione dati dalla tabella RELEASE, query eseguita: " & ModuloStandard.strSql)

            ' The command is bound to the connection opened above. The same shared fields are
            ' reused for the AZIENDE query once these objects are disposed.
            ModuloStandard.Cmd = New SqlClient.SqlCommand(ModuloStandard.strSql, ModuloStandard.RpiConnection)
            ModuloStandard.Cmd.CommandType = CommandType.Text

            ModuloStandard.MioAdapter = New SqlClient.SqlDataAdapter(ModuloStandard.Cmd)
            ModuloStandard.DTS = New DataSet
            ModuloStandard.DTT = New DataTable("MiaTabellaDB")
            ModuloStandard.DTS.Tables.Add(ModuloStandard.DTT)

            ModuloStandard.MioAdapter.Fill(ModuloStandard.DTT)

            ' Exactly one 'Business' row must exist in RELEASE; zero or several rows abort.
            If ModuloStandard.DTT.Rows.Count = 1 Then

                ' With exactly one row, the loop body runs once.
                For Each MyRowRelease As DataRow In ModuloStandard.DTT.Rows

                    ' A release major equal to the target version only logs and raises
                    ' SemaforoAggRelaseDB, and the run continues. CInt fails on a NULL rel_maior,
                    ' which ends in the Catch block.
                    If CInt(MyRowRelease.Item("rel_maior")) = CInt(sVersioneNuova) Then

                        System.Windows.Forms.Application.DoEvents()

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "è stata rilevata una RELEASE struttura archivio procedure pari a quella che si sta tentando di convertire.")
                        ModuloStandard.SemaforoAggRelaseDB = True

                    End If

                Next

            Else

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "ATTENZIONE!!!!, Record versione su tabella RELEASE dell'archivio procedure non riscontrato, processo abortito, contattare assistenza tecnica DORLEZO.")

                MessageBox.Show("ATTENZIONE!!!!, Record versione su tabella RELEASE dell'archivio procedure non riscontrato, processo abortito, contattare assistenza tecnica DORLEZO.")

                ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                StBar.Refresh()

                Exit Sub

            End If

            ModuloStandard.MioAdapter.Dispose()
            ModuloStandard.MioAdapter = Nothing
            ModuloStandard.Cmd.Dispose()
            ModuloStandard.Cmd = Nothing
            ModuloStandard.DTT.Clear()
            ModuloStandard.DTT.Dispose()
            ModuloStandard.DTS.Clear()
            ModuloStandard.DTS.Dispose()

            '***************************

            'Apro ARCPROC e Ciclo tutte le aziende

            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Apertura archivio procedue per lettura aziende SQL installate da Backuppare e gestire")
            StBar.Items.Item("ToolStripStatusLabel").Text = "Apertura archivio procedue per lettura aziende SQL installate da Backuppare e gestire"
            StBar.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' Companies PROVA and STANDARD are never listed, so they are never backed up or
            ' processed. A NULL AzSubdatatype makes the <> comparison unknown in SQL, so those
            ' rows are left out as well.
            ModuloStandard.strSql = "SELECT AZIENDE.AzCodaz, AZIENDE.AzDescr, AZIENDE.AzSubdatatype, AZIENDE.Az_adoconnect From AZIENDE WHERE (((AZIENDE.AzCodaz)<>'PROVA' And (AZIENDE.AzCodaz)<>'STANDARD') AND ((AZIENDE.AzSubdatatype)<>'(Nessuno)'))"

            ' The query is logged before execution, so the exact filter is in the log if Fill
            ' fails.
            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Tentativo di estrazione dati dalla tabella AZIENDE, query eseguita: " & ModuloStandard.strSql)

            ModuloStandard.Cmd = New SqlClient.SqlCommand(ModuloStandard.strSql, ModuloStandard.RpiConnection)
            ModuloStandard.Cmd.CommandType = CommandType.Text

            ModuloStandard.MioAdapter = New SqlClient.SqlDataAdapter(ModuloStandard.Cmd)
            ModuloStandard.DTS = New DataSet
            ModuloStandard.DTT = New DataTable("MiaTabellaDB")
            ModuloStandard.DTS.Tables.Add(ModuloStandard.DTT)

            ModuloStandard.MioAdapter.Fill(ModuloStandard.DTT)

            ' At least one company row must exist. The procedure archive alone is not enough to
            ' continue.
            If ModuloStandard.DTT.Rows.Count > 0 Then

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Riempio L'elenco Aziende prelevate da Tabella Arcproc\Aziende")
                'Inserisco il DB Arcproc nell'elenco DB da gestire
                ReDim ModuloStandard.ListaDB(0)

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Inserisco DB Arcproc su Array")

                ' After ReDim to one slot, UBound is 0, so the archive takes index 0. Each append
                ' below fills the current last slot and then grows the array by one, which leaves
                ' one empty slot at the end. With two companies the slots run from 0 to 3: the
                ' archive at 0, the companies at 1 and 2, and slot 3 empty.
                ModuloStandard.NumRec = UBound(ModuloStandard.ListaDB)
                ' CdDB for the archive is the database name parsed from the CFG. Step 3 uses it
                ' directly as the SQL database name in the BACKUP statement.
                ModuloStandard.ListaDB(ModuloStandard.NumRec).CdDB = ModuloStandard.strAdoPrcName
                ModuloStandard.ListaDB(ModuloStandard.NumRec).NameDB = "Archivio Procedure"
                If ModuloStandard.bAdoPrcTrustedConn Then

                    ' The archive entry gets a 90-second connect timeout and the LANGUAGE setting
                    ' in both authentication forms. Company entries instead use the string stored
                    ' in AZIENDE.
                    ModuloStandard.ListaDB(ModuloStandard.NumRec).StringaConn = "SERVER=" & ModuloStandard.strAdoPrcServerName & ";Trusted_Connection=Yes;DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;"

                Else

                    ModuloStandard.ListaDB(ModuloStandard.NumRec).StringaConn = "SERVER=" & ModuloStandard.strAdoPrcServerName & ";UID=" & ModuloStandard.strAdoPrcUser & ";PWD=" & ModuloStandard.strAdoPrcPw & ";DATABASE=" & ModuloStandard.strAdoPrcName & ";Connect Timeout=90;LANGUAGE=us_english;"

                End If

                ReDim Preserve ModuloStandard.ListaDB(ModuloStandard.NumRec + 1)


                For Each MyRowAzienda As DataRow In ModuloStandard.DTT.Rows


                    ' NumRec is re-read from UBound for each row, so it always points at the empty
                    ' slot added by the previous ReDim Preserve.
                    ModuloStandard.NumRec = UBound(ModuloStandard.ListaDB)

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Inserito in elenco Array DB: " & MyRowAzienda.Item("AzCodaz"))

                    ' Item returns an Object that is converted implicitly to the String field. A
                    ' NULL AzCodaz or AzDescr arrives as DBNull, which does not convert to String,
                    ' and the run ends in the Catch block.
                    ModuloStandard.ListaDB(ModuloStandard.NumRec).CdDB = MyRowAzienda.Item("AzCodaz")
                    ModuloStandard.ListaDB(ModuloStandard.NumRec).NameDB = MyRowAzienda.Item("AzDescr")
                    ' The company string is taken from Az_adoconnect with a 60-second timeout
                    ' appended. In SqlClient a repeated keyword takes its last value, so this
                    ' overrides any timeout already stored in the column.
                    ModuloStandard.ListaDB(ModuloStandard.NumRec).StringaConn = MyRowAzienda.Item("Az_adoconnect") & ";Connect Timeout=60;"
                    ReDim Preserve ModuloStandard.ListaDB(ModuloStandard.NumRec + 1)

                Next

            Else

                ' An empty company list aborts before any backup or file step has run.
                AggiungiLogFile(ModuloStandard.strFileLog, Now() & " :  " & "ATTENZIONE!!!!, Rilevata assenza record su tabella aziende, nessun DB Azienda in SQL rilevato, processo abortito, contattare assistenza tecnica DORLEZO.")

                MessageBox.Show("ATTENZIONE!!!!, rilevata assenza record su tabella aziende, nessun DB Azienda in SQL rilevato, processo abortito, contattare assistenza tecnica DORLEZO.")

                ModuloStandard.Steps = "Emerso problema, verificare e ritentare."
                StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso problema, verificare e ritentare."
                StBar.Refresh()

                Exit Sub

            End If

            ModuloStandard.MioAdapter.Dispose()
            ModuloStandard.MioAdapter = Nothing
            ModuloStandard.Cmd.Dispose()
            ModuloStandard.Cmd = Nothing
            ModuloStandard.DTT.Clear()
            ModuloStandard.DTT.Dispose()
            ModuloStandard.DTS.Clear()
            ModuloStandard.DTS.Dispose()


            ' The archive connection is released before step 2. Step 3 opens one connection per
            ' database from ListaDB.
            ModuloStandard.RpiConnection.Close()
            ModuloStandard.RpiConnection.Dispose()

            'STEP2 Verifico e elimino L'intera cartella contenete i Manuali sul HD e poi la ricopio dal CD
            ModuloStandard.Steps = "Passaggio 2, Copia contenuto cartella " & ModuloStandard.UnitaCD & "OpPrelim\Manuali su " & sDirReport & "\Manuali, se il direttorio esiste nel CD\DVD"
            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 2, Copia contenuto cartella " & ModuloStandard.UnitaCD & "OpPrelim\Manuali su C:\Nortalia\Manuali, se il direttorio esist enel CD")

            ModuloStandard.Steps = "Passaggio 2, Copia contenuto cartella " & ModuloStandard.UnitaCD & "OpPrelim\Manuali su " & sDirReport & "\Manuali, se il direttorio esiste nel CD\DVD"
            StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 2, Rilevazione Cartella " & ModuloStandard.UnitaCD & "OpPrelim\Manuali"
            StBar.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' The local Manuali folder is removed before copying, so files no longer on the media
            ' do not survive. With overwrite True, the copy does not fail on existing names.
            If Dir(ModuloStandard.UnitaCD & "OpPrelim\Manuali", FileAttribute.Directory) <> "" Then

                ' The local Manuali folder is deleted only when the media has a Manuali folder to
                ' replace it. Otherwise the local copy stays as it is.
                If Dir(sDirReport & "\Manuali", FileAttribute.Directory) <> "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 2, tento di eliminare la vecchia cartella Manuali in locale")

                    ' DeleteDirectory with DeleteAllContents removes subfolders too. If a file
                    ' inside is in use, it throws and the Catch block takes over, possibly with
                    ' the folder only partly emptied.
                    My.Computer.FileSystem.DeleteDirectory((sDirReport & "\Manuali"), FileIO.DeleteDirectoryOption.DeleteAllContents)

                End If


                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 2, tento di copiare la cartella Manuali dal supporto esterno al disco locale")

                ' CopyDirectory recreates the whole tree, subfolders included, under
                ' sDirReport\Manuali and creates the target folder when it is absent.
                My.Computer.FileSystem.CopyDirectory(ModuloStandard.UnitaCD & "\OpPrelim\Manuali", sDirReport & "\Manuali", True)

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 2, ultimato copia file *.PDF in locale")

            End If
            '-----------------------


            'STEP3 BackUP DB AZIENDE + ARCPROC tramite SQL
            If ModuloStandard.TipoInstallazione = "S" Then

                ' Step 3 runs only on a server install. A client run skips it, and it also skips
                ' the server-only steps 4, 5, 8 and 9.
                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, Copia\Salvataggio Archivi Gestionale DORLEZO")

                ModuloStandard.Steps = "Passaggio 3, Salvataggio Archivi Gestionale DORLEZO in corso ATTENDERE!!!!...."

                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 3, Salvataggio Archivi Gestionale DORLEZO in corso ATTENDERE!!....."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()
                'Loop su Lista DB

                If ModuloStandard.Parametro1 <> "NOBACKUP" Then

                    ' Only Parametro1 equal to NOBACKUP skips the backups. The remaining server
                    ' steps run either way.
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, BACKUP DB AZIEDNE + ARCPROC SQL")
                    StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 3, BACKUP DB AZIEDNE + ARCPROC SQL"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    ModuloStandard.Steps = "Passaggio 3, BACKUP DB AZIEDNE + ARCPROC SQL in corso"

                    ' The folder is named after the installed version, for example BK_RPIV22
                    ' under the Dir path. MkDir creates only this last level, so the Dir path
                    ' itself must already exist.
                    sDirBackup = sDirReport & "\BK_RPIV" & sVersioneRilevata & "\"

                    ' The existence test uses the folder name without its trailing backslash,
                    ' while MkDir receives it with one. Both name the same folder.
                    If Dir(sDirReport & "\BK_RPIV" & sVersioneRilevata, FileAttribute.Directory) = "" Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, Creazione Cartella " & sDirBackup)
                        ' The backup folder is created once and reused. Backups from earlier runs
                        ' with the same detected version stay beside the new ones under different
                        ' time suffixes.
                        MkDir(sDirBackup)

                    End If

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, Ciclo tutto l'array precedentemente preparato con tutte le AZIENDE ed ARCPROC")

                    ' The upper bound UBound - 1 leaves out the empty last slot. With the archive
                    ' and two companies, the loop visits indexes 0, 1 and 2.
                    For iDb As Integer = 0 To UBound(ModuloStandard.ListaDB) - 1

                        ' CdDB is used as the SQL database name. Each AzCodaz in AZIENDE must
                        ' therefore equal the name of its database for the backup to find it.
                        ModuloStandard.NomeDb = ModuloStandard.ListaDB(iDb).CdDB


                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, Backup archivio: " & ModuloStandard.NomeDb & " in corso ATTENDERE!!!....")

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 3, Backup archivio: " & ModuloStandard.NomeDb & " in corso ATTENDERE!!!...."
                        System.Windows.Forms.Application.DoEvents()
                        StBar.Refresh()

                        'apro DB

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, Stringa di connessione: " & ModuloStandard.ListaDB(iDb).StringaConn)
                        ' Each database is opened with its own stored string, and the connection
                        ' is closed before the next one is opened.
                        ModuloStandard.RpiConnection = New SqlClient.SqlConnection(ModuloStandard.ListaDB(iDb).StringaConn)

                        ' Opening uses the string stored for that entry: 90 seconds for the
                        ' archive, 60 for company databases. A company database that cannot be
                        ' reached throws here and ends the whole run, so the databases after it
                        ' are not backed up.
                        ModuloStandard.RpiConnection.Open()

                        '++++++++++++++++++++++
                        sFileBackup = sDirBackup & ModuloStandard.NomeDb & "_" & Trim(Day(Now)) & Month(Now) & Year(Now) & Hour(Now) & Minute(Now) & ".BAK"

                        ' The DISK path is opened by the SQL Server service on its own machine.
                        ' sDirBackup must therefore exist and be writable there, not only on the
                        ' computer running this form. "]" is doubled inside the [ ] identifier and
                        ' "'" inside the N'' literals, so names with those characters still form
                        ' one statement. The Chr(13) breaks are plain whitespace to T-SQL. STATS =
                        ' 10 asks for a progress message every 10 percent.
                        ModuloStandard.strSql = "BACKUP DATABASE [" & Replace(Trim(ModuloStandard.NomeDb), "]", "]]") & "] TO  DISK = N" & Chr(39) & Replace(sFileBackup, "'", "''") & Chr(39) & " WITH " & Chr(13) & "INIT , " & Chr(13) & "NOUNLOAD , " & Chr(13) & "Name = N" & Chr(39) & "BkSetName_" & Replace(Trim(ModuloStandard.NomeDb), "'", "''") & Chr(39) & ", " & Chr(13) & "Description = N" & Chr(39) & "BkSetDescrip_" & Replace(Trim(ModuloStandard.NomeDb), "'", "''") & Chr(39) & "," & "NOSKIP , " & Chr(13) & "STATS = 10 "

                        ' The file name built above joins the database name, an underscore, and
                        ' the day, month, year, hour and minute as plain numbers without
                        ' separators or zero padding, followed by .BAK. The whole statement, with
                        ' that path, is logged before it runs.
                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, Query Transact SQL lanciata: " & ModuloStandard.strSql)

                        ' INIT in the statement overwrites any backup sets already in a file of
                        ' the same name instead of appending to it.
                        Dim cmdBk As New SqlClient.SqlCommand(ModuloStandard.strSql, ModuloStandard.RpiConnection)

                        cmdBk.CommandType = CommandType.Text

                        ' 20000 seconds is about 5 hours 33 minutes per database, far above the
                        ' 30-second default, so large archives can finish.
                        cmdBk.CommandTimeout = 20000

                        ' ExecuteNonQuery returns -1 for statements other than INSERT, UPDATE and
                        ' DELETE, so a completed BACKUP yields -1. Any other count is reported as
                        ' a failed backup. A BACKUP the server rejects raises SqlException
                        ' instead, and that ends the whole run through the Catch block.
                        RetNonQue = cmdBk.ExecuteNonQuery()

                        If RetNonQue <> -1 Then

                            ' The message quotes the whole statement, including the target path,
                            ' so the user can see where the backup was meant to go.
                            MessageBox.Show("ATTENZIONE!!!, Processo di Backup non eseguito correttamente (Query: " & ModuloStandard.strSql & "), verificare parametri impostati, contattar eassistenza tecnica DORLEZO.", "Messaggio di OpPrelim", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, ATTENZIONE!!!, Processo di Backup non eseguito correttamente (Query: " & ModuloStandard.strSql & "), verificare parametri impostati, contattar eassistenza tecnica DORLEZO.")

                        End If

                        cmdBk.Dispose()

                        'STRINGA CHIUSURA RICORDARSI SEMPRE QUESTI COMANDI

                        ModuloStandard.RpiConnection.Close()
                        ModuloStandard.RpiConnection.Dispose()

                    Next

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, FINITO.")

                End If

            End If
            '-----------------------

            If ModuloStandard.TipoInstallazione = "S" Then

                'STEP4 Verifico e Rinomino L'intera cartella contenete i report Personalizzati in "PERS+Timestamp"

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 4, Verifico e Rinomina cartella Reports Pers in Pers+timestamp")

                ModuloStandard.Steps = "Passaggio 4, rinomina cartella Reports Pers in Pers+Timestamp"

                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 4, Rinomina cartella Reports Pers in Pers+Timestamp in corso ...."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()
                '************************************

                If Dir(ModuloStandard.DirReport & "\Pers", FileAttribute.Directory) <> "" And Dir(ModuloStandard.UnitaCD & "OpPrelim\Reports\" & ModuloStandard.Matricola, FileAttribute.Directory) <> "" Then

                    ' The rename needs both a local Pers folder and a per-serial folder on the
                    ' media. Without the media folder, the local Pers stays in place, and step 5
                    ' copies nothing either because it tests the same media folder.
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 4, rilevata presenza cartella report personalizzati su supporto di installazione, creo un backup della Cartella Reports Pers in Pers+TimeStamp")
                    ' RenameDirectory takes only the new name, not a path, so the folder stays
                    ' beside the original. The suffix joins year, month, day, hour, minute and
                    ' second without padding, and the rename throws if a folder of that name
                    ' already exists.
                    My.Computer.FileSystem.RenameDirectory(ModuloStandard.DirReport & "\Pers", "Pers_V" & sVersioneRilevata & "_" & Now.Year & Now.Month & Now.Day & Now.Hour & Now.Minute & Now.Second)

                End If

            End If
            '-----------------------

            If ModuloStandard.TipoInstallazione = "S" Then

                'STEP5 Verifico e copio L'intera cartella contenete i report Personalizzati dal CD in NORTALIA\RPT\Pers
                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 4, Verifica e copio L'intera cartella contenete i report Personalizzati dal CD in NORTALIA\RPT\Pers")
                ModuloStandard.Steps = "STEP5 verifico e copio L'intera cartella contenete i report Personalizzati dal CD in NORTALIA\RPT\Pers"
                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 5, Verifica e Copia report Personalizzati da Cd a disco fisso in corso ....."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()
                '************************************

                If Dir(ModuloStandard.UnitaCD & "OpPrelim\Reports\" & ModuloStandard.Matricola, FileAttribute.Directory) <> "" Then

                    'cartella dei report del CD esiste
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 5, Copia report Personalizzati da DVD a disco fisso")
                    ModuloStandard.Steps = "Passaggio 5, copia report Personalizzati da Cd a disco fisso"

                    ' CopyDirectory without the overwrite flag throws if a file already exists at
                    ' the target. Step 4 has already moved an existing Pers folder aside, so the
                    ' target is either new or absent.
                    My.Computer.FileSystem.CopyDirectory(ModuloStandard.UnitaCD & "OpPrelim\Reports\" & ModuloStandard.Matricola, ModuloStandard.DirReport & "\Pers")

                End If

            End If
            '-----------------------

            'STEP6 aggiorno o creo il file key con le varie Versioni aggiornabili preesistenti
            If ModuloStandard.strKey <> "" Then

                ' Unlike steps 3, 4, 5, 8 and 9, the key file is written on client and server
                ' alike whenever an activation key was found.
                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, creazione chiave attivazione V" & sVersioneNuova & " su file BusinessV" & sVersioneNuova & ".key della directori locale ES:C:\Nortalia, solo se è presente la matricola sul file RILASCI.")
                ModuloStandard.Steps = "Passaggio 6, creazione chiave attivazione V" & sVersioneNuova

                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 6, creazione chiave attivazione su direttorio locale: " & sDirReport
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, verifico la presenza di un vecchio file BusinessV" & sVersioneNuova & ".key")

                ' Any key file from an earlier run is deleted first, so the writer below starts
                ' from nothing.
                If Dir(sDirReport & "\BusinessV" & sVersioneNuova & ".key", FileAttribute.Archive) <> "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, tento l'eliminazione di un vecchio file BusinessV" & sVersioneNuova & ".key")
                    Kill(sDirReport & "\BusinessV" & sVersioneNuova & ".key")

                End If

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, creo un File KEY (presente in locale ES: C:\Nortalia) nuova chiave di attivazione V" & sVersioneNuova & " che verrà lanciata a fine elaborazione solamente se tutto è andato bene")
                ModuloStandard.sFileReg = sDirReport & "\BusinessV" & sVersioneNuova & ".key"
                ' The old key file was deleted just above, so append mode still starts an empty
                ' file. By default StreamWriter writes UTF-8 without a byte order mark.
                tw = New System.IO.StreamWriter(ModuloStandard.sFileReg, True)

                ' The key file is a "[KeyVersion2.0]" header followed by "Name"="value" lines
                ' ending in CR LF. Values are written unescaped, so none may contain a double
                ' quote or a line break.
                tw.Write("[KeyVersion2.0]" & Chr(13) & Chr(10))
                ' Example: a key value ABC becomes the line "Actkey"="ABC" followed by CR LF, with
                ' the value placed between the quotes unchanged.
                tw.Write("" & Chr(34) & "Actkey" & Chr(34) & "=" & Chr(34) & ModuloStandard.strKey & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "AltreOpzioni" & Chr(34) & "=" & Chr(34) & ModuloStandard.AltreOpzioni & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "CittaLic" & Chr(34) & "=" & Chr(34) & ModuloStandard.CittaLicenziatario & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "Matricola" & Chr(34) & "=" & Chr(34) & ModuloStandard.Matricola & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "Moduli" & Chr(34) & "=" & Chr(34) & ModuloStandard.strModuli & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "ModuliExt" & Chr(34) & "=" & Chr(34) & ModuloStandard.strModuliExt & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "ModuliSup" & Chr(34) & "=" & Chr(34) & ModuloStandard.strModuliSup & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "ModuliSupExt" & Chr(34) & "=" & Chr(34) & ModuloStandard.strModuliSupExt & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "ModuliPtn" & Chr(34) & "=" & Chr(34) & ModuloStandard.strModuliPtn & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "ModuliPtnExt" & Chr(34) & "=" & Chr(34) & ModuloStandard.strModuliPtnExt & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "Multikey" & Chr(34) & "=" & Chr(34) & ModuloStandard.Multkey & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "NomeLic" & Chr(34) & "=" & Chr(34) & ModuloStandard.NomeLicenziatario & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "PartitaIva" & Chr(34) & "=" & Chr(34) & ModuloStandard.PIva & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "ItemAcquistati" & Chr(34) & "=" & Chr(34) & ModuloStandard.ItemAcquistati & Chr(34) & Chr(13) & Chr(10))
                tw.Write("" & Chr(34) & "MacroAcquistati" & Chr(34) & "=" & Chr(34) & ModuloStandard.MacroAcquistati & Chr(34) & Chr(13) & Chr(10))
                ' TipoKey closes the block of values taken from REGEDIT and the release file.
                ' Lines from Rivend.key, if present, are appended after it in the same file.
                tw.Write("" & Chr(34) & "TipoKey" & Chr(34) & "=" & Chr(34) & ModuloStandard.TipoKey & Chr(34) & Chr(13) & Chr(10))

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, verifica presenza file DVD\OpPrelim\Rivend.key per attingere i dati del rivenditore.")

                If Dir(ModuloStandard.UnitaCD & "OpPrelim\Rivend.key", FileAttribute.Archive) <> "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, copio in loclae il file Rivend.key.")
                    ' The media copy of Rivend.key is first placed in the Dir folder and read from
                    ' there. The local copy is left in place after reading.
                    FileCopy(ModuloStandard.UnitaCD & "OpPrelim\Rivend.key", sDirReport & "\Rivend.key")

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, apro il file Rivend.key locale.")
                    ' OpenFLConf is reused for Rivend.key. The CFG reader was closed long before,
                    ' so nothing else is open on this variable.
                    OpenFLConf = New System.IO.StreamReader(sDirReport & "\Rivend.key")

                    strRiga = OpenFLConf.ReadLine

                    ' ReadLine returns Nothing at the end of the file, which ends the loop. Empty
                    ' lines are dropped, and every other line is appended unchanged, followed by
                    ' CR LF.
                    While Not strRiga Is Nothing

                        If strRiga <> "" Then

                            tw.Write(strRiga & Chr(13) & Chr(10))

                        End If

                        strRiga = OpenFLConf.ReadLine

                    End While

                    OpenFLConf.Close()

                End If

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, chiudo il file di testo Chiave di attivazioen BusinessVXX.KEY")
                ' The writer must be flushed and closed before setup reads the file and
                ' before it is copied to DirAgg\Setup.
                tw.Flush()
                tw.Close()

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 6, fine step")
                '----------------------------------------------------------------

            End If
            '-----------------------

            'STEP7 verifico presenza files DBManagerNET*.CFG da rinominare in INI per vecchi archivi 
            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 7, verifica presenza files DBManagerNET_xxxxxx.CFG da rinominare in INI per esegienze del Setup NTS.")
            ' Step 7 runs on every install type and works only on the top level of the profile
            ' folder.
            StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 7, Rilevazione vecchi files CFG"
            StBar.Refresh()
            ModuloStandard.Steps = "Passaggio 7, verifica presenza files DBManagerNET_xxxxxx.CFG da rinominare in INI per esegienze del Setup NTS."

            drprofilo = New System.IO.DirectoryInfo(sDirScript & "\")
            afiprofilo = drprofilo.GetFiles()
            For Each Fileprofilo In afiprofilo

                ' This applies to any DBManagerNET_*.CFG in the profile folder, on client and
                ' server alike. A .ini of the same name is deleted first because Rename fails when
                ' the target exists. Example: DBManagerNET_ARC.CFG becomes DBManagerNET_ARC.ini.
                If UCase(Mid(Fileprofilo.Name, 1, 13)) = "DBMANAGERNET_" And UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 4)) = ".CFG" Then

                    ' The target name is the original minus its last four characters, plus .ini,
                    ' so the base name keeps its original case.
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 7, rilevato file " & Fileprofilo.Name & " da rinominare, tento la rinomina in " & sDirScript & "\" & Mid(Fileprofilo.Name, 1, Len(Fileprofilo.Name) - 4) & ".ini")

                    If System.IO.File.Exists(sDirScript & "\" & Mid(Fileprofilo.Name, 1, Len(Fileprofilo.Name) - 4) & ".ini") = True Then

                        Kill(sDirScript & "\" & Mid(Fileprofilo.Name, 1, Len(Fileprofilo.Name) - 4) & ".ini")

                    End If

                    Rename(sDirScript & "\" & Fileprofilo.Name, sDirScript & "\" & Mid(Fileprofilo.Name, 1, Len(Fileprofilo.Name) - 4) & ".ini")

                End If

            Next Fileprofilo

            ' Step 8 is server-only and reuses ListaDB, so the archive and every listed company
            ' database are visited in the same order as the backups.
            If ModuloStandard.TipoInstallazione = "S" Then


                'STEP8 elimino le tabelle SCUDO dagli archivi
                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 8, Elimino se presenti le tabelle Obsolete di collegamento a SCUDO")
                ModuloStandard.Steps = "Passaggio 8, Elimino se presenti le tabelle Obsolete di collegamento a SCUDO" & Chr(34)
                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 3, Salvataggio Archivi Gestionale DORLEZO in corso ATTENDERE!!....."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 8, Ciclo tutto l'array precedentemente preparato con tutte le AZIENDE ed ARCPROC che sarà da escludere")

                ' Same bound as step 3, so the trailing empty slot of ListaDB is skipped. Each
                ' Drop call receives that database's own connection string.
                For iDb As Integer = 0 To UBound(ModuloStandard.ListaDB) - 1

                    ' NomeDb is set only for the log and status lines. The drop calls themselves
                    ' receive just the connection string.
                    ModuloStandard.NomeDb = ModuloStandard.ListaDB(iDb).CdDB


                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 8, tento di eliminare le tabelel SCUDO per il DB: " & ModuloStandard.NomeDb & " in corso ATTENDERE!!!....")

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 8, tento di eliminare le tabelel SCUDO per il DB: " & ModuloStandard.NomeDb & " in corso ATTENDERE!!!...."
                    System.Windows.Forms.Application.DoEvents()
                    StBar.Refresh()

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 8, Stringa di connessione: " & ModuloStandard.ListaDB(iDb).StringaConn)

                    DropTableHHSCUDO1(ModuloStandard.ListaDB(iDb).StringaConn)
                    DropTableHHSCUDO2(ModuloStandard.ListaDB(iDb).StringaConn)
                    DropTableHHSCUDO3(ModuloStandard.ListaDB(iDb).StringaConn)
                    DropTableHHSCUDO4(ModuloStandard.ListaDB(iDb).StringaConn)
                    DropTableHHMBASE(ModuloStandard.ListaDB(iDb).StringaConn)
                    DropTableHHMCLIFOR(ModuloStandard.ListaDB(iDb).StringaConn)
                    DropTableHHMIVA(ModuloStandard.ListaDB(iDb).StringaConn)
                    DropTableHHMOPER(ModuloStandard.ListaDB(iDb).StringaConn)

                Next

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 3, FINITO.")

            End If

            '-----------------------

            If ModuloStandard.TipoInstallazione = "S" Then

                'STEP9 Verifico e Copio L'intera cartella contenete i componenti Personalizzati dal CD\WEB in NORTALIA\AGG\Pers
                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, Verifico e Copio L'intera cartella contenete i componenti Personalizzati dal CD\WEB in NORTALIA\AGG\Pers")
                ModuloStandard.Steps = "STEP9 Verifico e Copio L'intera cartella contenete i componenti Personalizzati dal CD in NORTALIA\AGG\Pers"
                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 9, Verifica e Copia componenti Personalizzati da Cd a disco fisso in corso ....."
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()
                '************************************************************************************************
                If Dir(ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola, FileAttribute.Directory) <> "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, Copia componenti Personalizzati da DVD\WEB a disco fisso")
                    ModuloStandard.Steps = "Passaggio 9, copia componenti Personalizzati da Cd a disco fisso"

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, ricerco gli eventuali componenti personalizzati all'interno della sottocartella ..\AggPers\XXXXmatricolaXXX  : " & ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola)
                    ModuloStandard.Steps = "Passaggio 9, ricerco e copio gli eventuali componenti personalizzati all'interno della sottocartella ..\AggPers\XXXXmatricolaXXX  : " & ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola

                    If Dir(ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola, FileAttribute.Directory) <> "" Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, cartella componenti personalizzati trovata su supporto esterno, procedo alla copia in locale")

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 9, Copio files componenti personalizzati, ATTENDERE!!!!"
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()


                        ' Only files directly inside the per-serial folder are handled. Subfolders
                        ' are ignored.
                        drprofilo = New System.IO.DirectoryInfo(ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola & "\")
                        afiprofilo = drprofilo.GetFiles()
                        ' Each file is dispatched by its extension, compared in upper case. Module
                        ' files, script files, and library or symbol files each have their own
                        ' targets, and any other extension is skipped.
                        For Each Fileprofilo In afiprofilo

                            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, sto processando il file personalizzato : " & Fileprofilo.Name)
                            StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 9, sto processando il file personalizzato : " & Fileprofilo.Name & ", ATTENDERE!!!!"
                            StBar.Refresh()
                            System.Windows.Forms.Application.DoEvents()

                            'MODULI 

                            If UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 6)) = ".MODXP" Or UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 6)) = ".MODXV" Then

                                ' An existing file of the same name is renamed with a timestamp
                                ' suffix before copying. The copy never overwrites it, and the old
                                ' version stays beside the new one.
                                If Dir(sDirScript & "\" & Fileprofilo.Name, FileAttribute.Normal) <> "" Then

                                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, Stò rinominando il file : " & sDirScript & "\" & Fileprofilo.Name)

                                    ' Example: ARC.MODXP becomes ARC.MODXP_ followed by the year,
                                    ' month, day, hour, minute and second as unpadded numbers.
                                    Rename(sDirScript & "\" & Fileprofilo.Name, sDirScript & "\" & Fileprofilo.Name & "_" & Now.Year & Now.Month & Now.Day & Now.Hour & Now.Minute & Now.Second)

                                End If

                                'Copio l'eventuale Personalizzazione MODULO 
                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, copio il file Personalizzato su disco locale : " & sDirScript & "\" & Fileprofilo.Name)
                                ' Module files are placed in two folders, the profile folder and
                                ' DirAgg\PERS, each preceded by its own backup rename.
                                FileCopy(ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola & "\" & Fileprofilo.Name, sDirScript & "\" & Fileprofilo.Name)

                                If Dir(ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name, FileAttribute.Normal) <> "" Then

                                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, Stò rinominando il file : " & ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name)

                                    Rename(ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name, ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name & "_" & Now.Year & Now.Month & Now.Day & Now.Hour & Now.Minute & Now.Second)

                                End If

                                'Copio l'eventuale Personalizzazione MODULO 
                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, copio il file Personalizzato su disco locale : " & ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name)
                                ' FileCopy does not create folders, so DirAgg\PERS must already
                                ' exist. Otherwise it throws, and the Catch block reports step 9.
                                FileCopy(ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola & "\" & Fileprofilo.Name, ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name)

                                'Copio l'eventuale Personalizzazione SCRIPT
                            ElseIf UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 4)) = ".INI" Or UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 4)) = ".NTS" Then

                                ' Script files go only to the SCRIPT subfolder of the Dir folder,
                                ' which must already exist for the copy to succeed.
                                If Dir(sDirReport & "\SCRIPT\" & Fileprofilo.Name, FileAttribute.Normal) <> "" Then

                                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, Stò rinominando il file : " & sDirReport & "\SCRIPT\" & Fileprofilo.Name)

                                    Rename(sDirReport & "\SCRIPT\" & Fileprofilo.Name, sDirReport & "\SCRIPT\" & Fileprofilo.Name & "_" & Now.Year & Now.Month & Now.Day & Now.Hour & Now.Minute & Now.Second)

                                End If

                                'Copio l'eventuale Personalizzazione di script

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, copio il file Personalizzato su disco locale : " & sDirReport & "\SCRIPT\" & Fileprofilo.Name)
                                FileCopy(ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola & "\" & Fileprofilo.Name, sDirReport & "\SCRIPT\" & Fileprofilo.Name)

                                'copio eventuali componenti Personalizzati per il USERGAMMA
                            ElseIf UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 4)) = ".DLL" Or UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 4)) = ".PDB" Then

                                ' Library and symbol files go only to DirAgg\PERS, with the same
                                ' timestamp rename of any existing copy.
                                If Dir(ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name, FileAttribute.Normal) <> "" Then

                                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, Stò rinominando il file : " & ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name)

                                    Rename(ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name, ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name & "_" & Now.Year & Now.Month & Now.Day & Now.Hour & Now.Minute & Now.Second)

                                End If

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 9, copio il file Personalizzato su disco locale : " & ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name)
                                ' The source path is rebuilt from UnitaCD and the serial rather
                                ' than taken from the FileInfo, so it stays consistent with the
                                ' folder scanned above.
                                FileCopy(ModuloStandard.UnitaCD & "OpPrelim\AggPers\" & ModuloStandard.Matricola & "\" & Fileprofilo.Name, ModuloStandard.DirAgg & "\PERS\" & Fileprofilo.Name)

                            End If

                        Next Fileprofilo

                        drprofilo = Nothing
                        afiprofilo = Nothing

                    End If

                    '------------------------------------------------------------------------------------

                End If

            End If

            '-----------------------

            If ModuloStandard.Parametro2 <> "NOSETUP" Then

                ' Only Parametro2 equal to NOSETUP skips all of step 11. The run then ends with
                ' the manual-completion message in the Else branch.
                ModuloStandard.Steps = "Passaggio 11, predisposizione lancio Setup con relativa conversione archivi"
                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, predisposizione lancio Setup con relativa conversione archivi"
                StBar.Refresh()
                System.Windows.Forms.Application.DoEvents()

                ' The question is asked on client and server alike. Answering No leaves every
                ' earlier change in place and the form open.
                ModuloStandard.Risp = MessageBox.Show("Passaggi di preparazione ambiente conclusa, procedere con lancio del Setup di Installazione Aggiornamento Business ?", "Conferma lancio setup aggiornamento", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Passaggi di preparazione ambiente conclusa, procedere con lancio del Setup di Installazione Aggiornamento Business ?")

                If ModuloStandard.Risp = vbNo Then

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Aggiornamento interrotto"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If

                If ModuloStandard.TipoInstallazione = "S" Then

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, Verifico l'esistenza ed eventualmente elimino vecchi file *.MODXV1 da APPDIR Server e sottocartelle, Per evitare problemi con il BusAdmintools, che verrà lanciato solo in aggironamento strutura e non dati"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    ModuloStandard.Steps = "Passaggio 11, Verifico l'esistenza ed eventualmente elimino vecchi file *.MODXV1 da APPDIR Server e sottocartelle, Per evitare problemi con il BusAdmintools, che verrà lanciato solo in aggironamento strutura e non dati"

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Verifico l'esistenza ed eventualmente elimino vecchi file *.MODXV1 da APPDIR Server e sottocartelle, Per evitare problemi con il BusAdmintools, che verrà lanciato solo in aggironamento strutura e non dati")

                    ' On the server only, leftover ARCPROC and PROVA .MODXV1 files are removed
                    ' from the profile folder, from DirAgg and from DirAgg\PERS.
                    If Dir(sDirScript & "\ARCPROC.MODXV1", FileAttribute.Archive) <> "" Then Kill(sDirScript & "\ARCPROC.MODXV1")
                    If Dir(sDirScript & "\PROVA.MODXV1", FileAttribute.Archive) <> "" Then Kill(sDirScript & "\PROVA.MODXV1")
                    If Dir(ModuloStandard.DirAgg & "\ARCPROC.MODXV1", FileAttribute.Archive) <> "" Then Kill(ModuloStandard.DirAgg & "\ARCPROC.MODXV1")
                    If Dir(ModuloStandard.DirAgg & "\PROVA.MODXV1", FileAttribute.Archive) <> "" Then Kill(ModuloStandard.DirAgg & "\PROVA.MODXV1")
                    If Dir(ModuloStandard.DirAgg & "\PERS\ARCPROC.MODXV1", FileAttribute.Archive) <> "" Then Kill(ModuloStandard.DirAgg & "\PERS\ARCPROC.MODXV1")
                    If Dir(ModuloStandard.DirAgg & "\PERS\PROVA.MODXV1", FileAttribute.Archive) <> "" Then Kill(ModuloStandard.DirAgg & "\PERS\PROVA.MODXV1")

                End If

                ' Server and client look for the setup in different places. The server reads only
                ' the media, while the client prefers the shared copy.
                If ModuloStandard.TipoInstallazione = "S" Then

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, Verifico la presenza del Setup nel direttorio Business o nella cartella temporanea di scompattamento pacchetto WEB"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    ModuloStandard.Steps = "Passaggio 11, Verifico la presenza del Setup nel direttorio Business o nella cartella temporanea di scompattamento pacchetto WEB"

                    ' If the media has no Business folder, the message is shown but the run
                    ' continues. Sourcefile stays empty and the check before the setup aborts.
                    If Dir(ModuloStandard.UnitaCD & "Business", FileAttribute.Directory) <> "" Then

                        drprofilo = New System.IO.DirectoryInfo(ModuloStandard.UnitaCD & "Business")
                        afiprofilo = drprofilo.GetFiles()
                        For Each Fileprofilo In afiprofilo

                            ' Both file names are searched for in the same pass. If several files
                            ' match, the one GetFiles returns last wins.
                            If UCase(Mid(Fileprofilo.Name, 1, 7)) = "BUSCUBE" And UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 9)) = "SETUP.EXE" Then

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, rilevato file " & Fileprofilo.Name & " da utilizzare per il lancio del Setup")
                                Sourcefile = ModuloStandard.UnitaCD & "Business\" & Fileprofilo.Name

                            End If

                            ' The switch file must be named BUSSETUP.INI, in any letter case. Its
                            ' last active line supplies extra switches for the setup.
                            If UCase(Fileprofilo.Name) = "BUSSETUP.INI" Then

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, rilevato file " & Fileprofilo.Name & " da utilizzare per il lancio del Setup")
                                sFileBusSetup = ModuloStandard.UnitaCD & "Business\" & Fileprofilo.Name

                            End If

                        Next Fileprofilo

                    Else

                        MsgBox("ATTENZIONE!!!, Cartella \Business conentenente il Setup non rilevata sul supporto di installazione, contattare assistenza tecnica Nortalia, processo abortito", vbCritical)

                    End If

                Else

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, Verifico la presenza del Setup (Client) via rete nel direttorio condiviso ..\AGG\SETUP o su DVD"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    ModuloStandard.Steps = "Passaggio 11, Verifico la presenza del Setup via rete nel direttorio condiviso ..\AGG\SETUP o su DVD"
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Verifico la presenza del Setup via rete nel direttorio condiviso ..\AGG\SETUP o su DVD")

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Tento di rintracciare il Setup lato Client nel direttorio: " & ModuloStandard.DirAgg & "\SETUP oppure in: " & ModuloStandard.UnitaCD & "Business")

                    ' A client looks first in DirAgg\SETUP, the shared copy a server run fills
                    ' after its own setup, and only then on the media.
                    If Dir(ModuloStandard.DirAgg & "\SETUP", FileAttribute.Directory) <> "" Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Rintracciato direttorio: " & ModuloStandard.DirAgg & "\SETUP")
                        drprofilo = New System.IO.DirectoryInfo(ModuloStandard.DirAgg & "\SETUP")
                        afiprofilo = drprofilo.GetFiles()
                        For Each Fileprofilo In afiprofilo

                            If UCase(Mid(Fileprofilo.Name, 1, 7)) = "BUSCUBE" And UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 9)) = "SETUP.EXE" Then

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, rilevato file " & Fileprofilo.Name & " da utilizzare per il lancio del Setup lato Client, From Directory: " & ModuloStandard.DirAgg & "\SETUP")
                                Sourcefile = ModuloStandard.DirAgg & "\SETUP\" & Fileprofilo.Name

                            End If

                            If UCase(Fileprofilo.Name) = "BUSSETUP.INI" Then

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, rilevato file " & Fileprofilo.Name & " da utilizzare per il lancio del Setup, From Directory: " & ModuloStandard.DirAgg & "\SETUP")
                                sFileBusSetup = ModuloStandard.DirAgg & "\SETUP\" & Fileprofilo.Name

                            End If

                        Next Fileprofilo


                    ElseIf Dir(ModuloStandard.UnitaCD & "Business", FileAttribute.Directory) <> "" Then

                        AggiungiLogFile(ModuloStandard.strFileLog, "Passaggio 11, Rintracciato direttorio: " & ModuloStandard.UnitaCD & "Business")
                        drprofilo = New System.IO.DirectoryInfo(ModuloStandard.UnitaCD & "Business")
                        afiprofilo = drprofilo.GetFiles()
                        For Each Fileprofilo In afiprofilo

                            If UCase(Mid(Fileprofilo.Name, 1, 7)) = "BUSCUBE" And UCase(Microsoft.VisualBasic.Right(Fileprofilo.Name, 9)) = "SETUP.EXE" Then

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, rilevato file " & Fileprofilo.Name & " da utilizzare per il lancio del Setup, From Directory: " & ModuloStandard.UnitaCD & "Business")
                                Sourcefile = ModuloStandard.UnitaCD & "Business\" & Fileprofilo.Name

                            End If

                            If UCase(Fileprofilo.Name) = "BUSSETUP.INI" Then

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, rilevato file " & Fileprofilo.Name & " da utilizzare per il lancio del Setup, From Directory: " & ModuloStandard.UnitaCD & "Business")
                                sFileBusSetup = ModuloStandard.UnitaCD & "Business\" & Fileprofilo.Name

                            End If

                        Next Fileprofilo

                    Else

                        ' With neither folder found, both file names stay empty, and the check
                        ' just below aborts the run.
                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Non rintracciato alcun direttorio di rete o DVD per lanciare il Setup sul Client")
                        sFileBusSetup = ""

                    End If

                End If

                ' A setup file is required. The switch file is checked separately next, so a
                ' folder holding only one of the two still aborts.
                If Sourcefile = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Programma Setup Business non rilevato su supporto di installazione o rete, contattare assistenza tecnica DORLEZO, processo abortito")

                    MsgBox("ATTENZIONE!!!!, Programma Setup Business non rilevato su supporto di installazione o rete, contattare assistenza tecnica DORLEZO, processo abortito.", vbCritical, "Processo Abortito")

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                End If

                If sFileBusSetup = "" Then

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, File Bussetp.ini non rilevato su supporto di installazione o rete, contattare assistenza tecnica DORLEZO, processo abortito")

                    MsgBox("ATTENZIONE!!!!, Passaggio 11, File Bussetp.ini non rilevato su supporto di installazione o rete, contattare assistenza tecnica DORLEZO, processo abortito.", vbCritical, "Processo Abortito")

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    Exit Sub

                Else

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, conformazione stringa per parametri lancio Setup in corso (" & Sourcefile & ")."
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    ModuloStandard.Steps = "Passaggio 11, conformazione stringa per parametri lancio Setup in corso (" & Sourcefile & ")."

                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, conformazione stringa per parametri lancio Setup in corso (" & Sourcefile & ")")

                    ' /FILEKEY is added only when the serial number was found in the release file.
                    If ModuloStandard.KeyRilasciTrovata = True Then

                        ' Example: profile PROF1 in C:\App gives /FILEPROFILO="C:\App\PROF1.CFG",
                        ' followed by /FILEKEY pointing at the key file in the Dir folder.
                        myargsSetup = "/FILEPROFILO=" & Chr(34) & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG" & Chr(34) & " /FILEKEY=" & Chr(34) & sDirReport & "\BusinessV" & sVersioneNuova & ".key" & Chr(34)
                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Lancio il file Setup di Business, riga di comando: " & myargsSetup)

                    Else

                        ' Without a matched serial only the profile switch is passed, and any
                        ' activation key has to be loaded manually, as the earlier prompt warned.
                        myargsSetup = "/FILEPROFILO=" & Chr(34) & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG" & Chr(34)
                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Lancio il file Setup Business, riga di comando: " & myargsSetup)

                    End If

                    '************************************
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, Apro il file bussetup.ini per leggerne il contenuto.")
                    ' The switch file is read to its end. strRiga2 starts empty, so a file with no
                    ' active line adds nothing after myargsSetup.
                    OpenFLSetup = New System.IO.StreamReader(sFileBusSetup)
                    strRiga = OpenFLSetup.ReadLine
                    ' Only the last line that is neither blank nor starts with "#" in the first
                    ' column is kept. It supplies the extra setup switches appended after myargsSetup.
                    ' A "#" preceded by spaces is not treated as a comment.
                    While Not strRiga Is Nothing

                        ' Example: for the lines "#x", "/A /B" and "/C", strRiga2 ends as "/C",
                        ' and "/A /B" is not used.
                        If Mid(strRiga, 1, 1) <> "#" And Trim(strRiga) <> "" Then

                            strRiga2 = Trim(strRiga)
                            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, rilevata riga di comando di Setup su file Bussetup.ini :" & strRiga2)

                        End If

                        strRiga = OpenFLSetup.ReadLine

                    End While

                    OpenFLSetup.Close()

                    '************************************

                    StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, lancio Setup tramite la seguente stringa: " & Sourcefile & " " & myargsSetup & " " & strRiga2
                    StBar.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    ModuloStandard.Steps = "Passaggio 11, lancio Setup tramite la seguente stringa: " & Sourcefile & " " & myargsSetup & " " & strRiga2
                    AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, lancio Setup tramite la seguente stringa: " & Sourcefile & " " & myargsSetup & " " & strRiga2)

                    ' Exit codes use the same grouping as the fresh install: 0 and unlisted codes
                    ' continue without a prompt. Yes is the default answer to continue after an
                    ' error.
                    myprocess = System.Diagnostics.Process.Start(Sourcefile, myargsSetup & " " & strRiga2)
                    ' The arguments are the profile and key switches, a space, and the line from
                    ' the switch file. An empty line leaves only a trailing space.
                    ' WaitForInputIdle and WaitForExit block the UI thread as in the fresh-install
                    ' branch.
                    myprocess.WaitForInputIdle()
                    myprocess.WaitForExit()

                    exitcode = myprocess.ExitCode()

                    If exitcode = 1 Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "ATTENZIONE!!!!, Passaggio 11, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitcode & " (l'installazione è stata interrotta nella fase iniziale, consultare il file di log dove sono indicate le cause), contattare assistenza tecnica DORLEZO, processo abortito.")

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        If MessageBox.Show("ATTENZIONE!!!!, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitcode & " (l'installazione è stata interrotta nella fase iniziale, consultare il file di log dove sono indicate le cause), contattare assistenza tecnica DORLEZO, vuoi comunque continuare l'elaborazione (sconsigliato) ignorando l'anomalia?." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                            Exit Sub

                        End If

                    ElseIf exitcode = 2 Or exitcode = 5 Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "ATTENZIONE!!!!, Passaggio 11, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitcode & " (l'operatore ha interrotto l'installazione, premendo il pulsante Annulla o Termina), contattare assistenza tecnica DORLEZO, processo abortito.")


                        StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        If MessageBox.Show("ATTENZIONE!!!!, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitcode & " (l'operatore ha interrotto l'installazione, premendo il pulsante Annulla o Termina), contattare assistenza tecnica DORLEZO, vuoi comunque continuare l'elaborazione (sconsigliato) ignorando l'anomalia?." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                            Exit Sub

                        End If

                    ElseIf exitcode = 3 Or exitcode = 4 Or exitcode = 6 Or exitcode = 7 Or exitcode = 8 Then

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "ATTENZIONE!!!!, Passaggio 11, sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitcode & " (l'installazione è stata interrotta per un errore interno, consultare il file di log dove sono indicate le cause), contattare assistenza tecnica DORLEZO, processo abortito.")

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        If MessageBox.Show("ATTENZIONE!!!!,sono emerse anomalia durante l'esecuzione del Setup, il codice di errore restituito è : " & exitcode & " (l'installazione è stata interrotta per un errore interno, consultare il file di log dove sono indicate le cause), contattare assistenza tecnica DORLEZO, vuoi comunque continuare l'elaborazione (sconsigliato) ignorando l'anomalia?." & Chr(13) & Chr(13) & "Continuare l'elaborazione ?", "Conferma processo", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.No Then

                            Exit Sub

                        End If


                    End If

                    '------------------------------------------------------------------------------------------------------
                    If ModuloStandard.TipoInstallazione = "S" Then

                        ' The shared Setup copy is refreshed only on a server, and only after its
                        ' own setup has returned and any error prompt was answered Yes.
                        ModuloStandard.Steps = "Passaggio 11, copia cartella Setup su percorso condiviso su Server per futuri utilizzi dai Client"

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, copia cartella Setup su percorso condiviso su Server per futuri utilizzi dai Client (..\Agg\Setup)"
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, copia cartella Setup su percorso condiviso su Server per futuri utilizzi dai Client")

                        ' The server refreshes DirAgg\Setup from the media only after its own
                        ' setup has run, so clients later read the same package. The key file is
                        ' copied beside it.
                        If Dir(ModuloStandard.UnitaCD & "Business", FileAttribute.Directory) <> "" Then

                            ' When DirAgg\Setup exists, it is deleted and then recreated by the
                            ' copy. Otherwise MkDir creates it first, which requires DirAgg itself
                            ' to exist.
                            If Dir(ModuloStandard.DirAgg & "\Setup", FileAttribute.Directory) <> "" Then

                                ModuloStandard.Steps = "Passaggio 11, tento di eliminare la vecchia cartella SetupBusiness in locale"

                                StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, tento di eliminare la vecchia cartella ..\Agg\Setup in locale"
                                StBar.Refresh()
                                System.Windows.Forms.Application.DoEvents()
                                'cancello cartella e procedo alla copia
                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, tento di eliminare la vecchia cartella ..\AGG\SETUP in locale")

                                ' Deleting the old folder first keeps files from an earlier
                                ' package out of the new copy.
                                My.Computer.FileSystem.DeleteDirectory(ModuloStandard.DirAgg & "\Setup", FileIO.DeleteDirectoryOption.DeleteAllContents)

                            Else

                                MkDir(ModuloStandard.DirAgg & "\Setup")

                            End If

                            ModuloStandard.Steps = "Passaggio 11, tento di copiare la cartella Business dal supporto esterno al disco locale"

                            StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, ATTENDERE, copia della cartella Setup Business dal supporto esterno al disco locale"
                            StBar.Refresh()
                            System.Windows.Forms.Application.DoEvents()
                            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, tento di copiare la cartella Setup Business dal supporto esterno al disco locale del Server (..\Agg\Setup)")

                            ' CopyDirectory copies the media's setup folder, subfolders included,
                            ' and overwrites names already present.
                            My.Computer.FileSystem.CopyDirectory(ModuloStandard.UnitaCD & "Business", ModuloStandard.DirAgg & "\Setup", True)

                            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, ultimata copia file Setup Business in locale sul Server (..\Agg\Setup)")

                            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, tento di copiare (se esiste) per utilizzi futuri la chiave di attivazione anche nel direttorio ..\Agg\Setup")

                            ' The key file is copied only if step 6 wrote it, so a run without an
                            ' activation key leaves no key in the shared folder.
                            If Dir(sDirReport & "\BusinessV" & sVersioneNuova & ".key", FileAttribute.Archive) <> "" Then

                                FileCopy(sDirReport & "\BusinessV" & sVersioneNuova & ".key", ModuloStandard.DirAgg & "\Setup\BusinessV" & sVersioneNuova & ".key")

                                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, copia file Key eseguita")

                            End If

                        End If

                    End If
                    '------------------------------------------------------------------------------------------------------

                    If ModuloStandard.TipoInstallazione = "S" Then

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, conformazione stringa parametri e lancio pacchetto Aggiornamenti.exe  in corso."
                        StBar.Refresh()
                        System.Windows.Forms.Application.DoEvents()

                        ModuloStandard.Steps = "Passaggio 11, conformazione stringa parametri e lancio pacchetto Aggiornamenti.exe  in corso."

                        AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, conformazione stringa parametri e lancio pacchetto Aggiornamenti.exe in corso.")

                        ' The update package runs only on a server. A client run ends after its
                        ' setup without it.
                        If System.IO.File.Exists(ModuloStandard.UnitaCD & "AGG\Aggiornamenti.exe") = False Then

                            AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, File Aggiornamenti.exe non rilevato su supporto di installazione, contattare assistenza tecnica DORLEZO, processo abortito")

                            MsgBox("ATTENZIONE!!!!, File Aggiornamenti.exe non rilevato su supporto di installazione, contattare assistenza tecnica DORLEZO, processo abortito", vbCritical, "Processo Abortito")

                            StBar.Items.Item("ToolStripStatusLabel").Text = "Elaborazione Interrotta"
                            StBar.Refresh()
                            System.Windows.Forms.Application.DoEvents()

                            Exit Sub

                        End If

                        ' Same administrator switches as the fresh-install path, plus the profile
                        ' CFG.
                        myargs = "/FILEPROFILO=" & Chr(34) & sDirScript & "\" & ModuloStandard.ProfiloBus & ".CFG" & Chr(34) & " /UTENTEAMMINISTRATORE=" & Chr(34) & "nts" & Chr(34) & " /PASSWORDAMMINISTRATORE=" & Chr(34) & "ADMIN_PASSWORD_PLACEHOLDER" & Chr(34)

                        StBar.Items.Item("ToolStripStatusLabel").Text = "Passaggio 11, procedo al lancio del pacchetto Aggiornamenti.exe tramite il seguente comando: " & ModuloStandard.UnitaCD & "AGG\Aggiornamenti.exe " & myargs

                        ' Shell waits with no timeout (-1) until the package exits. Its exit code
                        ' is not read.
                        Shell(Chr(34) & ModuloStandard.UnitaCD & "AGG\Aggiornamenti.exe" & Chr(34) & " " & myargs, AppWinStyle.MaximizedFocus, True, -1)

                    End If

                End If

                ' This message is shown after setup whatever exit code was returned, provided any
                ' error prompt was answered Yes.
                MsgBox("Esecuzione ultimata, si consiglia di aprire il gestionale controllando che tutto funzioni regolarmente.", vbInformation, "Elaborazione Ultimata")

            Else

                ' With NOSETUP, the earlier preparation steps have already run, and the setup and
                ' package are left to the operator.
                AggiungiLogFile(ModuloStandard.strFileLog, Now() & ": " & "Passaggio 11, esecuzione ultimata correttamente, procedere manualmente con i rimanenti passaggi di aggiornamento Gestionale DORLEZO")
                StBar.Items.Item("ToolStripStatusLabel").Text = "Pronto"
                System.Windows.Forms.Application.DoEvents()
                MsgBox("Esecuzione ultimata correttamente, procedere manualmente con i rimanenti passaggi di aggiornamento Gestionale DORLEZO", vbInformation, "Elaborazione Ultimata")

            End If

            '************************

            AggiungiLogFile(ModuloStandard.strFileLog, "Pronto: Esecuzione ultimata.")

            ModuloStandard.Steps = "Pronto: Esecuzione ultimata."
            StBar.Items.Item("ToolStripStatusLabel").Text = "Pronto: Esecuzione ultimata."
            StBar.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' Only a complete run reaches Me.Close. Every early Exit Sub leaves the form open for
            ' another attempt.
            Me.Close()

        Catch ex As Exception

            ' Steps is updated before each phase, so this message names the phase that failed. New
            ' phases should set it as well.
            MessageBox.Show(" Errore durante l'esecuzione del processo di preparazione ambiente OpPreliminari, Errore: " & ex.Message & ", STEP: " & ModuloStandard.Steps, "Errore Op.Preliminari", MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' The bare exception message is logged first, then a timestamped line with the message
            ' and the phase held in Steps.
            AggiungiLogFile(ModuloStandard.strFileLog, ex.Message)

            AggiungiLogFile(ModuloStandard.strFileLog, Now & " Errore durante l'esecuzione del processo di preparazione ambiente OpPreliminari, Errore: " & ex.Message & ", STEP: " & ModuloStandard.Steps)

            ' The form stays open after an error, so the user can read the status and try again
            ' once the cause is dealt with.
            StBar.Items.Item("ToolStripStatusLabel").Text = "Emerso Problema, elaborazione interrotta"
            StBar.Refresh()

        Finally

            ' The cursor is reset on every path, including each Exit Sub inside the Try, because
            ' Finally always runs.
            Cursor = System.Windows.Forms.Cursors.Arrow

            ' An early Exit Sub or an error can leave the last connection open.
            If Not ModuloStandard.RpiConnection Is Nothing Then ModuloStandard.RpiConnection.Close()

        End Try

    End Sub

End Class
