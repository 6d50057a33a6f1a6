' Stand-in for a web browser: it records the address it was given, one line in browser.log in the
' folder it was started from, and prints it.
Public Module Browser
    Public Sub Main(args As String())
        Dim address As String = String.Join(" ", args)
        IO.File.AppendAllText("browser.log", address & Environment.NewLine)
        Console.WriteLine("browser opened " & address)
    End Sub
End Module
