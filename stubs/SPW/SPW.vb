' Stand-in for SPW.exe, the main ERP program, which is outside this project: each start adds
' a line with its arguments to SPW.log beside it, and the program ends.
Module SPW
    Sub Main(args As String())
        IO.File.AppendAllText(IO.Path.ChangeExtension(Reflection.Assembly.GetEntryAssembly().Location, "log"), String.Join(" ", args) & vbLf)
    End Sub
End Module
