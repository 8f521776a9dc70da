' Stand-in for the main program that the updater starts: it writes started.txt beside itself.
Module Program
    Sub Main()
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "started.txt"), "MainApp started" & vbCrLf)
    End Sub
End Module
