' Stand-in for the game RECLAIM.exe, which can't be had here. It records that it ran and in which
' working folder, by adding a line to reclaim-ran.txt in that folder, and exits.
Module Game
    Sub Main()
        Dim here = IO.Directory.GetCurrentDirectory()
        IO.File.AppendAllText(IO.Path.Combine(here, "reclaim-ran.txt"), $"RECLAIM ran in {here}{Environment.NewLine}")
        Console.WriteLine($"RECLAIM ran in {here}")
    End Sub
End Module
