' Stand-in for System.Runtime.InteropServices.Marshal.ReleaseComObject, compiled into QualeLia
' only off Windows: there is no COM here, and the stand-in objects of stubs/ are plain objects,
' on which the framework's ReleaseComObject throws. A source type wins over the framework's.
Namespace Global.System.Runtime.InteropServices
    Friend NotInheritable Class Marshal
        ''' <summary>Nothing holds a COM reference: no count is left.</summary>
        Public Shared Function ReleaseComObject(o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
