Imports OpPreliminari

''' <summary>The window, the fresh install and the helpers the preparation rests on.</summary>
<Collection("Finestra")>
Public Class FinestraTests

    <Fact>
    Public Sub Load_MostraProfiliVociFisseERelease()
        ' No databases are needed just to load the window and list the profiles.
        Using amb As New Ambiente(False)
            Dim frm = amb.Apri(False)
            Dim voci = frm.ComboProfili.Items.Cast(Of String)().ToList()
            Assert.Contains("PROF1 [Business Cube Test] {" & amb.Cartella & "}", voci)
            Assert.DoesNotContain(voci, Function(v) v.ToUpper().Contains("DBMANAGERNET"))
            ' The two fixed entries come after every profile, in this order.
            Assert.Equal("(Installazione Business Cube EX-Novo [*])", voci(voci.Count - 2))
            Assert.Equal("(Selezione manuale file di configurazione profilo [*.CFG])", voci(voci.Count - 1))
            Assert.Equal("Rel. " & Application.ProductVersion, frm.Label24.Text)
            Assert.NotNull(frm.PictureBox1.Image)
            Assert.NotNull(frm.Icon)
        End Using
    End Sub

    <Fact>
    Public Sub Annulla_ChiudeLaFinestra()
        Using amb As New Ambiente(False)
            Dim frm = amb.Apri(False)
            ' Annulla disposes the form, not just hides it.
            frm.cmdAnnulla.PerformClick()
            Assert.True(frm.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub Procedi_SenzaProfilo_ErroreEStop()
        ' The one dialog is answered with its default button.
        Using amb As New Ambiente(False), dlg As New Dialoghi
            Dim frm = amb.Apri(False)
            frm.ComboProfili.Text = ""
            frm.cmdProcedi.PerformClick()
            Assert.Single(dlg.Testi)
            Assert.Contains("nessun Profilo", dlg.Testi(0))
            ' Stopping here happens before any OpPrelimNET.log is created in the installation
            ' folder.
            Assert.Equal("Processo abortito", frm.StBar.Items("ToolStripStatusLabel").Text)
            Assert.False(File.Exists(Path.Combine(amb.Cartella, "OpPrelimNET.log")))
        End Using
    End Sub

    <Fact>
    Public Sub InstallazioneExNovo_LanciaSetupEAggiornamenti()
        Using amb As New Ambiente(False), dlg As New Dialoghi
            Dim frm = amb.Apri(False)
            ' With no profile and no databases, the ex-novo entry runs the medium's setup with
            ' fixed switches and the C:\Nortalia folders, then Aggiornamenti, then reports
            ' completion.
            frm.ComboProfili.Text = "(Installazione Business Cube EX-Novo [*])"
            frm.cmdProcedi.PerformClick()
            Assert.Contains("/APPROVALICENZA /MODALITAINSTALLAZIONE=PREDEFINITA /INSTALLA /SERVER /SQLTRUSTED /INSTALLASQL2014 /APPDIR=C:\Nortalia /DATADIR=C:\Nortalia /RPTDIR=C:\Nortalia\Rpt",
                            Ambiente.LogSetup(Ambiente.Media & "Business/BUSCUBE23SETUP.EXE"))
            Assert.Contains("/UTENTEAMMINISTRATORE=nts /PASSWORDAMMINISTRATORE=", Ambiente.LogSetup(Ambiente.Media & "AGG/Aggiornamenti.exe"))
            Assert.Contains("Esecuzione ultimata", dlg.Tutti())
        End Using
    End Sub

    <Theory>
    <InlineData(1, "interrotta nella fase iniziale")>
    <InlineData(5, "l'operatore ha interrotto")>
    <InlineData(7, "errore interno")>
    Public Sub InstallazioneExNovo_CodiceDiUscita_NoFerma(ByVal nCodice As Integer, ByVal strCausa As String)
        ' Answering No to the Continuare question must stop before Aggiornamenti, so its log stays
        ' empty; Single shows that error and question come in one message. For example, code 5 is
        ' reported with the cause about the operator.
        Using amb As New Ambiente(False), dlg As New Dialoghi(Function(t) If(t.Contains("Continuare"), "No", ""))
            ' Set after the Ambiente constructor, which clears it; Dispose clears it again.
            Environment.SetEnvironmentVariable("STUB_EXIT_CODE", CStr(nCodice))
            Dim frm = amb.Apri(False)
            frm.ComboProfili.Text = "(Installazione Business Cube EX-Novo [*])"
            frm.cmdProcedi.PerformClick()
            Assert.Single(dlg.Testi)
            Assert.Contains("codice di errore restituito è : " & nCodice & " (", dlg.Testi(0))
            Assert.Contains(strCausa, dlg.Testi(0))
            Assert.Equal("", Ambiente.LogSetup(Ambiente.Media & "AGG/Aggiornamenti.exe"))
        End Using
    End Sub

    <Fact>
    Public Sub EncryptOrDecryptFile_DecriptaCioCheHaCriptato()
        Using amb As New Ambiente(False)
            Dim strChiaro As String = Path.Combine(amb.Cartella, "chiaro.xml")
            ' Action 2 decrypts the medium's release file into the folder; the text begins with
            ' the ALTRA record because ScriviRilasci writes it first.
            Ambiente.Cifra(Ambiente.Media & "OpPrelim/Reports/Report23.exe", strChiaro, 2)
            Assert.StartsWith("<rilasci><rilascio><rl_matric>ALTRA</rl_matric>", File.ReadAllText(strChiaro))
            Assert.NotEqual(File.ReadAllBytes(strChiaro), File.ReadAllBytes(Ambiente.Media & "OpPrelim/Reports/Report23.exe"))
        End Using
    End Sub

    <Fact>
    Public Sub AggiungiLogFile_RiparteOltre100000Byte()
        Using amb As New Ambiente(False)
            Dim strLog As String = Path.Combine(amb.Cartella, "prova.log")
            ' 100001 bytes, one over the limit, so the first call restarts the file instead of
            ' appending; the second call, on a short file, appends.
            File.WriteAllText(strLog, New String("x"c, 100001))
            ModuloStandard.AggiungiLogFile(strLog, "prima riga")
            Assert.Equal("prima riga" & Environment.NewLine, File.ReadAllText(strLog))
            ModuloStandard.AggiungiLogFile(strLog, "seconda riga")
            Assert.EndsWith("seconda riga" & Environment.NewLine, File.ReadAllText(strLog))
            Assert.StartsWith("prima riga", File.ReadAllText(strLog))
        End Using
    End Sub

    <Fact>
    Public Sub IsTestPathTrue_FalsoSuCartellaNonScrivibile()
        Using amb As New Ambiente(False), dlg As New Dialoghi
            ' An existing folder passes and leaves no probe file behind; a missing folder fails
            ' and shows a message naming the function.
            Assert.True(ModuloStandard.isTestPathTrue(amb.Cartella, "chiave"))
            Assert.False(File.Exists(Path.Combine(amb.Cartella, "TestFile.txt")))
            Assert.False(ModuloStandard.isTestPathTrue(Path.Combine(amb.Cartella, "manca"), "chiave"))
            Assert.Contains("isTestPathTrue", dlg.Tutti())
        End Using
    End Sub

End Class
