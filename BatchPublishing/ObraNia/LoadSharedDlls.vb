' Keeps extra folders that the assembly resolver searches last, and hooks that resolver into an
' application domain.
Namespace ObraNia
Public Class LoadSharedDlls
    Public Shared ExtraFolders As New List(Of String)

    Public Shared Sub Patch(ByVal domain As System.AppDomain,
                            ByVal exe_assembly As System.Reflection.Assembly)

        BatchPublishing.AssemblyResolver.Register(domain, exe_assembly)

    End Sub


 End Class
End Namespace
