' Does the ERP host's part for the script BNMGSTLIVBS: opens the price-list form FRMMGLISE of a
' company, lets the script add its controls (InitControls) and hands the click of its Importa
' button to the script (cmdImporta_Click).
' Usage: BNMGSTLIVBSExample <company> <server folder> "<connection string>"
Module Example

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: BNMGSTLIVBSExample <company> <server folder> ""<connection string>""")
            Return 2
        End If
        Dim oApp As New CLE__APP With {.Ditta = args(0), .ServerDir = args(1), .ConnAzi = args(2)}
        If Not oApp.ServerDir.EndsWith(IO.Path.DirectorySeparatorChar) Then oApp.ServerDir &= IO.Path.DirectorySeparatorChar
        oApp.ErrorLogFile = oApp.ServerDir & "BNMGSTLIVBS.err"
        Dim frm As New FRMMGLISE(oApp)
        Dim oScript As New BNMGSTLIVBS
        oScript.Exec("InitControls", oApp, frm, Nothing)
        AddHandler oScript.cmdImporta.Click, Sub() oScript.Exec("cmdImporta_Click", oApp, frm, Nothing)
        Application.Run(frm)
        Return 0
    End Function

End Module
