' Stand-in for the ERP host's script base class INT__SCRIPT: the host creates a script and calls
' its Exec; the base adds nothing here.
Public Class INT__SCRIPT
End Class
