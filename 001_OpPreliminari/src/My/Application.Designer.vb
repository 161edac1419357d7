Namespace My

    ''' <summary>
    ''' The compiler's My template supplies Main and the rest of this class; the project names
    ''' the form it starts with.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.OpPreliminari.fmOpPreliminari
        End Sub

    End Class

End Namespace
