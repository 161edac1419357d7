' Stand-in for the ERP host's price-list form FRMMGLISE: the filter panel, the four list check
' boxes and the grid of the company's price lists (dsLise, table LISTSES).
Public Class FRMMGLISE
    Inherits Form

    Public fmFiltriColonna As Panel
    Public ckListino1 As CheckBox
    Public ckListino2 As CheckBox
    Public ckListino3 As CheckBox
    Public ckListino4 As CheckBox
    Public dsLise As New DataSet
    Public grLise As DataGridView

    Public Sub New(ByVal oApp As CLE__APP)
        Name = "FRMMGLISE"
        Text = "Listini"
        Size = New Size(1120, 520)
        fmFiltriColonna = New Panel With {.Name = "fmFiltriColonna", .Dock = DockStyle.Top, .Height = 85}
        Dim ckListini() As CheckBox = New CheckBox(3) {}
        For i As Integer = 0 To 3
            ckListini(i) = New CheckBox With {.Name = "ckListino" & (i + 1), .Text = "Listino " & (i + 1), .Location = New Point(10 + 110 * i, 10), .Size = New Size(100, 20)}
            fmFiltriColonna.Controls.Add(ckListini(i))
        Next
        ckListino1 = ckListini(0) : ckListino2 = ckListini(1) : ckListino3 = ckListini(2) : ckListino4 = ckListini(3)

        Using conn As New SqlConnection(oApp.ConnAzi)
            Using da As New SqlDataAdapter("SELECT listses.ls_codart, listses.ls_prz1, listses.ls_prz2, listses.ls_prz3, listses.ls_prz4, " &
                                           "listses.ls_dadata1, listses.ls_dadata2, listses.ls_dadata3, listses.ls_dadata4, artico.ar_descr AS xx_descart " &
                                           "FROM listses LEFT JOIN artico ON artico.codditt = listses.codditt AND artico.ar_codart = listses.ls_codart " &
                                           "WHERE listses.codditt = @ditta ORDER BY listses.ls_codart", conn)
                da.SelectCommand.Parameters.AddWithValue("@ditta", oApp.Ditta)
                da.Fill(dsLise, "LISTSES")
            End Using
        End Using
        grLise = New DataGridView With {.Name = "grLise", .Dock = DockStyle.Fill, .DataSource = dsLise.Tables("LISTSES")}
        Controls.Add(grLise)
        Controls.Add(fmFiltriColonna)
    End Sub

End Class
