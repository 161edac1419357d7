' Stand-in for the ERP host's shared helpers CLN__STD: conversions that read Nothing and DBNull
' as "" and 0, SQL literals and the error handler.
Public Class CLN__STD

    Public Shared Function NTSCStr(ByVal oVal As Object) As String
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return ""
        Return CStr(oVal)
    End Function

    Public Shared Function NTSCDec(ByVal oVal As Object) As Decimal
        If oVal Is Nothing OrElse IsDBNull(oVal) OrElse Not IsNumeric(oVal) Then Return 0
        Return CDec(oVal)
    End Function

    Public Shared Function NTSCInt(ByVal oVal As Object) As Integer
        If oVal Is Nothing OrElse IsDBNull(oVal) OrElse Not IsNumeric(oVal) Then Return 0
        Return CInt(oVal)
    End Function

    ''' <summary>The text as a quoted SQL literal, its apostrophes doubled.</summary>
    Public Shared Function CStrSQL(ByVal oVal As Object) As String
        Return "'" & Replace(NTSCStr(oVal), "'", "''") & "'"
    End Function

    ''' <summary>The date and time as a literal the database reads: 'yyyy-MM-dd HH:mm:ss'.</summary>
    Public Shared Function CDataOraSQL(ByVal oVal As Object) As String
        Return "'" & CDate(oVal).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' Appends the error to strErrorLogFile (when given), shows it when bShow is set, and returns
    ''' its text.
    ''' </summary>
    Public Shared Function GestError(ByVal ex As Exception, ByRef oObj As Object, ByVal strTitolo As String, ByVal strInfoError As String, ByVal strErrorLogFile As String, ByVal bShow As Boolean) As String
        Dim strErr As String = strTitolo & If(strTitolo = "", "", ": ") & ex.Message
        If oObj IsNot Nothing Then strErr = oObj.GetType().Name & " - " & strErr
        If strErrorLogFile <> "" Then IO.File.AppendAllText(strErrorLogFile, Now.ToString() & " " & strErr & " " & strInfoError & vbCrLf)
        If bShow Then MessageBox.Show(strErr, "Errore", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return strErr
    End Function

    ''' <summary>The entities' handler: logs the error to standard error and returns its text.</summary>
    Public Shared Function GestErr(ByVal ex As Exception, ByRef oObj As Object, ByVal strTitolo As String) As String
        Dim strErr As String = GestError(ex, oObj, strTitolo, "", "", False)
        Console.Error.WriteLine(strErr)
        Return strErr
    End Function

End Class
