''' <summary>
''' Collections of sales.
''' </summary>
Public Class Cobranzas
    Private ser As New BD.ABD
    Private sqlc As New SqlConnection
    Private cmd As New SqlCommand
    Private sql As String

    ''' <summary>
    ''' The sale's instalments (CODNUMEROCUOTA, IMPORTECUOTA) that the collection paid, as listed in
    ''' FACTURAAFECTADA, in instalment order. The connection closes with the reader.
    ''' </summary>
    Function Debitos_AnularDevolucion(ByVal codventa As Long, ByVal codempresa As Long, ByVal codcobranza As Long) As SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT FC.CODNUMEROCUOTA, FC.IMPORTECUOTA FROM FACTURACOBRAR FC INNER JOIN FACTURAAFECTADA FA " & _
              "ON FC.CODVENTA = FA.CODVENTA AND FC.CODNUMEROCUOTA = FA.CODNUMEROCUOTA AND FC.CODEMPRESA = FA.CODEMPRESA " & _
              "WHERE FA.CODCOBRANZA = @CODCOBRANZA AND FC.CODVENTA = @CODVENTA AND FC.CODEMPRESA = @CODEMPRESA " & _
              "ORDER BY FC.CODNUMEROCUOTA"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODCOBRANZA", codcobranza)
            cmd.Parameters.AddWithValue("@CODVENTA", codventa)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codempresa)
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ser.Cerrar(sqlc)
            Throw
        End Try
    End Function
End Class
