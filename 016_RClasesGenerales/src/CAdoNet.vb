Imports System.Data.OleDb

''' <summary>
''' Reads whole tables of an Access portfolio file into a DataTable (the R loaders' data access).
''' </summary>
Public Class CAdoNet

    ''' <summary>
    ''' Every row of the table NombreTablaAcceess in the Access file RutaNombreArchivoAccess.
    ''' </summary>
    Public Function LeerBDAccess(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String) As DataTable
        Dim ACE As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess)
        Dim OCommand As New OleDbCommand("SELECT * FROM " & NombreTablaAcceess, ACE)
        Return Llenar(ACE, OCommand, NombreTablaAcceess)
    End Function

    ''' <summary>
    ''' The rows of the table NombreTablaAcceess (the buildings of the group policies) that belong to
    ''' the policy numPol. The table has no policy-type column: tipoPol selects no rows.
    ''' </summary>
    Public Function LeerDBAccessColectivas(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String, ByVal numPol As String, ByVal tipoPol As Integer) As DataTable
        Dim ACE As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess)
        Dim OCommand As New OleDbCommand("SELECT * FROM " & NombreTablaAcceess & " WHERE NUM_POLIZA = ?", ACE)
        OCommand.Parameters.AddWithValue("NUM_POLIZA", If(numPol, ""))
        Return Llenar(ACE, OCommand, NombreTablaAcceess)
    End Function

    Private Function Llenar(ByVal ACE As OleDbConnection, ByVal OCommand As OleDbCommand, ByVal NombreTabla As String) As DataTable
        Dim DSSistema As New DataSet()
        Try
            ACE.Open()
            Using OleDBDA As New OleDbDataAdapter(OCommand)
                OleDBDA.Fill(DSSistema, NombreTabla)
            End Using
            Return DSSistema.Tables(NombreTabla)
        Finally
            OCommand.Dispose()
            ACE.Close()
        End Try
    End Function

End Class
