' STAND-IN for a game program, not a game. Point a game's path (gamepaths.xml) at it: each start
' appends the working directory and the command line it was given to joins.log beside it, and
' prints them, so a join can be seen.
Module GameProgram
    Sub Main(ByVal args() As String)
        Dim Line As String = Environment.CurrentDirectory & vbTab & String.Join(" ", args)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "joins.log"), Line & Environment.NewLine)
        Console.WriteLine("Started in " & Environment.CurrentDirectory & " with: " & String.Join(" ", args))
    End Sub
End Module
