' Declares an empty class, hidden from COM, that defines no members.
Namespace Remoting
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CPackedArgument
End Class
End Namespace
