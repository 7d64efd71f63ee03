' Host example: plays the CAD program's part and no more. It opens a drawing of the stand-in
' (the file name from the first argument, else one of its own), makes it the active document,
' loads the plug-in and runs its command CBOX, found by its CommandMethod attribute.
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime

Module HostExample

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim fileName As String = If(args.Length > 0, args(0), IO.Path.Combine(IO.Path.GetTempPath(), "Drawing1.dwg"))
        Application.DocumentManager.MdiActiveDocument = New Document(fileName)

        Dim plugIn As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIOCBox.dll"))
        For Each oType As Type In plugIn.GetTypes()
            For Each oMethod As Reflection.MethodInfo In oType.GetMethods()
                Dim command As CommandMethodAttribute = oMethod.GetCustomAttributes(GetType(CommandMethodAttribute), False).FirstOrDefault()
                If command IsNot Nothing AndAlso command.GlobalName = "CBOX" Then
                    oMethod.Invoke(If(oMethod.IsStatic, Nothing, Activator.CreateInstance(oType)), Nothing)
                    Return
                End If
            Next
        Next
    End Sub

End Module
