Namespace BD
    Public Class ABD
        ' La cadena de conexion del proyecto; la fija quien usa la biblioteca.
        Public Shared Property CadenaConexion As String

        Public Sub Abrir(ByVal cn As SqlClient.SqlConnection)
            If String.IsNullOrEmpty(cn.ConnectionString) Then cn.ConnectionString = CadenaConexion
            cn.Open()
        End Sub
        Public Sub Cerrar(ByVal cn As SqlClient.SqlConnection)
            cn.Close()
        End Sub
    End Class
End Namespace
