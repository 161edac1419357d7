' Stand-in for the ERP host's delivery-note entity CLEVEBOLL: the body table CORPO, whose column
' changes are handed to the entity's AfterColUpdate_CORPO_<column> method when it has one, the
' flags and helpers its customisations read, and the remote event that shows their messages.
Public Class CLEVEBOLL

    Public oApp As CLE__APP
    Public dsShared As New DataSet
    Public strDittaCorrente As String = ""
    Public oCleComm As Object
    ''' <summary>Set while the host itself validates quantities: the customisation stays out.</summary>
    Public bInValidazQuant As Boolean
    ''' <summary>Not 0: a quantity already entered is kept when the packages change.</summary>
    Public lNoModifQuantSuColli As Integer
    Public bModTCO As Boolean

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    Public Sub Init(ByVal app As CLE__APP)
        oApp = app
        strDittaCorrente = app.Ditta
        oCleComm = New CLELBMENU
        Dim dttCorpo As New DataTable("CORPO")
        dttCorpo.Columns.Add("ec_codart", GetType(String))
        dttCorpo.Columns.Add("ec_unmis", GetType(String))
        For Each strCol As String In New String() {"ec_colli", "ec_misura1", "ec_misura2", "ec_misura3", "ec_quant"}
            dttCorpo.Columns.Add(strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        dsShared.Tables.Add(dttCorpo)
        AddHandler dttCorpo.ColumnChanged, AddressOf CORPO_ColumnChanged
    End Sub

    Private Sub CORPO_ColumnChanged(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim mi As Reflection.MethodInfo = Me.GetType().GetMethod("AfterColUpdate_CORPO_" & e.Column.ColumnName)
        If mi IsNot Nothing Then mi.Invoke(Me, New Object() {sender, e})
    End Sub

    Public Overridable Function AfterColUpdate_CORPO_ec_colli(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Return True
    End Function

    Public Overridable Function AfterColUpdate_CORPO_ec_misura1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Return True
    End Function

    Public Overridable Function AfterColUpdate_CORPO_ec_misura2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Return True
    End Function

    ''' <summary>The article's row (ar_codart, ar_codtagl) from the company's artico.</summary>
    Public Function GetMemDttArti(ByVal strCodArt As String) As DataTable
        Dim dtt As New DataTable("ARTICO")
        Using conn As New SqlConnection(oApp.ConnAzi)
            Using da As New SqlDataAdapter("SELECT ar_codart, ar_codtagl FROM artico WHERE codditt = @ditta AND ar_codart = @codart", conn)
                da.SelectCommand.Parameters.AddWithValue("@ditta", strDittaCorrente)
                da.SelectCommand.Parameters.AddWithValue("@codart", strCodArt)
                da.Fill(dtt)
            End Using
        End Using
        Return dtt
    End Function

    Public Sub ThrowRemoteEvent(ByRef e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

End Class

''' <summary>An entity's event for the user interface: its kind and its message.</summary>
Public Class NTSEventArgs
    Inherits EventArgs

    Public strTipo As String
    Public strMessage As String

    Public Sub New(ByVal tipo As String, ByVal message As String)
        strTipo = tipo
        strMessage = message
    End Sub
End Class
