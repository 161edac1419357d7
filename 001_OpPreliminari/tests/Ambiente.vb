Imports System.Data.SqlClient

''' <summary>
''' What a preparation reads, made afresh for each test: the install medium around the tests'
''' start-up folder (MEDIA/OpPrelim), an installation folder with a profile .CFG, the Business
''' uninstall entry that points at it, and its archive and company databases in the SQL Server
''' stand-in named by the environment variable SQLSERVER_STANDIN ("127.0.0.1,port").
''' </summary>
Public NotInheritable Class Ambiente
    Implements IDisposable

    ''' <summary>
    ''' Release records, reports and components are all keyed by this number, and CreaDatabase
    ''' stores it as the Matricola value in REGEDIT, so the preparation has to find each of them by
    ''' the same number.
    ''' </summary>
    Public Const Matricola As String = "M123"
    ''' <summary>
    ''' Start-up path minus its last eight characters, the length of "OpPrelim": with start-up path
    ''' D:\MEDIA\OpPrelim this gives D:\MEDIA\, trailing separator kept, which is why paths below
    ''' are joined with &amp; and no separator. It is shared, so every test writes into the same
    ''' medium.
    ''' </summary>
    Public Shared ReadOnly Media As String = Mid(Application.StartupPath, 1, Len(Application.StartupPath) - 8)
    ''' <summary>
    ''' A new temporary folder per instance, named from the first eight hex digits of a GUID.
    ''' </summary>
    Public ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "OpPrelim_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    ''' <summary>
    ''' The last eight characters of Cartella are those GUID digits, so folder, databases and
    ''' registry key share one suffix: a folder ending OpPrelim_1a2b3c4d gives ARC_1a2b3c4d.
    ''' Cartella is declared first because field initializers run in order.
    ''' </summary>
    Public ReadOnly Archivio As String = "ARC_" & Cartella.Substring(Cartella.Length - 8)
    Public ReadOnly Azienda As String = "AZI_" & Cartella.Substring(Cartella.Length - 8)
    ''' <summary>
    ''' Each instance has its own uninstall entry under HKLM, so the run needs rights to write
    ''' there; Dispose removes it.
    ''' </summary>
    Public ReadOnly ChiaveRegistro As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\BusinessTest" & Cartella.Substring(Cartella.Length - 8)

    Public Shared ReadOnly Property Server As String
        Get
            ' Read on each use; it goes unchanged into the profile .CFG, the AZIENDE connection
            ' strings and every connection Esegui opens.
            Return Environment.GetEnvironmentVariable("SQLSERVER_STANDIN")
        End Get
    End Property

    Public ReadOnly Property Rpt As String
        Get
            ' Report folder of the installation, stored as RptDir in REGEDIT; it holds the Pers
            ' folder that the server path renames.
            Return Path.Combine(Cartella, "Rpt")
        End Get
    End Property

    Public ReadOnly Property Agg As String
        Get
            ' Update folder, stored as BusAggDir in REGEDIT; the preparation copies components
            ' into its PERS folder and setup files into Setup.
            Return Path.Combine(Cartella, "Agg")
        End Get
    End Property

    ''' <summary>The medium with its setup programs, release file, reports and components, an
    ''' installation folder and its uninstall entry; with a server, the databases too.</summary>
    Public Sub New(Optional ByVal bDatabase As Boolean = True, Optional ByVal strTipo As String = "S")
        ' The medium is shared, so whatever an earlier test left there is removed first; passing
        ' True to Directory.Delete removes the contents too.
        For Each strVecchia As String In {"Business", "AGG", "OpPrelim/Reports", "OpPrelim/AggPers", "OpPrelim/Manuali"}
            If Directory.Exists(Media & strVecchia) Then Directory.Delete(Media & strVecchia, True)
        Next
        File.Delete(Media & "OpPrelim/Rivend.key")
        ' An exit code set for the setup programs by a previous test, as
        ' InstallazioneExNovo_CodiceDiUscita_NoFerma does, must not carry over.
        Environment.SetEnvironmentVariable("STUB_EXIT_CODE", Nothing)
        ' One Setup.exe from the start-up folder becomes both programs the preparation may run;
        ' tests then read the .log file next to each copy through LogSetup.
        Dim strSetup As String = Path.Combine(Application.StartupPath, "Setup.exe")
        Directory.CreateDirectory(Media & "Business")
        File.Copy(strSetup, Media & "Business/BUSCUBE23SETUP.EXE")
        ' Server_EsegueTuttiIPassaggi expects the switches on the last non-empty line to follow
        ' /FILEKEY on the setup's logged command line.
        File.WriteAllText(Media & "Business/BUSSETUP.INI", "# switch del setup" & vbCrLf & "/PRIMA" & vbCrLf & "/SILENZIOSO /LINGUA=IT" & vbCrLf & vbCrLf)
        Directory.CreateDirectory(Media & "AGG")
        File.Copy(strSetup, Media & "AGG/Aggiornamenti.exe")
        ' Reports and personal components sit under the matricola's folder; after a server
        ' preparation fattura.rpt is expected in Rpt\Pers and BNPERS.DLL in Agg\PERS.
        Directory.CreateDirectory(Media & "OpPrelim/Reports/" & Matricola)
        File.WriteAllText(Media & "OpPrelim/Reports/" & Matricola & "/fattura.rpt", "report")
        Directory.CreateDirectory(Media & "OpPrelim/AggPers/" & Matricola)
        File.WriteAllText(Media & "OpPrelim/AggPers/" & Matricola & "/BNPERS.DLL", "componente")
        Directory.CreateDirectory(Media & "OpPrelim/Manuali")
        File.WriteAllText(Media & "OpPrelim/Manuali/manuale.pdf", "manuale")
        ' Two dealer lines split by a blank line; the key file is expected to end with just these
        ' two lines, without the blank one.
        File.WriteAllText(Media & "OpPrelim/Rivend.key", """Rivenditore""=""Rivenditore Test""" & vbCrLf & vbCrLf & """TelRiv""=""051123""" & vbCrLf)
        ScriviRilasci(Matricola)

        ' An old personal report, so the server path can be seen moving Pers aside to Pers_V22_*
        ' and refilling it with fattura.rpt only.
        Directory.CreateDirectory(Path.Combine(Rpt, "Pers"))
        File.WriteAllText(Path.Combine(Rpt, "Pers", "vecchio.rpt"), "vecchio")
        Directory.CreateDirectory(Path.Combine(Agg, "PERS"))
        ' The profile points at the archive database; the combo lists it as PROF1 [DisplayName]
        ' {Cartella}.
        File.WriteAllText(Path.Combine(Cartella, "PROF1.CFG"), "Server=" & Server & ";Database=" & Archivio & ";UID=sa;pwd=segreta;APP=Business" & vbCrLf)
        ' Never listed as a profile in the combo, and replaced by DBManagerNET_ARC.ini after a
        ' server preparation.
        File.WriteAllText(Path.Combine(Cartella, "DBManagerNET_ARC.CFG"), "vecchio profilo")
        Using rk = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ChiaveRegistro)
            rk.SetValue("DisplayName", "Business Cube Test")
            ' DisplayName and InstallLocation are what the combo entry shows in brackets and
            ' braces.
            rk.SetValue("InstallLocation", Cartella)
        End Using
        ' Without databases only the window and helpers can be exercised; strTipo becomes the
        ' current user's Server value in REGEDIT, S in the server tests and N in the client one.
        If bDatabase Then CreaDatabase(strTipo)
    End Sub

    ''' <summary>Report23.exe: the release XML, encrypted as the program decrypts it.</summary>
    Public Sub ScriviRilasci(ByVal strMatricola As String)
        ' The plain XML exists only between writing and encrypting, since Report23.exe on the
        ' medium is what the preparation reads. Another matricola's record comes first, so the
        ' lookup has to search; calling again with a different number replaces the file, as
        ' MatricolaNonNeiRilasci does with M999.
        Dim strXml As String = Path.Combine(Cartella, "rilasci.xml")
        Directory.CreateDirectory(Cartella)
        File.WriteAllText(strXml, "<rilasci>" &
            Rilascio("ALTRA", "KEY-ALTRA") & Rilascio(strMatricola, "KEY-123") & "</rilasci>")
        Cifra(strXml, Media & "OpPrelim/Reports/Report23.exe", 1)
        File.Delete(strXml)
    End Sub

    ''' <summary>The form's EncryptOrDecryptFile with the release file's key: nAzione 1 encrypts,
    ''' 2 decrypts.</summary>
    Public Shared Sub Cifra(ByVal strDa As String, ByVal strA As String, ByVal nAzione As Integer)
        ' A fresh form, not the default instance Apri shows, disposed at the end; its private
        ' CreateKey, CreateIV, CryptoAction and EncryptOrDecryptFile are reached by reflection,
        ' with key and IV both built from the same string.
        Using frm As New Global.OpPreliminari.fmOpPreliminari
            Dim tipo As Type = frm.GetType()
            Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            Dim chiave = tipo.GetMethod("CreateKey", flags).Invoke(frm, {"ENCRYPTION_KEY_PLACEHOLDER"})
            Dim iv = tipo.GetMethod("CreateIV", flags).Invoke(frm, {"ENCRYPTION_KEY_PLACEHOLDER"})
            Dim azione = [Enum].ToObject(tipo.GetNestedType("CryptoAction", flags), nAzione)
            tipo.GetMethod("EncryptOrDecryptFile", flags).Invoke(frm, {strDa, strA, chiave, iv, azione})
        End Using
    End Sub

    ''' <summary>
    ''' Every extra tag gets its name without the rl_ prefix, upper-cased, then _ and the matricola:
    ''' rl_altreopz for M123 gives ALTREOPZ_M123, the AltreOpzioni value expected in the key file.
    ''' </summary>
    Private Shared Function Rilascio(ByVal strMatricola As String, ByVal strChiave As String) As String
        Dim strRecord As String = "<rilascio><rl_matric>" & strMatricola & "</rl_matric><rl_actkey>" & strChiave & "</rl_actkey>"
        For Each strTag As String In {"rl_relkey", "rl_altreopz", "rl_moduli", "rl_moduliext", "rl_nomlic", "rl_cittalic", "rl_parivalic", "rl_modulisup", "rl_modulisupext", "rl_moduliptn", "rl_moduliptnext", "rl_multkey", "rl_tipokey", "rl_itemacquistati", "rl_macroacquistati"}
            strRecord &= "<" & strTag & ">" & strTag.Substring(3).ToUpper() & "_" & strMatricola & "</" & strTag & ">"
        Next
        Return strRecord & "</rilascio>"
    End Function

    Private Sub CreaDatabase(ByVal strTipo As String)
        ' Both scripts come from the start-up folder; HHSCUDO1 and HHMIVA are appended to the
        ' company database so the server path can be seen dropping them and the client path
        ' keeping them.
        Esegui(Archivio, File.ReadAllText(Path.Combine(Application.StartupPath, "archivio.sql")))
        Esegui(Azienda, File.ReadAllText(Path.Combine(Application.StartupPath, "azienda.sql")) & "CREATE TABLE HHSCUDO1 (x INTEGER); CREATE TABLE HHMIVA (x INTEGER);")
        Dim strPc As String = UCase(Environment.MachineName)
        ' Every row is for profile PROF1 of Business on this PC; user * applies to all users,
        ' except Server, which is set for the current user only. VersioneNonAmmessa replaces
        ' AltreOpzioni with a value the preparation rejects.
        For Each riga As String() In {
                New String() {"*", "*", "Dir", Cartella}, New String() {"*", "*", "RptDir", Rpt},
                New String() {"*", "ActKey", "Matricola", Matricola}, New String() {"*", "ActKey", "NomeLic", "Vetreria Test"},
                New String() {"*", "ActKey", "PartitaIva", "01234567890"}, New String() {"*", "ActKey", "CittaLic", "Bologna"},
                New String() {Environment.UserName, "*", "Server", strTipo}, New String() {"*", "ActKey", "AltreOpzioni", "ABCDEFGHM.0XYZ"},
                New String() {"*", "BUSAGG", "BusAggDir", Agg}}
            ' Values are positional, so their order follows the REGEDIT columns as archivio.sql
            ' defines them.
            Esegui(Archivio, "INSERT INTO REGEDIT VALUES (@pc, @user, 'Business', 'PROF1', @detail, @nomprop, @valprop)",
                   "@pc", strPc, "@user", riga(0), "@detail", riga(1), "@nomprop", riga(2), "@valprop", riga(3))
        Next
        ' Exactly one RELEASE row, version 22: no row or a second one both stop the preparation,
        ' and the backup folder BK_RPIV22 and Pers_V22_* carry this number.
        Esegui(Archivio, "INSERT INTO RELEASE VALUES ('Business', 22, 0)")
        ' Both companies share one connection string; deleting all but PROVA already counts as no
        ' company, and the server path is expected to leave exactly two .BAK files.
        Esegui(Archivio, "INSERT INTO AZIENDE VALUES (@cod, 'Azienda di prova', 'SQL', @conn), ('PROVA', 'Prova', 'SQL', @conn)",
               "@cod", Azienda, "@conn", "Server=" & Server & ";Database=" & Azienda & ";UID=sa;pwd=segreta")
    End Sub

    ''' <summary>Runs SQL on a database of the stand-in; parameters come as name, value pairs.</summary>
    Public Shared Function Esegui(ByVal strDb As String, ByVal strSql As String, ByVal ParamArray aPar() As Object) As DataTable
        ' Connects to strDb on the Server address with a fresh connection per call, closed when
        ' the Using ends, after the rows are loaded.
        Using conn As New SqlConnection("Server=" & Server & ";Database=" & strDb & ";UID=sa;pwd=segreta")
            Using cmd As New SqlCommand(strSql, conn)
                ' Names sit at even indexes with their values right after them, so aPar must have
                ' an even length.
                For i As Integer = 0 To aPar.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(aPar(i)), aPar(i + 1))
                Next
                Dim dt As New DataTable
                conn.Open()
                ' Every statement goes through ExecuteReader, so a SELECT returns its rows and
                ' callers running other statements ignore the table.
                dt.Load(cmd.ExecuteReader())
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>The form as the program shows it, its default instance, loaded; the profile of
    ''' this folder chosen when bProfilo is set.</summary>
    Public Function Apri(Optional ByVal bProfilo As Boolean = True) As Global.OpPreliminari.fmOpPreliminari
        ' Cleared before Show, so loading never starts from a key left by an earlier test.
        Global.OpPreliminari.ModuloStandard.strKey = ""
        ' The default instance, the one Dispose closes through its backing field.
        Dim frm = Global.OpPreliminari.My.MyProject.Forms.fmOpPreliminari
        frm.Show()
        ' Cleared after Show, so tests that need NOBACKUP or NOSETUP set them after Apri returns.
        Global.OpPreliminari.ModuloStandard.Parametro1 = ""
        Global.OpPreliminari.ModuloStandard.Parametro2 = ""
        ' The combo may also list profiles of other installations, so the item is found by PROF1
        ' and this instance's folder; First throws when there is none.
        If bProfilo Then frm.ComboProfili.Text = frm.ComboProfili.Items.Cast(Of String)().First(Function(s) s.StartsWith("PROF1 ") AndAlso s.Contains(Cartella))
        Return frm
    End Function

    Public Shared Function LogSetup(ByVal strExe As String) As String
        ' An empty string when no log file exists beside strExe, which tests use to show that
        ' program never ran.
        Return If(File.Exists(strExe & ".log"), File.ReadAllText(strExe & ".log"), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The backing field is read so that a closed form is not recreated, as reading
        ' My.Forms.fmOpPreliminari would do.
        Dim frm = Global.OpPreliminari.My.MyProject.Forms.m_fmOpPreliminari
        If frm IsNot Nothing AndAlso Not frm.IsDisposed Then frm.Close()
        ' False: no error if the key is already gone.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(ChiaveRegistro, False)
        Environment.SetEnvironmentVariable("STUB_EXIT_CODE", Nothing)
        ' The medium's files stay until the next constructor clears them.
        If Directory.Exists(Cartella) Then Directory.Delete(Cartella, True)
    End Sub

End Class
