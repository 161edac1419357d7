Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports System.Runtime.InteropServices


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmOpPreliminari
    Inherits System.Windows.Forms.Form

    Dim strFileToEncrypt As String
    Dim strFileToDecrypt As String
    Dim strOutputEncrypt As String
    Dim strOutputDecrypt As String

    ''' <summary>
    ''' Held at form level and reassigned on each EncryptOrDecryptFile call, whose Finally block
    ''' closes both, so between calls these fields refer to closed streams.
    ''' </summary>
    Dim fsInput As FileStream
    Dim fsOutput As FileStream

    ''' <summary>
    ''' Every control is Nothing until InitializeComponent runs, so any further setup must come
    ''' after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Form release its window handle even if disposing a component
        ' throws.
        Try
            ' InitializeComponent never assigns components, so it can be Nothing here; with
            ' disposing False, managed objects must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata usando Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmOpPreliminari))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.cmdAnnulla = New System.Windows.Forms.Button()
        Me.cmdProcedi = New System.Windows.Forms.Button()
        Me.StBar = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.ComboProfili = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StBar.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label1.Location = New System.Drawing.Point(6, 201)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(463, 51)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Utilità preparazione ambiente per aggiornamento Major Relase del Gestionale DORLEZO, " & _
            "da Rel. 2013 (19)-2014 (20)-2015 (21)-2017 (22) a Business Cube2 (V23)."
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(5, 1)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(469, 194)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'cmdAnnulla
        '
        Me.cmdAnnulla.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAnnulla.Location = New System.Drawing.Point(253, 331)
        Me.cmdAnnulla.Name = "cmdAnnulla"
        Me.cmdAnnulla.Size = New System.Drawing.Size(210, 50)
        Me.cmdAnnulla.TabIndex = 1
        Me.cmdAnnulla.Text = " &Annulla"
        Me.cmdAnnulla.UseVisualStyleBackColor = True
        '
        'cmdProcedi
        '
        Me.cmdProcedi.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdProcedi.Location = New System.Drawing.Point(11, 331)
        Me.cmdProcedi.Name = "cmdProcedi"
        Me.cmdProcedi.Size = New System.Drawing.Size(210, 50)
        Me.cmdProcedi.TabIndex = 0
        Me.cmdProcedi.Text = "&Procedi"
        Me.cmdProcedi.UseVisualStyleBackColor = True
        '
        'StBar
        '
        Me.StBar.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel})
        Me.StBar.Location = New System.Drawing.Point(0, 388)
        Me.StBar.Name = "StBar"
        Me.StBar.Size = New System.Drawing.Size(474, 22)
        Me.StBar.TabIndex = 47
        Me.StBar.Text = "Pronto"
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(591, 15)
        Me.ToolStripStatusLabel.Text = "Pronto......................................................................................................................................................................................"
        Me.ToolStripStatusLabel.ToolTipText = "StatusBar"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label24)
        Me.GroupBox1.Controls.Add(Me.ComboProfili)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.GroupBox1.Location = New System.Drawing.Point(5, 253)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(469, 70)
        Me.GroupBox1.TabIndex = 48
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = " Tipo di installazione\ profilo "
        '
        'Label24
        '
        Me.Label24.AllowDrop = True
        Me.Label24.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label24.Location = New System.Drawing.Point(377, 17)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(82, 15)
        Me.Label24.TabIndex = 71
        Me.Label24.Text = "Rel..........................."
        Me.Label24.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ComboProfili
        '
        Me.ComboProfili.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ComboProfili.FormattingEnabled = True
        Me.ComboProfili.Location = New System.Drawing.Point(6, 40)
        Me.ComboProfili.Name = "ComboProfili"
        Me.ComboProfili.Size = New System.Drawing.Size(451, 23)
        Me.ComboProfili.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AllowDrop = True
        Me.Label3.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label3.Location = New System.Drawing.Point(4, 18)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(366, 16)
        Me.Label3.TabIndex = 70
        Me.Label3.Text = "Selezionare uno dei  Profili Business attualmente installati sul Pc : "
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog"
        '
        'fmOpPreliminari
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(474, 410)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.StBar)
        Me.Controls.Add(Me.cmdProcedi)
        Me.Controls.Add(Me.cmdAnnulla)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fmOpPreliminari"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " Operazioni preliminari aggiornamento Business (Rel. V23 CUBE2)"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StBar.ResumeLayout(False)
        Me.StBar.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' WithEvents lets the Handles clause on cmdAnnulla_Click bind; assigning a new button moves
    ''' the handler to it.
    ''' </summary>
    Friend WithEvents cmdAnnulla As System.Windows.Forms.Button
    Friend WithEvents cmdProcedi As System.Windows.Forms.Button
    Friend WithEvents StBar As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Each entry is plain text built in Load that joins the profile name, the display name in [ ]
    ''' and the folder in { }. Code that reads the selection has to split the text on these
    ''' brackets.
    ''' </summary>
    Friend WithEvents ComboProfili As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label24 As System.Windows.Forms.Label

    ''' <summary>
    ''' Cancel only closes this form; no preparation step runs.
    ''' </summary>
    Private Sub cmdAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnulla.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Direction of EncryptOrDecryptFile.
    ''' </summary>
    Private Enum CryptoAction
        ''' <summary>
        ''' Numbering starts at 1, so a zero-valued CryptoAction is neither member.
        ''' EncryptOrDecryptFile tests only for ActionEncrypt, so any other value, including 0,
        ''' decrypts.
        ''' </summary>
        ActionEncrypt = 1
        ActionDecrypt = 2
    End Enum

    ''' <summary>
    ''' Copies the command-line arguments into Parametro1..3, shows the release and fills
    ''' ComboProfili with one "PROFILE [DisplayName] {folder}" entry per profile .CFG found in the
    ''' install folder of each Business uninstall entry, then the two fixed entries.
    ''' </summary>
    Private Sub fmOpPreliminari_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Element 0 is the program path, so user arguments start at index 1. With two arguments
        ' Length is 3, and only Parametro1 and Parametro2 are set. Missing arguments leave the
        ' existing values unchanged.
        Dim Argomenti() As String = Environment.GetCommandLineArgs()
        If Argomenti.Length > 1 Then ModuloStandard.Parametro1 = Argomenti(1)
        If Argomenti.Length > 2 Then ModuloStandard.Parametro2 = Argomenti(2)
        If Argomenti.Length > 3 Then ModuloStandard.Parametro3 = Argomenti(3)

        ' ProductVersion comes from the executable assembly's version attributes.
        Label24.Text = "Rel. " & System.Windows.Forms.Application.ProductVersion

        ComboProfili.Items.Clear()
        ' Both the native and the 32-bit uninstall views are scanned with no de-duplication, so a
        ' product listed under both keys adds its profiles twice.
        For Each sChiave As String In New String() {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}
            Dim rkUninstall As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sChiave)
            ' OpenSubKey returns Nothing when the key is absent, for example Wow6432Node on a
            ' 32-bit system.
            If rkUninstall Is Nothing Then Continue For
            For Each sProgramma As String In rkUninstall.GetSubKeyNames()
                Dim rkProgramma As Microsoft.Win32.RegistryKey = rkUninstall.OpenSubKey(sProgramma)
                If rkProgramma Is Nothing Then Continue For
                ' The "" defaults turn a missing DisplayName or InstallLocation into an empty
                ' string instead of Nothing, so the StartsWith and Directory.Exists tests below
                ' cannot fail on Nothing.
                Dim sNome As String = CStr(rkProgramma.GetValue("DisplayName", ""))
                Dim sCartella As String = CStr(rkProgramma.GetValue("InstallLocation", ""))
                rkProgramma.Close()
                ' StartsWith is case-sensitive, so a name beginning "business" is skipped.
                ' Directory.Exists("") is False, so entries without an install folder are skipped.
                If Not sNome.StartsWith("Business") OrElse Not Directory.Exists(sCartella) Then Continue For
                ' GetFiles is not recursive. An access error here is not caught and ends Load.
                For Each sFileCfg As String In Directory.GetFiles(sCartella)
                    Dim sNomeFile As String = Path.GetFileName(sFileCfg)
                    ' UCase makes both tests case-insensitive. "Azienda.cfg" becomes "AZIENDA.CFG"
                    ' and is kept, while "DbManagerNet_x.cfg" matches the prefix and is skipped.
                    If UCase(Path.GetExtension(sNomeFile)) <> ".CFG" OrElse UCase(sNomeFile).StartsWith("DBMANAGERNET_") Then Continue For
                    ' For example "Azienda [Business 2015] {C:\Bus}".
                    ComboProfili.Items.Add(Path.GetFileNameWithoutExtension(sNomeFile) & " [" & sNome & "] {" & sCartella & "}")
                Next
            Next
            rkUninstall.Close()
        Next
        ' These two entries are always added last, so the combo holds at least two items even when
        ' no installation is found.
        ComboProfili.Items.Add("(Installazione Business Cube EX-Novo [*])")
        ComboProfili.Items.Add("(Selezione manuale file di configurazione profilo [*.CFG])")
    End Sub

    ''' <summary>
    ''' The 256-bit key: the first 32 bytes of the SHA-512 hash of the password.
    ''' </summary>
    Private Function CreateKey(ByVal strPassword As String) As Byte()
        ' SHA-512 yields 64 bytes. The key takes bytes 0-31, and CreateIV takes 32-47 of the same
        ' hash. The same password therefore always gives the same key and IV, which is what lets
        ' decryption reverse encryption.
        Dim bytHash() As Byte = New SHA512Managed().ComputeHash(System.Text.Encoding.UTF8.GetBytes(strPassword))
        Dim bytKey(31) As Byte
        Array.Copy(bytHash, 0, bytKey, 0, 32)
        Return bytKey
    End Function

    ''' <summary>
    ''' The 128-bit IV: bytes 32 to 47 of the same hash.
    ''' </summary>
    Private Function CreateIV(ByVal strPassword As String) As Byte()
        ' The hash is computed again here, so the UTF-8 encoding must stay identical to
        ' CreateKey's or the key and IV would come from different hashes.
        Dim bytHash() As Byte = New SHA512Managed().ComputeHash(System.Text.Encoding.UTF8.GetBytes(strPassword))
        Dim bytIV(15) As Byte
        Array.Copy(bytHash, 32, bytIV, 0, 16)
        Return bytIV
    End Function

    ''' <summary>
    ''' Streams strInputFile through AES (Rijndael, CBC, PKCS7) into strOutputFile, encrypting or
    ''' decrypting as Direction says. An existing output file is overwritten.
    ''' </summary>
    Private Sub EncryptOrDecryptFile(ByVal strInputFile As String, ByVal strOutputFile As String, ByVal bytKey() As Byte, ByVal bytIV() As Byte, ByVal Direction As CryptoAction)
        Dim bytBuffer(4095) As Byte
        Dim intLetti As Integer
        Dim cspRijndael As New RijndaelManaged
        Dim csCryptoStream As CryptoStream = Nothing
        ' Both files are opened before the Try, so a missing input or an unwritable output throws
        ' straight to the caller. FileMode.Create truncates an existing output.
        fsInput = New FileStream(strInputFile, FileMode.Open, FileAccess.Read)
        fsOutput = New FileStream(strOutputFile, FileMode.Create, FileAccess.Write)
        Try
            If Direction = CryptoAction.ActionEncrypt Then
                ' The two branches differ only in the transform, and both write through fsOutput,
                ' so the copy loop below is shared.
                csCryptoStream = New CryptoStream(fsOutput, cspRijndael.CreateEncryptor(bytKey, bytIV), CryptoStreamMode.Write)
            Else
                csCryptoStream = New CryptoStream(fsOutput, cspRijndael.CreateDecryptor(bytKey, bytIV), CryptoStreamMode.Write)
            End If
            ' Read returns 0 at end of file. A 10000-byte file is read as 4096, 4096, 1808, then
            ' 0. When encrypting, PKCS7 pads that to 10016 output bytes, and an empty input still
            ' yields one 16-byte block.
            intLetti = fsInput.Read(bytBuffer, 0, bytBuffer.Length)
            While intLetti > 0
                csCryptoStream.Write(bytBuffer, 0, intLetti)
                intLetti = fsInput.Read(bytBuffer, 0, bytBuffer.Length)
            End While
            ' Writes the final padded block. When decrypting, this is where a wrong key or corrupt
            ' data raises CryptographicException, after earlier blocks have already reached the
            ' output file.
            csCryptoStream.FlushFinalBlock()
        Finally
            ' Closing the CryptoStream first flushes its data and closes fsOutput with it, so the
            ' next Close has no further effect.
            If csCryptoStream IsNot Nothing Then csCryptoStream.Close()
            fsOutput.Close()
            fsInput.Close()
        End Try
    End Sub

End Class
