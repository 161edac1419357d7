Imports OpPreliminari

''' <summary>Procedi on a profile, end to end against the SQL Server stand-in.</summary>
<Collection("Finestra")>
Public Class PreparazioneTests

    ''' <summary>
    ''' Table names of strDb from the catalogue query on sqlite_master, which the server behind
    ''' SQLSERVER_STANDIN has to answer.
    ''' </summary>
    Private Shared Function Tabelle(ByVal strDb As String) As List(Of String)
        Return Ambiente.Esegui(strDb, "SELECT name FROM sqlite_master WHERE type = 'table'").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToList()
    End Function

    <Fact>
    Public Sub Server_EsegueTuttiIPassaggi()
        ' Full environment with databases and Server value S; every dialog gets its default
        ' button.
        Using amb As New Ambiente(), dlg As New Dialoghi
            Dim frm = amb.Apri()
            frm.cmdProcedi.PerformClick()

            ' On success the form closes itself; on failure the assertion message lists every
            ' dialog seen.
            Assert.True(frm.IsDisposed, dlg.Tutti())
            ' BK_RPIV22 must hold one backup per database and nothing else, each named after its
            ' database followed by an underscore and ending .BAK: the archive, and the company
            ' shared by both AZIENDE rows.
            Dim bak = Directory.GetFiles(Path.Combine(amb.Cartella, "BK_RPIV22")).Select(Function(f) Path.GetFileName(f)).ToList()
            Assert.Contains(bak, Function(f) f.StartsWith(amb.Archivio & "_") AndAlso f.EndsWith(".BAK"))
            Assert.Contains(bak, Function(f) f.StartsWith(amb.Azienda & "_") AndAlso f.EndsWith(".BAK"))
            Assert.Equal(2, bak.Count)
            Assert.True(File.Exists(Path.Combine(amb.Cartella, "Manuali", "manuale.pdf")))
            ' The old Pers, holding vecchio.rpt, is renamed to a single Pers_V22_ folder, and a
            ' new Pers holds only the matricola's fattura.rpt from the medium.
            Assert.Single(Directory.GetDirectories(amb.Rpt, "Pers_V22_*"))
            Assert.Equal({"fattura.rpt"}, Directory.GetFiles(Path.Combine(amb.Rpt, "Pers")).Select(Function(f) Path.GetFileName(f)).ToArray())
            Dim chiave As String() = File.ReadAllLines(Path.Combine(amb.Cartella, "BusinessV23.key"))
            Assert.Equal("[KeyVersion2.0]", chiave(0))
            Assert.Equal("""Actkey""=""KEY-123""", chiave(1))
            Assert.Equal("""AltreOpzioni""=""ALTREOPZ_M123""", chiave(2))
            Assert.Equal("""CittaLic""=""CITTALIC_M123""", chiave(3))
            Assert.Equal("""TipoKey""=""TIPOKEY_M123""", chiave(16))
            Assert.Equal({"""Rivenditore""=""Rivenditore Test""", """TelRiv""=""051123"""}, chiave.Skip(17).ToArray())
            ' The old DBManagerNET_ARC profile is replaced by an .ini of the same name.
            Assert.True(File.Exists(Path.Combine(amb.Cartella, "DBManagerNET_ARC.ini")))
            Assert.False(File.Exists(Path.Combine(amb.Cartella, "DBManagerNET_ARC.CFG")))
            ' The two tables CreaDatabase appended are dropped, while a table from azienda.sql
            ' stays.
            Assert.DoesNotContain("HHSCUDO1", Tabelle(amb.Azienda))
            Assert.DoesNotContain("HHMIVA", Tabelle(amb.Azienda))
            Assert.Contains("artico", Tabelle(amb.Azienda))
            Assert.True(File.Exists(Path.Combine(amb.Agg, "PERS", "BNPERS.DLL")))
            ' The medium's setup gets profile and key first, then the switches of BUSSETUP.INI's
            ' last line.
            Dim setup As String = Ambiente.LogSetup(Ambiente.Media & "Business/BUSCUBE23SETUP.EXE")
            Assert.Contains("/FILEPROFILO=" & amb.Cartella & "\PROF1.CFG /FILEKEY=" & amb.Cartella & "\BusinessV23.key /SILENZIOSO /LINGUA=IT", setup)
            ' Setup and key are also left in Agg\Setup.
            Assert.True(File.Exists(Path.Combine(amb.Agg, "Setup", "BUSCUBE23SETUP.EXE")))
            Assert.True(File.Exists(Path.Combine(amb.Agg, "Setup", "BusinessV23.key")))
            Assert.Contains("/FILEPROFILO=" & amb.Cartella & "\PROF1.CFG /UTENTEAMMINISTRATORE=nts", Ambiente.LogSetup(Ambiente.Media & "AGG/Aggiornamenti.exe"))
            ' The installation log ends with the final status line.
            Assert.EndsWith("Pronto: Esecuzione ultimata." & Environment.NewLine, File.ReadAllText(Path.Combine(amb.Cartella, "OpPrelimNET.log")))
        End Using
    End Sub

    <Fact>
    Public Sub Client_SoloPassaggiComuniESetupDaDirAgg()
        ' Server value N takes the client path. A setup with its own BUSSETUP.INI is put in
        ' Agg\SETUP; the client runs that copy with /CLIENT instead of the medium's setup, and
        ' does not run Aggiornamenti at all.
        Using amb As New Ambiente(True, "N"), dlg As New Dialoghi
            Directory.CreateDirectory(Path.Combine(amb.Agg, "SETUP"))
            File.Copy(Ambiente.Media & "Business/BUSCUBE23SETUP.EXE", Path.Combine(amb.Agg, "SETUP", "BUSCUBE23SETUP.EXE"))
            File.WriteAllText(Path.Combine(amb.Agg, "SETUP", "BUSSETUP.INI"), "/CLIENT" & vbCrLf)
            Dim frm = amb.Apri()
            frm.cmdProcedi.PerformClick()

            Assert.True(frm.IsDisposed, dlg.Tutti())
            ' On the client path nothing is backed up, Pers is not renamed and the company tables
            ' are kept, but the key file and .ini are still written.
            Assert.False(Directory.Exists(Path.Combine(amb.Cartella, "BK_RPIV22")))
            Assert.True(Directory.Exists(Path.Combine(amb.Rpt, "Pers")))
            Assert.Empty(Directory.GetDirectories(amb.Rpt, "Pers_V22_*"))
            Assert.Contains("HHSCUDO1", Tabelle(amb.Azienda))
            Assert.True(File.Exists(Path.Combine(amb.Cartella, "BusinessV23.key")))
            Assert.True(File.Exists(Path.Combine(amb.Cartella, "DBManagerNET_ARC.ini")))
            Assert.Contains("/FILEKEY=" & amb.Cartella & "\BusinessV23.key /CLIENT", Ambiente.LogSetup(Path.Combine(amb.Agg, "SETUP", "BUSCUBE23SETUP.EXE")))
            Assert.Equal("", Ambiente.LogSetup(Ambiente.Media & "Business/BUSCUBE23SETUP.EXE"))
            Assert.Equal("", Ambiente.LogSetup(Ambiente.Media & "AGG/Aggiornamenti.exe"))
        End Using
    End Sub

    <Fact>
    Public Sub NoBackupNoSetup_SaltaBackupESetup()
        Using amb As New Ambiente(), dlg As New Dialoghi
            Dim frm = amb.Apri()
            ' Set after Apri, which clears both parameters.
            ModuloStandard.Parametro1 = "NOBACKUP"
            ModuloStandard.Parametro2 = "NOSETUP"
            frm.cmdProcedi.PerformClick()

            ' Backup and setup are both skipped, the key is still written, and the last message
            ' tells the user to proceed by hand.
            Assert.True(frm.IsDisposed, dlg.Tutti())
            Assert.False(Directory.Exists(Path.Combine(amb.Cartella, "BK_RPIV22")))
            Assert.Contains("procedere manualmente", dlg.Testi.Last())
            Assert.Equal("", Ambiente.LogSetup(Ambiente.Media & "Business/BUSCUBE23SETUP.EXE"))
            Assert.True(File.Exists(Path.Combine(amb.Cartella, "BusinessV23.key")))
        End Using
    End Sub

    <Fact>
    Public Sub SelezioneManuale_PrendeIlProfiloDalFileScelto()
        ' The file dialog is recognised by its File name label and answered by typing the .CFG
        ' path into its first field, then pressing the default button.
        Using amb As New Ambiente(), dlg As New Dialoghi(Function(t) If(t.Contains("File name"), "=" & Path.Combine(amb.Cartella, "PROF1.CFG"), ""))
            Dim frm = amb.Apri(False)
            ' NOSETUP stops the run short of the setup, but backups still run, so the chosen
            ' profile must reach the databases.
            ModuloStandard.Parametro2 = "NOSETUP"
            frm.ComboProfili.Text = "(Selezione manuale file di configurazione profilo [*.CFG])"
            frm.cmdProcedi.PerformClick()

            Assert.True(frm.IsDisposed, dlg.Tutti())
            ' The profile name is the file name without extension, and the archive name comes from
            ' the file's Database value.
            Assert.Equal("PROF1", ModuloStandard.ProfiloBus)
            Assert.Equal(amb.Archivio, ModuloStandard.strAdoPrcName)
            Assert.True(Directory.Exists(Path.Combine(amb.Cartella, "BK_RPIV22")))
        End Using
    End Sub

    ''' <summary>
    ''' One way of breaking the inputs per member; each must stop the preparation with its own
    ''' message.
    ''' </summary>
    Public Enum Guasto
        SenzaCfg
        SenzaValoreRegedit
        VersioneNonAmmessa
        SenzaFileRilasci
        MatricolaNonNeiRilasci
        NessunaRelease
        DueRelease
        NessunaAzienda
    End Enum

    <Theory>
    <InlineData(Guasto.SenzaCfg, "non è stato rilevato alcun file")>
    <InlineData(Guasto.SenzaValoreRegedit, "Valore PartitaIva non trovato")>
    <InlineData(Guasto.VersioneNonAmmessa, "Versione Gestionale DORLEZO attualmente installata incompatibile")>
    <InlineData(Guasto.SenzaFileRilasci, "file contenente le chiavi di attivazione non presente")>
    <InlineData(Guasto.MatricolaNonNeiRilasci, "non presente su file Rilasci V23")>
    <InlineData(Guasto.NessunaRelease, "Record versione su tabella RELEASE dell'archivio procedure non riscontrato")>
    <InlineData(Guasto.DueRelease, "Record versione su tabella RELEASE dell'archivio procedure non riscontrato")>
    <InlineData(Guasto.NessunaAzienda, "rilevata assenza record su tabella aziende")>
    Public Sub DatiErrati_FermanoLaPreparazione(ByVal guasto As Guasto, ByVal strMessaggio As String)
        ' A question containing vuoi proseguire ugualmente is answered No, so a case that asks
        ' still stops.
        Using amb As New Ambiente(), dlg As New Dialoghi(Function(t) If(t.Contains("vuoi proseguire ugualmente"), "No", ""))
            Select Case guasto
                ' Without the .CFG the combo has no PROF1 item for Apri to pick, so the form opens
                ' without one and the item text is typed in.
                Case Guasto.SenzaCfg : File.Move(Path.Combine(amb.Cartella, "PROF1.CFG"), Path.Combine(amb.Cartella, "PROF1.old"))
                Case Guasto.SenzaValoreRegedit : Ambiente.Esegui(amb.Archivio, "DELETE FROM REGEDIT WHERE re_nomprop = 'PartitaIva'")
                Case Guasto.VersioneNonAmmessa : Ambiente.Esegui(amb.Archivio, "UPDATE REGEDIT SET re_valprop = 'ABCDEFGHN.0' WHERE re_nomprop = 'AltreOpzioni'")
                Case Guasto.SenzaFileRilasci : File.Delete(Ambiente.Media & "OpPrelim/Reports/Report23.exe")
                ' Rewrites the release file with ALTRA and M999 only.
                Case Guasto.MatricolaNonNeiRilasci : amb.ScriviRilasci("M999")
                Case Guasto.NessunaRelease : Ambiente.Esegui(amb.Archivio, "DELETE FROM RELEASE")
                ' A second row gives the same message as none: exactly one row is accepted.
                Case Guasto.DueRelease : Ambiente.Esegui(amb.Archivio, "INSERT INTO RELEASE VALUES ('Business', 21, 0)")
                ' PROVA alone does not count as a company.
                Case Guasto.NessunaAzienda : Ambiente.Esegui(amb.Archivio, "DELETE FROM AZIENDE WHERE AzCodaz <> 'PROVA'")
            End Select
            Dim frm = amb.Apri(guasto <> Guasto.SenzaCfg)
            If guasto = Guasto.SenzaCfg Then frm.ComboProfili.Text = "PROF1 [Business Cube Test] {" & amb.Cartella & "}"
            frm.cmdProcedi.PerformClick()

            ' The form stays open, nothing is backed up and the setup never runs.
            Assert.False(frm.IsDisposed)
            Assert.Contains(strMessaggio, dlg.Testi.Last())
            Assert.False(Directory.Exists(Path.Combine(amb.Cartella, "BK_RPIV22")))
            Assert.Equal("", Ambiente.LogSetup(Ambiente.Media & "Business/BUSCUBE23SETUP.EXE"))
        End Using
    End Sub

    <Fact>
    Public Sub TrustedConnection_ServerEDatabaseSenzaUtente()
        ' No databases: the test checks only how the profile's connection string is read.
        Using amb As New Ambiente(False), dlg As New Dialoghi
            ' Trusted_Connection=Yes with no UID or pwd.
            File.WriteAllText(Path.Combine(amb.Cartella, "PROF1.CFG"), "Server=" & Ambiente.Server & ";Database=ARCTRUST;Trusted_Connection=Yes;APP=Business")
            Dim frm = amb.Apri()
            frm.cmdProcedi.PerformClick()

            ' The trusted flag is set, server and database are taken from the string, and user and
            ' password are left empty.
            Assert.True(ModuloStandard.bAdoPrcTrustedConn)
            Assert.Equal(Ambiente.Server, ModuloStandard.strAdoPrcServerName)
            Assert.Equal("ARCTRUST", ModuloStandard.strAdoPrcName)
            Assert.Equal("", ModuloStandard.strAdoPrcUser)
            Assert.Equal("", ModuloStandard.strAdoPrcPw)
        End Using
    End Sub

End Class
