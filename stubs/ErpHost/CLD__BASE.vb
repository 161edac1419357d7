' Stand-in for the ERP host's data layer CLD__BASE: runs SQL text on the company database of the
' application object through SqlClient.
Public Class CLD__BASE

    Private oApp As CLE__APP

    Public Sub Init(ByVal app As CLE__APP)
        oApp = app
    End Sub

    Public Function OpenRecordset(ByVal strSQL As String, ByVal nDbTipo As CLE__APP.DBTIPO, ByVal strTabella As String, ByVal oPar1 As Object, ByVal oPar2 As Object) As DataSet
        Dim ds As New DataSet
        Using conn As New SqlConnection(oApp.ConnAzi)
            Using da As New SqlDataAdapter(strSQL, conn)
                da.Fill(ds, strTabella)
            End Using
        End Using
        Return ds
    End Function

    Public Function Execute(ByVal strSQL As String, ByVal nDbTipo As CLE__APP.DBTIPO, ByVal oPar As Object) As Integer
        Using conn As New SqlConnection(oApp.ConnAzi)
            conn.Open()
            Using cmd As New SqlCommand(strSQL, conn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

End Class
