Module Program
    ' Opens the window named by the first argument; RayTracing5 when none is given.
    Sub Main(ByVal args() As String)
        Dim name As String = If(args.Length > 0, args(0), "RayTracing5")
        Application.Run(CType(Activator.CreateInstance(Type.GetType("Sience." & name, True)), Form))
    End Sub
End Module
