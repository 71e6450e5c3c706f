' Stand-in for WGUpdater.exe, the maker's updater, not the updater itself: it only says on standard
' output that it started, so a run shows that SynoTor handed over to it.
Module Programma
    Sub Main()
        System.Console.WriteLine("WGUpdater avviato: aggiornamento di SynoTor")
    End Sub
End Module
