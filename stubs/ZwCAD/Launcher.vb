' Stand-in for the CAD host's start-up (the host is not to be had here): it loads the plug-in DLL
' named first on the command line and runs the command named second, on an STA thread.
Imports System.Reflection
Imports System.Threading
Imports ZwSoft.ZwCAD.Runtime

Module Launcher
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: ZwCAD <plug-in dll> <command>")
            Return 2
        End If
        Dim command As MethodInfo = Nothing
        For Each type In Assembly.LoadFrom(args(0)).GetTypes()
            For Each method In type.GetMethods()
                Dim mark = method.GetCustomAttribute(Of CommandMethodAttribute)()
                If mark IsNot Nothing AndAlso String.Equals(mark.GlobalName, args(1), StringComparison.OrdinalIgnoreCase) Then
                    command = method
                End If
            Next
        Next
        If command Is Nothing Then
            Console.Error.WriteLine("Unknown command: " & args(1))
            Return 1
        End If
        Dim worker As New Thread(Sub() command.Invoke(If(command.IsStatic, Nothing, Activator.CreateInstance(command.DeclaringType)), Nothing))
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        worker.Join()
        Return 0
    End Function
End Module
