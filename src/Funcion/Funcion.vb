''' <summary>
''' Single values read from any table, each on its own connection.
''' </summary>
Public Class Funcion
    Private ser As New BD.ABD
    Private sqlc As New SqlConnection
    Private cmd As New SqlCommand
    Private sql As String

    ''' <summary>
    ''' The trimmed text of campo in the row of tabla whose campoCodigo is codigo for the company,
    ''' "" when there is none.
    ''' </summary>
    Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Long, ByVal empresa As Long) As String
        sql = ""
        sql = "SELECT RTRIM(" & campo & ") FROM " & tabla & " WHERE " & campoCodigo & " = @VALOR0 AND CODEMPRESA = @VALOR1"
        Return Convert.ToString(Escalar(codigo, empresa))
    End Function

    ''' <summary>
    ''' ISNULL(MAX(campo), 0) of tabla, which may carry its own WHERE.
    ''' </summary>
    Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
        sql = ""
        sql = "SELECT ISNULL(MAX(" & campo & "), 0) FROM " & tabla
        Return Escalar()
    End Function

    ''' <summary>
    ''' campo of the row of tabla whose campoCodigo is valor for the company, 0 when there is none.
    ''' </summary>
    Function Validar_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal valor As Long, ByVal empresa As Long) As Long
        sql = ""
        sql = "SELECT " & campo & " FROM " & tabla & " WHERE " & campoCodigo & " = @VALOR0 AND CODEMPRESA = @VALOR1"
        Return If(Escalar(valor, empresa), 0)
    End Function

    Private Function Escalar(ByVal ParamArray valores() As Object) As Object
        ser.Abrir(sqlc)
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@VALOR" & i, valores(i))
            Next
            Escalar = cmd.ExecuteScalar
        Finally
            ser.Cerrar(sqlc)
        End Try
        If IsDBNull(Escalar) Then Escalar = Nothing
    End Function
End Class
