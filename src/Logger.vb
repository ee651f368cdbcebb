''' <summary>
''' Holds the program's one Log instance, which MainWindow starts when it loads.
''' </summary>
Public Module Program

    Public Property Logger As Log

End Module
