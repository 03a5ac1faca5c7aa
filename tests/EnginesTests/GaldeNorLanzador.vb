''' <summary>
''' The program of the tests: "galdenor settings job i n" runs job (L, LC, LS or esc) of SistemaR.exe
''' (part 028) as GaldeNorEjecutor runs it behind the licence check, in a process of its own, as a fresh
''' SistemaR.exe would; the NorroRo tests hand its results to the web platform's services.
''' </summary>
Public Module GaldeNorLanzador
    Public Function Main(args() As String) As Integer
        If args.Length <> 5 OrElse args(0) <> "galdenor" Then Return 1
        Call New GaldeNorEjecutor().Ejecuta(args(1), args(2), CInt(args(3)), CInt(args(4)))
        Return 0
    End Function
End Module
