' Stand-in for the CAD host's API (not the real program): command and LISP registration attributes, plug-in start-up interface.
Namespace Autodesk.AutoCAD.Runtime

    <Flags>
    Public Enum CommandFlags
        Session = &H200000
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
    End Class

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class LispFunctionAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>Type codes of LISP values in a ResultBuffer.</summary>
    Public Enum LispDataType As Short
        None = 5000
        [Double] = 5001
        Int16 = 5003
        Text = 5005
        Int32 = 5010
        ListBegin = 5016
        ListEnd = 5017
        Nil = 5019
        T_atom = 5021
    End Enum

End Namespace
