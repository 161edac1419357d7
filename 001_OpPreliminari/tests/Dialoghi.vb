''' <summary>
''' Answers the modal dialogs (message boxes, input boxes, file dialogs) that the code under test
''' opens on this thread, from a Windows Forms timer that ticks inside their message loop. The
''' answer is chosen from the dialog's text: "" presses its default button, "Yes", "No", "OK"...
''' the button of that text, and "=text" types the text into its first field, then presses the
''' default button. Every text seen is kept in Testi.
''' </summary>
Public NotInheritable Class Dialoghi
    Implements IDisposable

    Public ReadOnly Testi As New List(Of String)
    Private ReadOnly fnRisposta As Func(Of String, String)
    Private ReadOnly Risposti As New HashSet(Of Form)
    Private WithEvents tmrControllo As New Timer With {.Interval = 50}

    Public Sub New(Optional ByVal risposta As Func(Of String, String) = Nothing)
        fnRisposta = If(risposta, Function(t As String) "")
        tmrControllo.Start()
    End Sub

    ''' <summary>All texts seen, one after the other.</summary>
    Public Function Tutti() As String
        Return String.Join(vbLf, Testi)
    End Function

    Private Sub tmrControllo_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrControllo.Tick
        For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If Not frm.Modal OrElse Not frm.Visible OrElse Risposti.Contains(frm) Then Continue For
            Risposti.Add(frm)
            Dim fiTesto = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim strTesto As String = If(fiTesto IsNot Nothing, CStr(fiTesto.GetValue(frm)), String.Join(" ", Controlli(frm).OfType(Of Label)().Select(Function(l) l.Text)))
            Testi.Add(strTesto)
            Dim strRisposta As String = fnRisposta(strTesto)
            If strRisposta.StartsWith("=") Then
                frm.Controls.Cast(Of Control)().First(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown)).Text = strRisposta.Substring(1)
                strRisposta = ""
            End If
            Dim btn As Button = If(strRisposta = "", CType(frm.AcceptButton, Button),
                                   Controlli(frm).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = strRisposta))
            btn.PerformClick()
        Next
    End Sub

    Private Shared Function Controlli(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(k) {k}.Concat(Controlli(k)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrControllo.Stop()
        tmrControllo.Dispose()
    End Sub

End Class
