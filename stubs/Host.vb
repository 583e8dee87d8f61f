' Stand-ins for two outside libraries that the panel only creates: Secure.Interface (the maker's
' security policy; the values are kept, nothing checks them here) and MahApps.Metro's DropDownButton,
' a WPF control that no registry here serves and that cannot run under Mono.

Namespace Secure.Interface
    Public Enum SecurityTypes
        None = 0
    End Enum

    Public Class SecurityPolicy
        Public ReadOnly Property Values As Object()
        Public Sub New(id As Integer, name As String, b1 As Boolean, b2 As Boolean, type As SecurityTypes, key As String, parent As SecurityPolicy)
            Values = {id, name, b1, b2, type, key, parent}
        End Sub
    End Class
End Namespace

Namespace MahApps.Metro.Controls
    Public Class DropDownButton
    End Class
End Namespace
