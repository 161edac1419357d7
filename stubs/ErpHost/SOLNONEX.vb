' Stand-in for the ERP host's SOLNONEX controls: plain Windows Forms controls with the members the
' scripts use.
Public Class SOLNONEXButton
    Inherits Button
    Public Property ToolTip As String = ""
End Class

Public Class SOLNONEXLabel
    Inherits Label
End Class

Public Class SOLNONEXCheckBox
    Inherits CheckBox
End Class

Public Class SOLNONEXTextBoxStr
    Inherits TextBox
End Class

Public Class SOLNONEXTextBoxNum
    Inherits TextBox

    ''' <summary>Name of the host's look-up (zoom) opened from this field; stored only.</summary>
    Public ZoomName As String = ""

    Public Sub SOLNONEXSetParamZoom(ByVal strZoom As String)
        ZoomName = strZoom
    End Sub
End Class

Public Class SOLNONEXTextBoxData
    Inherits TextBox

    ''' <summary>The date typed, or 01/01/1900 when the field is empty or not a date.</summary>
    Public ReadOnly Property TextData As Date
        Get
            If IsDate(Text) Then Return CDate(Text)
            Return New Date(1900, 1, 1)
        End Get
    End Property
End Class
