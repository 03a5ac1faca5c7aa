' Keeps a shared, process-wide list of country models: constructing the factory refills it, and
' the shared lookups read it. getPais walks the list for a matching Clave, and paisesDisponibles
' copies the list into a Hashtable keyed by Clave. Before any construction, both see an empty
' list.
Imports WELTEZO.FileTypes
Public Class FabricaDePaises
    Private Shared mvarPaisesCargados As ArrayList = New ArrayList()
    ''' <summary>
    ''' Each construction replaces the loaded models with a new Mexico model built from DirIni,
    ''' so every Clave appears once in the list.
    ''' </summary>
    Public Sub New(ByVal DirIni As String)
        Dim NewMexico As Mexico
        NewMexico = New Mexico(DirIni)
        mvarPaisesCargados.Clear()
        mvarPaisesCargados.Add(NewMexico)
    End Sub

    Public Shared Function getPais(ByVal clave As Integer) As Ipais
        Dim uno_pais As Object

        For Each uno_pais In mvarPaisesCargados
            Dim item_pais0 As Ipais = CType(uno_pais, Ipais)

            If item_pais0.Clave = clave Then
                Return item_pais0
            End If
        Next uno_pais

        ' Reached only when no loaded country has the requested Clave, including when the list is
        ' empty.
        Throw New Exception(String.Format(My.Resources.Textos.SolicitadoPaisClaveNoExiste, clave))
    End Function

    Public Shared Function paisesDisponibles() As Hashtable
        Dim mihash As Hashtable
        Dim uno_pais As Object
        Dim item_pais As Ipais

        mihash = New Hashtable

        For Each uno_pais In mvarPaisesCargados
            item_pais = CType(uno_pais, Ipais)
            mihash.Add(CInt(item_pais.Clave), item_pais)
        Next uno_pais

        Return mihash
    End Function
End Class
