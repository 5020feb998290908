' Stand-in for the navigator programs LORLEVONavLoader3.exe and LORLEVOConnection3.exe, which the
' launcher carries as resources, writes to its Navigator folder and starts. Both resources hold this
' one program: it writes the arguments it was started with, one a line, to "<its own file>.log"
' beside itself, and exits.
Module Program

    Sub Main(args As String())
        Dim tSelf As String = Reflection.Assembly.GetExecutingAssembly().Location
        IO.File.WriteAllText(tSelf & ".log", String.Join(vbLf, args))
    End Sub

End Module
