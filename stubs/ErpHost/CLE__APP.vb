' Stand-in for the ERP host's application object CLE__APP: the company, the server folder, the
' error log, the company database's connection and the host's message and input boxes.
Public Class CLE__APP

    Public Enum DBTIPO
        DBAZI = 1
    End Enum

    ''' <summary>Code of the current company (codditt).</summary>
    Public Ditta As String = ""
    ''' <summary>Server folder of the installation, ending in a separator.</summary>
    Public ServerDir As String = ""
    Public InfoError As String = ""
    Public ErrorLogFile As String = ""
    ''' <summary>SqlClient connection string of the company database.</summary>
    Public ConnAzi As String = ""

    Public Sub MsgBoxInfo(ByVal strMsg As String)
        MessageBox.Show(strMsg, "Informazione", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Sub MsgBoxErr(ByVal strMsg As String)
        MessageBox.Show(strMsg, "Errore", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Function MsgBoxInfoYesNo_DefYes(ByVal strMsg As String) As DialogResult
        Return MessageBox.Show(strMsg, "Domanda", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
    End Function

    Public Function inputboxnew(ByVal strPrompt As String) As String
        Return Interaction.InputBox(strPrompt)
    End Function

End Class
