' Stand-in for the programs the scripts open, a web browser and Notepad: it records what it was
' given, one line in opened.log in the folder it was started from, and prints it.
Public Module Browser
    Public Sub Main(args As String())
        Dim address As String = String.Join(" ", args)
        IO.File.AppendAllText("opened.log", address & Environment.NewLine)
        Console.WriteLine("opened " & address)
    End Sub
End Module
