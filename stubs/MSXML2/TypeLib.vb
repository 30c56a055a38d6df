' Stand-in for the COM class Scriptlet.TypeLib: CreateObject("scriptlet.typelib") finds it by its
' ProgId beside the calling assembly. Guid gives a new GUID in braces on each call.
<Runtime.InteropServices.ProgId("Scriptlet.TypeLib")> Public Class TypeLib
    Public ReadOnly Property Guid As String
        Get
            Return System.Guid.NewGuid().ToString("B").ToUpper()
        End Get
    End Property
End Class
