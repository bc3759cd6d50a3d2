''' <summary>
''' The SQL Server stand-in's program (see Server): SqlServer.exe folder port database=script.sql [database=script.sql ...]
''' Builds each database anew in folder from its scripts, in the order given (the schema first,
''' then any scripts with rows), then serves 127.0.0.1:port until it is stopped.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Server.Folder = args(0)
        Directory.CreateDirectory(Server.Folder)
        For Each f In Directory.GetFiles(Server.Folder, "*.db")
            File.Delete(f)
        Next
        For Each a In args.Skip(2)
            Dim i = a.IndexOf("="c)
            Server.Load(a.Substring(0, i), File.ReadAllText(a.Substring(i + 1)))
        Next
        Server.Listen(CInt(args(1)))
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(1) & ", databases in " & Server.Folder)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
