' Lets a host re-hook assembly resolution for another domain or assembly, and add probe folders.
Imports System.Reflection

Namespace NorsaFen

Public Class LoadSharedDlls

    Public Shared ExtraFolders As New List(Of String)

    Public Shared Sub Patch(domain As AppDomain, exe_assembly As Assembly)
        Bootstrap.AssemblyResolver.HookAssemblyResolve(domain, exe_assembly)
    End Sub


End Class
End Namespace
