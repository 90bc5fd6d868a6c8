' Stand-in for System.Runtime.InteropServices.Marshal.ReleaseComObject under Mono, which throws for
' anything but a COM object: there is no COM here, and the capture host's stand-in objects are plain
' managed objects, so there is no reference to release. Compiled into 003 on non-Windows.
Namespace Global.System.Runtime.InteropServices
    Public Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
