Namespace FnFE
    Public Interface IDataSource
        Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As String, ByVal codEmpresa As Long) As String
    End Interface

    Public Class Funciones
        Implements IDataSource
        Private ser As New BD.ABD

        ' El campo de la fila de la tabla con ese codigo y esa empresa, o "" si no la hay.
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As String, ByVal codEmpresa As Long) As String Implements IDataSource.Descripcion_Tabla
            ' Created without a string so that ABD.Abrir fills in CadenaConexion, which must
            ' already be set.
            Using cn As New SqlClient.SqlConnection
                ser.Abrir(cn)
                ' Only codigo and codEmpresa are parameters; campo, tabla and campoCodigo go into
                ' the SQL text as they are, so they must be column and table names.
                Dim cmd As New SqlClient.SqlCommand("SELECT " & campo & " FROM " & tabla & _
                    " WHERE " & campoCodigo & " = @CODIGO AND CODEMPRESA = @CODEMPRESA", cn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
                ' No matching row gives Nothing and a null field gives DBNull; Convert.ToString
                ' turns either into an empty string.
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Function
    End Class
End Namespace
