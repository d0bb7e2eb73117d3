' Stand-in for the main application, RaporPAUD.exe, which is not in this repository. PAUDRestorer
' only starts it; it says so and in which folder, then ends.
Module Program
    Sub Main()
        Console.WriteLine($"RaporPAUD stand-in started in {Environment.CurrentDirectory}")
    End Sub
End Module
