' Classes of the common libraries that RellenarPlantilla uses, with only the members it calls.
Namespace Global._Apunte
    Public Class cPreferenciasDeUsuario
    End Class
End Namespace

Namespace Global._Comunes
    ''' <summary>What the caller hands in: the database connection and the trace log.</summary>
    Public Class cComunArea
        Public BaseDatos As SqlConnection

        Public Sub New(ByVal cadenaConexion As String)
            BaseDatos = New SqlConnection(cadenaConexion)
        End Sub

        Public Sub Reabrir()
            If BaseDatos.State = ConnectionState.Open Then BaseDatos.Close()
            BaseDatos.Open()
        End Sub

        Public Sub Log(ByVal texto As String, ByVal categoria As String)
            Trace.WriteLine(texto, categoria)
        End Sub
    End Class

    ''' <summary>Runs a query; Campo gives a column of its first row, or Nothing when there is no row.</summary>
    Public Class cSelect_
        Private fila As DataRow

        Public Sub New(ByVal conexion As SqlConnection, ByVal sql As String)
            Dim tabla As New DataTable()
            Call New SqlDataAdapter(sql, conexion).Fill(tabla)
            If tabla.Rows.Count > 0 Then fila = tabla.Rows(0)
        End Sub

        Public Function Campo(ByVal nombre As String) As Object
            If fila Is Nothing Then Return Nothing
            Return fila(nombre)
        End Function
    End Class
End Namespace
