Imports System.Data.Common
Imports System.Data.OleDb

Namespace RH_Eldedex.Utils
    Public Class IComparadorCapas
        Implements IComparer
        ''' <summary>
        ''' Sorts layers by LimiteSuperior, lowest first; limits that are equal or not comparable
        ''' (NaN) give 0.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Dim nx As XL.Capa = x
            Dim ny As XL.Capa = y
            If nx.LimiteSuperior > ny.LimiteSuperior Then
                Return 1
            ElseIf nx.LimiteSuperior < ny.LimiteSuperior Then
                Return -1
            Else
                Return 0
            End If
        End Function
    End Class

    ''' <summary>
    ''' Pairs a field name with whether that field exists.
    ''' </summary>
    Friend Structure ExisteCampo
        Public NombreCampo As String
        Public Existe As Boolean
    End Structure
End Namespace
