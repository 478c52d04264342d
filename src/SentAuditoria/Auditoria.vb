''' <summary>
''' The audit log of the modules.
''' </summary>
Public Class Auditoria
    ''' <summary>
    ''' Holds only the text of the last insert; the command itself belongs to the caller.
    ''' </summary>
    Private sql As String

    ''' <summary>
    ''' Writes one AUDITORIA row through the caller's cmd, so inside the caller's transaction.
    ''' alta, modificacion and baja flag the kind of change.
    ''' </summary>
    Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal comprobante As String, ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha_documento As Date, ByVal fecha_movimiento As Date, ByVal observacion As String, ByVal importe As String, ByVal cantidad_items As Long, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal cmd As SqlCommand)
        sql = ""
        sql = "INSERT INTO AUDITORIA(MODULO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, FECHADOCUMENTO, FECHAMOVIMIENTO, OBSERVACION, IMPORTE, CANTIDADITEMS, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA) " & _
              "VALUES (@MODULO, @SUCURSAL, @COMPROBANTE, @NUMERO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHADOCUMENTO, @FECHAMOVIMIENTO, @OBSERVACION, @IMPORTE, @CANTIDADITEMS, @ALTA, @MODIFICACION, @BAJA, @CODUSUARIO, @CODEMPRESA)"
        cmd.CommandText = sql
        ' The caller's cmd may still carry the parameters of its previous statement, and clearing
        ' first keeps a repeated name such as @CODEMPRESA from being added twice.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@MODULO", modulo)
        cmd.Parameters.AddWithValue("@SUCURSAL", sucursal)
        cmd.Parameters.AddWithValue("@COMPROBANTE", comprobante)
        cmd.Parameters.AddWithValue("@NUMERO", numero)
        cmd.Parameters.AddWithValue("@MONEDA", moneda)
        cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
        cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
        ' Both dates go in as Date values, so they reach the server as dates rather than as text.
        cmd.Parameters.AddWithValue("@FECHADOCUMENTO", fecha_documento)
        cmd.Parameters.AddWithValue("@FECHAMOVIMIENTO", fecha_movimiento)
        cmd.Parameters.AddWithValue("@OBSERVACION", observacion)
        ' importe and the other String arguments are sent as text, and any conversion to the
        ' column's type is left to the server.
        cmd.Parameters.AddWithValue("@IMPORTE", importe)
        cmd.Parameters.AddWithValue("@CANTIDADITEMS", cantidad_items)
        cmd.Parameters.AddWithValue("@ALTA", alta)
        cmd.Parameters.AddWithValue("@MODIFICACION", modificacion)
        cmd.Parameters.AddWithValue("@BAJA", baja)
        cmd.Parameters.AddWithValue("@CODUSUARIO", codigo_usuario)
        cmd.Parameters.AddWithValue("@CODEMPRESA", codigo_empresa)
        ' Runs on whatever connection and transaction the caller has set on cmd. An error is
        ' thrown to the caller, which decides whether to roll back.
        cmd.ExecuteNonQuery()
        ' Clearing again leaves cmd without these 17 parameters for the caller's next statement.
        cmd.Parameters.Clear()
    End Sub
End Class
