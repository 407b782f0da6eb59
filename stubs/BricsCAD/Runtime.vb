' Stand-in for the BricsCAD host: CommandMethodAttribute, and the host's start, which loads a
' plug-in as NETLOAD does and runs one of its commands as typing its name does:
'   BricsCAD.exe <plug-in .dll> <command>
Imports System.Reflection

Namespace Bricscad.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Module Host
        <STAThread>
        Public Sub Main(args As String())
            Dim plugin = Assembly.LoadFrom(args(0))
            Dim command = plugin.GetTypes().SelectMany(Function(t) t.GetMethods()).
                First(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)()?.GlobalName = args(1))
            command.Invoke(If(command.IsStatic, Nothing, Activator.CreateInstance(command.DeclaringType)), Nothing)
        End Sub
    End Module
End Namespace
