''' <summary>Writes the audit trail of the data-access classes.</summary>
Public Class Auditoria
    ''' <summary>
    ''' Inserts one AUDITORIA row through the caller's command, so inside its transaction; a failure
    ''' propagates to the caller. The command's parameters are left empty.
    ''' </summary>
    Sub InsertarTabla(ByVal tabla As String, ByVal clave As String, ByVal valores As String, _
                      ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, _
                      ByVal codUsuario As String, ByVal codEmpresa As String, ByVal cmd As SqlClient.SqlCommand)
        Try
            cmd.CommandText = "INSERT INTO AUDITORIA(TABLA,CLAVE,VALORES,ALTA,MODIFICACION,BAJA,CODUSUARIO,CODEMPRESA,FECGRA) " & _
                              "VALUES (@TABLA,@CLAVE,@VALORES,@ALTA,@MODIFICACION,@BAJA,@CODUSUARIO,@CODEMPRESA,@FECGRA)"
            cmd.Parameters.AddWithValue("@TABLA", tabla)
            cmd.Parameters.AddWithValue("@CLAVE", clave)
            cmd.Parameters.AddWithValue("@VALORES", valores)
            cmd.Parameters.AddWithValue("@ALTA", alta)
            cmd.Parameters.AddWithValue("@MODIFICACION", modificacion)
            cmd.Parameters.AddWithValue("@BAJA", baja)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.Parameters.AddWithValue("@FECGRA", Now)
            cmd.ExecuteNonQuery()
        Finally
            cmd.Parameters.Clear()
        End Try
    End Sub
End Class
