' Stand-in for the program that the launcher installs and starts: it records, in its working folder, that it started and from where.
Module Program
    Sub Main()
        System.IO.File.AppendAllText("swissphone_avviato.log", "Avviato da " & System.Reflection.Assembly.GetExecutingAssembly().Location & Environment.NewLine)
    End Sub
End Module
