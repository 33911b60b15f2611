' Stand-in for the main program that the updater updates: it has file version 1.0.0.1 and exits at once.
Module Program
    Sub Main()
    End Sub
End Module
