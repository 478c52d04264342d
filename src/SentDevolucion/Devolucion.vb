' Records, reads, deletes and voids product returns in a SQL Server database, keeping branch stock
' in PRODUCTOSUCURSAL in step with each return's detail lines. insertar, eliminar and anular open
' the shared connection, run every statement through the shared command inside one snapshot
' transaction, log an audit movement through that same command, and then commit or roll back as a
' unit. The read methods refill class-level DataTables, so each call clears the rows of the table
' an earlier call returned. Every method goes through the same connection, command and reader
' fields, so calls on one instance must not overlap.
Imports System.Data.SqlClient


Public Class Devolucion
    ''' <summary>
    ''' Helper objects shared by all methods. funcion looks up descriptions, codes and maxima, and
    ''' auditoria writes the audit movement at the end of each change.
    ''' </summary>
    Private funcion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Used only by anular, to read the installments whose balances are restored when a return tied
    ''' to a collection is voided.
    ''' </summary>
    Private cobranzas As New SentCobranzas.Cobranzas

    ''' <summary>
    ''' ser opens and closes sqlc. Every method calls ser.Abrir at the start and ser.Cerrar in
    ''' Finally, so the connection is open only for the length of one call.
    ''' </summary>
    Private ser As New BD.ABD
    Private sqlc As New SqlConnection
    ''' <summary>
    ''' The single command each method reuses. The transactional methods set its Transaction. The
    ''' read methods set only its Connection and CommandText.
    ''' </summary>
    Private cmd As New SqlCommand
    Private myTrans As SqlTransaction
    Private sql As String
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    ''' <summary>
    ''' Each reader fills its own named table and returns that same instance. A caller keeping the
    ''' result sees it cleared and refilled on the next call to that reader.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dtDetalle As New DataTable("DETALLE")
    Private dtProducto As New DataTable("PRODUCTO")
    Private dtPrioridad As New DataTable("PRIORIDAD")
    Private dt As New DataTable

    ''' <summary>
    ''' Saves a new return and returns its CODDEVOLUCION, or 0 after showing the error and rolling
    ''' back. Since codes start at 1, 0 always means failure. The method writes the header, then one
    ''' DEVOLUCIONDETALLE row per row of detalles with LINEANUMERO equal to the row index from 0,
    ''' then adds each returned quantity to branch stock, then logs the audit movement. All of this
    ''' runs in one transaction. detalles must carry the columns read below as text, with comma
    ''' decimals and dot thousands.
    ''' </summary>
    Function insertar(ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, ByVal codigo_cliente As Long, ByVal codigo_comprobante As Integer, ByVal numero_Devolucion As String, ByVal fecha_Devolucion As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, ByVal total_Devolucion As String, ByVal total_descuento As String, ByVal codventas As String, ByVal porcendescuento As String, ByVal detalles As DataTable, ByVal codigo_ip As String, ByVal codvendedor As Long, ByVal numerodevolucion As String, ByVal timbrado As String, ByVal observacion As String) As Long
        ser.Abrir(sqlc)
        ' The transaction is named so the Rollback in the Catch block refers to it. The database
        ' must allow snapshot isolation for the statements to run.
        myTrans = sqlc.BeginTransaction(IsolationLevel.Snapshot, "InsertarDevoluciones")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        ' A sale code that CDbl reads as zero becomes the marker "Null", which the @CODVENTA
        ' parameter turns into DBNull. For example, "0" gives a return stored with CODVENTA NULL,
        ' tied to no sale.
        If CDbl(codventas) = 0 Then codventas = "Null"
        Dim cantidad As String
        Dim costoPromedio As String
        ' Every new return is stored with ESTADO 0. anular later sets it to 1. cantidad_devuelta
        ' counts only ESTADO 0, and eliminar gives back stock only for ESTADO "0".
        Dim estado As Integer = 0
        Dim i As Integer

        Try
            sql = ""
            ' Two numbers are settled here. CODDEVOLUCION is the table maximum plus one, so an
            ' empty table gives 1. NUMDEVOLUCION starts at the number passed in and goes up by one
            ' while that number already exists for this voucher type. With 100 and 101 taken, a
            ' request for 100 is stored as 102. DETPC.ULTIMO gets numerodevolucion as passed, not
            ' the number the loop settled on. The final SELECT is the only result set read back.
            ' Both reads lock DEVOLUCION to the end of the transaction, so a return saved at the
            ' same time waits and then counts this one.
            sql = "DECLARE @EXISTE INTEGER, @CONDICION INTEGER, @NUMEROCOMPROBANTE VARCHAR(20), @NUMORDEN VARCHAR(20), @CODIGO AS NUMERIC(18) " & _
                  "SET @CODIGO = (SELECT ISNULL(MAX(CODDEVOLUCION), 0) + 1 FROM DEVOLUCION WITH (UPDLOCK, HOLDLOCK)) " & _
                  "SET  @CONDICION = 10 /*SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO+1,1) AS ULTIMO FROM DETPC D WHERE D.CODEMPRESA = " & codigo_empresa & " AND D.CODSUCURSAL = " & codigo_sucursal & " AND D.IP = @IP AND D.CODCOMPROBANTE = " & codigo_comprobante & ") */ SET @NUMORDEN = @NUMDEVOLUCION " & _
                  "WHILE @CONDICION = 10 " & _
                  "	BEGIN " & _
                  "		SELECT @EXISTE=ISNULL(MAX(CODDEVOLUCION),0) FROM DEVOLUCION WITH (UPDLOCK, HOLDLOCK) " & _
                  "       WHERE NUMDEVOLUCION = @NUMORDEN AND CODCOMPROBANTE = " & codigo_comprobante & _
                  " 		IF @EXISTE = 0 " & _
                  "			BEGIN " & _
                  "				SET @NUMEROCOMPROBANTE = @NUMORDEN " & _
                  "				SET @CONDICION=20 " & _
                  "			END " & _
                  "		ELSE " & _
                  "			BEGIN " & _
                  "				SET @NUMORDEN = @NUMORDEN + 1 " & _
                  "			END " & _
                  "		END " & _
                  "INSERT INTO DEVOLUCION(CODDEVOLUCION, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODVENTA, COTIZACION1, COTIZACION2, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDEVOLUCION, TOTALDESCUENTO, PORCENTAJEDESCUENTO, FECGRA, CODVENDEDOR, ESTADO, TIMBRADO, OBSERVACION)  VALUES (@CODIGO, " & codigo_moneda & ", " & codigo_usuario & ", " & codigo_empresa & ", " & codigo_sucursal & ", " & codigo_cliente & ", " & codigo_comprobante & ", @NUMEROCOMPROBANTE, @FECHADEVOLUCION, @CODVENTA, @COTIZACION1, @COTIZACION2, @TOTALEXENTA, @TOTALGRAVADA, @TOTALIVA, @TOTALDEVOLUCION, @TOTALDESCUENTO, @PORCENTAJEDESCUENTO,GETDATE(), " & codvendedor & ", " & estado & ", @TIMBRADO, @OBSERVACION)" & _
                  "UPDATE DETPC SET ULTIMO = @ULTIMO WHERE IP = @IP AND CODEMPRESA = " & codigo_empresa & " AND CODSUCURSAL = " & codigo_sucursal & " AND CODCOMPROBANTE = " & codigo_comprobante & " " & _
                  "SELECT @CODIGO AS CODIGO "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' A Nothing string becomes "". Without this the parameter would have no value and the
            ' batch would fail. @IP only selects which DETPC row gets ULTIMO.
            cmd.Parameters.AddWithValue("@IP", If(codigo_ip, ""))
            ' The loop's @NUMORDEN + 1 converts this text to a number whenever the number is
            ' already taken. It therefore has to be numeric text, so "100" becomes "101".
            cmd.Parameters.AddWithValue("@NUMDEVOLUCION", If(numero_Devolucion, ""))
            cmd.Parameters.AddWithValue("@FECHADEVOLUCION", fecha_Devolucion)
            cmd.Parameters.AddWithValue("@OBSERVACION", If(observacion, ""))
            cmd.Parameters.AddWithValue("@CODVENTA", If(codventas = "Null", CObj(DBNull.Value), CObj(codventas)))
            ' The quotes and totals go in as the caller's strings, and SQL Server converts them to
            ' the column types. Unlike the detail values below, they are not reformatted here.
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@TOTALEXENTA", total_exenta)
            cmd.Parameters.AddWithValue("@TOTALGRAVADA", total_gravada)
            cmd.Parameters.AddWithValue("@TOTALIVA", total_iva)
            cmd.Parameters.AddWithValue("@TOTALDEVOLUCION", total_Devolucion)
            cmd.Parameters.AddWithValue("@TOTALDESCUENTO", total_descuento)
            cmd.Parameters.AddWithValue("@PORCENTAJEDESCUENTO", porcendescuento)
            cmd.Parameters.AddWithValue("@TIMBRADO", timbrado)
            cmd.Parameters.AddWithValue("@ULTIMO", numerodevolucion)
            ' Running the batch inserts the header and updates DETPC. The single row read back
            ' carries the new code, which is then written as literal text into every detail
            ' statement.
            dr = cmd.ExecuteReader
            If dr.HasRows = True Then
                dr.Read()
                insertar = dr("CODIGO")
                dr.Close()
            End If
            cmd.Parameters.Clear()

            sql = ""
            For i = 0 To detalles.Rows.Count - 1

                ' Dots are dropped as thousands separators and the comma becomes the decimal
                ' point, so "1.234,5" becomes "1234.5". Each numeric column below gets the same
                ' treatment. A value already written as "1234.5" would come out as "12345".
                cantidad = detalles.Rows(i).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                Dim precioVentaBruto As String = detalles.Rows(i).Item("precioventabruto")
                precioVentaBruto = precioVentaBruto.Replace(".", "")
                precioVentaBruto = precioVentaBruto.Replace(",", ".")

                Dim precioVentaNeto As String = detalles.Rows(i).Item("precioventaneto")
                precioVentaNeto = precioVentaNeto.Replace(".", "")
                precioVentaNeto = precioVentaNeto.Replace(",", ".")

                Dim precioVentaLista As String = detalles.Rows(i).Item("precioventalista")
                precioVentaLista = precioVentaLista.Replace(".", "")
                precioVentaLista = precioVentaLista.Replace(",", ".")

                costoPromedio = detalles.Rows(i).Item("costopromedio")
                costoPromedio = costoPromedio.Replace(".", "")
                costoPromedio = costoPromedio.Replace(",", ".")

                Dim costoUltimo As String = detalles.Rows(i).Item("ultimocosto")
                costoUltimo = costoUltimo.Replace(".", "")
                costoUltimo = costoUltimo.Replace(",", ".")

                Dim porcIva As String = detalles.Rows(i).Item("poriva")
                porcIva = porcIva.Replace(".", "")
                porcIva = porcIva.Replace(",", ".")

                Dim porcDesc As String = detalles.Rows(i).Item("pordesc")
                porcDesc = porcDesc.Replace(".", "")
                porcDesc = porcDesc.Replace(",", ".")

                Dim porcComision As String = detalles.Rows(i).Item("porcencomi")
                porcComision = porcComision.Replace(".", "")
                porcComision = porcComision.Replace(",", ".")

                sql = ""
                ' For each line, the batch inserts the detail row and then adds the returned
                ' quantity to the product's stock at this branch. With 5 in stock and 2 returned,
                ' the stock becomes 7. If the branch has no row for the product yet, one is
                ' created with CANTIDAD equal to the returned quantity, STOCKINICIAL 0 and
                ' ULTIMOINVENTARIO set to the return date.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18), @CODSUCURSAL NUMERIC(18) " & vbNewLine
                sql = sql & "INSERT INTO DEVOLUCIONDETALLE(CODPRODUCTO, CODDEVOLUCION, CANTIDADDEVUELTA, PRECIOBRUTO, PRECIONETO, COSTOPROMEDIO, COSTOULTIMO, IVA, [DESC], LINEANUMERO) VALUES (@PRODUCTO, " & insertar & ", @CANTIDAD, @PRECIOBRUTO, @PRECIONETO, @COSTOPROMEDIO, @COSTOULTIMO, @IVA, @DESCUENTO, " & i & ") " & _
                    "SET @CODPRODUCTO = @PRODUCTO " & vbNewLine & _
                    "SET @CODSUCURSAL = " & codigo_sucursal & " " & vbNewLine & _
                    "IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbNewLine & _
                    "BEGIN" & _
                    "    UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD" & _
                    "    WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL" & _
                    " END " & vbNewLine & _
                    "ELSE BEGIN" & _
                    "    INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD," & _
                    "    STOCKINICIAL,ULTIMOINVENTARIO,FECGRA)" & _
                    "    VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD, 0, @FECHADEVOLUCION, GETDATE()) " & _
                    "END " & vbNewLine
                cmd.CommandText = sql
                ' Parameter names repeat for every line, so the collection is cleared before each
                ' row's values are added.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PRODUCTO", detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@CANTIDAD", cantidad)
                cmd.Parameters.AddWithValue("@PRECIOBRUTO", precioVentaBruto)
                cmd.Parameters.AddWithValue("@PRECIONETO", precioVentaNeto)
                cmd.Parameters.AddWithValue("@COSTOPROMEDIO", costoPromedio)
                cmd.Parameters.AddWithValue("@COSTOULTIMO", costoUltimo)
                cmd.Parameters.AddWithValue("@IVA", porcIva)
                cmd.Parameters.AddWithValue("@DESCUENTO", porcDesc)
                cmd.Parameters.AddWithValue("@FECHADEVOLUCION", fecha_Devolucion)
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            ' The audit entry gets the descriptions of branch, voucher type and currency, plus the
            ' line count. It is given the number the caller requested, not the one the SQL loop
            ' may have moved to. cmd is passed along carrying the open transaction, so the entry
            ' stands or falls with the return.
            auditoria.InsertarMovimiento("Devolución", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " ", numero_Devolucion & " ", funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_Devolucion, Now.ToShortDateString, "", total_Devolucion, detalles.Rows.Count, 1, 0, 0, codigo_usuario, codigo_empresa, cmd)

            myTrans.Commit()
            Return insertar

        Catch ex As Exception
            ' Any failure in the header, a detail line or the audit undoes everything written so
            ' far. The caller receives 0.
            MsgBox(ex.ToString)
            myTrans.Rollback("InsertarDevoluciones")
            Return 0
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a return's detail rows and header in one transaction and returns True on commit or
    ''' False on any error, without a message. estado is the return's current ESTADO as text. When
    ''' it is "0", the returned quantities are first subtracted from branch stock. A voided return
    ''' already had its stock subtracted by anular, so it skips this step.
    ''' </summary>
    Function eliminar(ByVal cod_Devolucion As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_moneda As Long, ByVal codigo_comprobante As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha_devolucion As String, ByVal total_devolucion As String, ByVal numdevolucion As String, ByVal estado As String) As Boolean

        ser.Abrir(sqlc)
        Dim transaccion As SqlTransaction = sqlc.BeginTransaction(IsolationLevel.Snapshot, "EliminarDevolucion")
        cmd.Connection = sqlc
        cmd.Transaction = transaccion
        Dim cantidad As String
        Dim i As Integer
        Try
            If estado.Trim = "0" Then
                For i = 0 To detalles.Rows.Count - 1
                    cantidad = detalles.Rows(i).Item("cantidad")
                    cantidad = cantidad.Replace(".", "")
                    cantidad = cantidad.Replace(",", ".")
                    sql = ""
                    ' This subtracts without checking ACTUALIZARSTOCK. A product with no
                    ' PRODUCTOSUCURSAL row at this branch matches nothing and is left as is.
                    sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD" & _
                          " WHERE CODSUCURSAL = " & codigo_sucursal & _
                          " AND CODPRODUCTO = @PRODUCTO"

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CANTIDAD", cantidad)
                    cmd.Parameters.AddWithValue("@PRODUCTO", detalles.Rows(i).Item("Codproducto"))
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()
            End If

            sql = ""
            ' Detail rows are removed before the header, so no DEVOLUCIONDETALLE row is left
            ' pointing at a deleted return.
            sql = "DELETE FROM DEVOLUCIONDETALLE WHERE CODDEVOLUCION = " & cod_Devolucion & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM DEVOLUCION WHERE CODDEVOLUCION = " & cod_Devolucion & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit uses the same description lookups as insertar but a different final flag
            ' pattern, and it runs through cmd inside this transaction.
            auditoria.InsertarMovimiento("Devolución", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " ", numdevolucion, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_devolucion, Now.ToShortDateString, "", total_devolucion, detalles.Rows.Count, 0, 0, 1, codigo_usuario, codigo_empresa, cmd)
            transaccion.Commit()
            Return True

        Catch ex As Exception
            transaccion.Rollback("EliminarDevolucion")
            Return False
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Lists the CODDEVOLUCION of every return for one company. There is no ORDER BY, so the order
    ''' is whatever the server returns.
    ''' </summary>
    Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""
            ' An error is shown, and the caller gets whatever rows were filled, possibly none.
            sql = "SELECT CODDEVOLUCION AS CODDEVOLUCION FROM DEVOLUCION " & _
            "WHERE CODEMPRESA = " & codigo_empresa & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' Returns the header of one return with the names of its branch, voucher type, client, seller
    ''' and currency, and dates as dd/mm/yyyy. Because those joins are inner, a return missing any
    ''' of these rows comes back empty. The sale joins are outer, so a return with no sale gives
    ''' CODVENTA 0 and empty sale fields. ESTADO and TIMBRADO default to 0 and "".
    ''' </summary>
    Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""
            sql = " SELECT D.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                  " RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
                  " D.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE)AS DESCOMPROBANTE, " & _
                  " D.NUMDEVOLUCION, CONVERT(VARCHAR(10), D.FECGRA, 103) AS FECGRA, " & _
                  " CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, " & _
                  " D.CODCLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(CL.APELLIDO)+' ' + RTRIM(CL.NOMBRE)) AS NOMBRECLIENTE, " & _
                  " D.CODVENDEDOR, RTRIM(VN.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VN.DESVENDEDOR) AS DESVENDEDOR, " & _
                  " D.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                  " D.TOTALEXENTA, D.TOTALGRAVADA, D.TOTALIVA, D.TOTALDESCUENTO, D.TOTALDEVOLUCION, " & _
                  " D.COTIZACION1, D.COTIZACION2, " & _
                  " ISNULL(D.CODVENTA, 0) AS CODVENTA, " & _
                  " ISNULL(T.CODCOMPROBANTE, 0) AS CODCOMPROBANTEVENTA, " & _
                  " ISNULL(RTRIM(T.NUMTIPOCOMPRO), '') AS NUMCOMPROBANTEVENTA, " & _
                  " ISNULL(RTRIM(T.DESCOMPROBANTE), '') AS DESCOMPROBANTEVENTA, " & _
                  " ISNULL(RTRIM(V.NUMVENTA), '') AS NUMVENTA, " & _
                  " ISNULL((D.ESTADO), 0) AS ESTADO, " & _
                  " ISNULL((D.TIMBRADO), '') AS TIMBRADO, D.OBSERVACION " & _
                  " FROM DEVOLUCION D INNER JOIN SUCURSAL S ON D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                  " INNER JOIN CLIENTES CL ON D.CODCLIENTE = CL.CODCLIENTE " & _
                  " INNER JOIN VENDEDOR VN ON D.CODVENDEDOR = VN.CODVENDEDOR " & _
                  " INNER JOIN MONEDA M ON D.CODMONEDA = M.CODMONEDA " & _
                  " LEFT OUTER JOIN VENTAS V ON D.CODVENTA = V.CODVENTA " & _
                  " LEFT OUTER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " WHERE D.CODDEVOLUCION = " & codigo_de_busqueda
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Returns a return's lines in LINEANUMERO order, which is the order insertar saved them. Each
    ''' row carries product, IVA and the client's exempt flag, repeated on every line. A line whose
    ''' product or IVA row is missing is dropped by the inner joins.
    ''' </summary>
    Function DsRecorrerDetalle(ByVal codigo_Devolucion As Long) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()

        sql = ""
        sql = "SELECT D.CODDEVOLUCION, D.CODPRODUCTO, D.CANTIDADDEVUELTA, ISNULL(D.COSTOPROMEDIO,0) AS COSTOPROMEDIO, D.PRECIOBRUTO, D.PRECIONETO, D.IVA, D.[DESC], D.COSTOULTIMO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, P.CODLINEA AS CODLINEA, I.COHEFICIENTE AS COHEFICIENTE, " & _
              " ISNULL(CL.CLIENTEEXENTO,0) AS CLIENTEEXENTO FROM DEVOLUCIONDETALLE D INNER JOIN PRODUCTOS P ON D.CODPRODUCTO = P.CODPRODUCTO INNER JOIN IVA I ON P.CODIVA = I.CODIVA INNER JOIN DEVOLUCION DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION INNER JOIN CLIENTES CL ON DD.CODCLIENTE = CL.CODCLIENTE WHERE D.CODDEVOLUCION = " & codigo_Devolucion & " ORDER BY D.LINEANUMERO "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function

    ''' <summary>
    ''' Returns the description, currency, discount percentage, costs and IVA data of one product. A
    ''' NULL COSTOPP comes back as 0.
    ''' </summary>
    Function ProductoDatos(ByVal codigoProducto As Long) As DataTable
        ser.Abrir(sqlc)
        dtProducto.Rows.Clear()
        sql = ""
        ' The inner join to DESCUENTOPRODUCTO means a product whose CODDESCUENTO matches no
        ' discount row comes back empty. An error is shown and also leaves the table empty.
        sql = "SELECT RTRIM(DESPRODUCTO) AS DESPRODUCTO, CODMONEDA, PORCENTAJEDESCUENTO, COSTOANTERIOR, ULTIMOCOSTO, ISNULL(COSTOPP, 0) AS COSTOPP, I.PORCENTAJEIVA, I.COHEFICIENTE FROM PRODUCTOS P INNER JOIN IVA I ON P.CODIVA = I.CODIVA INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO WHERE CODPRODUCTO = " & codigoProducto & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtProducto)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtProducto

    End Function

    ''' <summary>
    ''' Builds a SELECT from the column and table names passed in. It returns the rows of that table
    ''' with ORDEN = 1 for the company, with the number and description columns trimmed and kept
    ''' under their own names. An error is swallowed and leaves the table empty.
    ''' </summary>
    Function OrdenPrioridad(ByVal campo_Cod As String, ByVal campo_Num As String, ByVal campo_Des As String, ByVal nombre_tabla As String, ByVal valor_empresa As Long) As DataTable
        ser.Abrir(sqlc)
        dtPrioridad.Rows.Clear()
        sql = ""
        sql = "SELECT " & campo_Cod & " , RTRIM(" & campo_Num & ") AS " & campo_Num & "" & _
              " , RTRIM(" & campo_Des & ") AS  " & campo_Des & "" & _
              "  FROM " & nombre_tabla & "" & _
              "  WHERE CODEMPRESA = " & valor_empresa & "" & _
              "  AND ORDEN = 1"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPrioridad)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtPrioridad
    End Function

    Function drfacpag(ByVal codigo_Devolucion As Long) As SqlDataReader
    End Function

    ''' <summary>
    ''' Returns how much of a product has been returned against one sale, summed over returns still
    ''' at ESTADO 0. For example, returns of 3 and 2 plus a voided return of 4 give 5. With no
    ''' matching lines, SUM yields NULL, the conversion to Decimal fails inside Try, the error is
    ''' swallowed, and 0 is returned.
    ''' </summary>
    Function cantidad_devuelta(ByVal codVenta As Long, ByVal codproducto As Long) As Decimal
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT SUM(DD.CANTIDADDEVUELTA) AS CANTIDADDEVUELTA FROM DEVOLUCION D INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION WHERE D.CODVENTA = " & codVenta & " AND DD.CODPRODUCTO = " & codproducto & " AND D.ESTADO = 0"

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows = True Then
                While dr.Read()
                    Return dr("CANTIDADDEVUELTA")
                End While
            End If
        Catch ex As Exception

        Finally
            dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns the sale's unpaid installment balances summed and multiplied by the sale's
    ''' COTIZACION1. Balances of 100 and 50 with COTIZACION1 2 give 300. The filter is &lt;&gt; 0,
    ''' so negative balances also count. When nothing is outstanding the NULL sum fails conversion
    ''' and the Catch block returns 0.
    ''' </summary>
    Function SaldoFactura(ByVal codigo As Long) As Decimal
        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT SUM(FA.SALDOCUOTA * V.COTIZACION1) AS SALDOFACTURA " & _
              " FROM FACTURACOBRAR FA INNER JOIN VENTAS V ON FA.CODVENTA = V.CODVENTA " & _
              " WHERE FA.SALDOCUOTA <> 0 " & _
              " AND FA.CODVENTA = " & codigo
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            While dr.Read
                Return dr("SALDOFACTURA")
            End While
        Catch ex As Exception
            Return 0
        Finally
            dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Adds the client's PAGARE balances to their positive invoice installment balances, each
    ''' multiplied by its COTIZACION1 and limited to maturities on or before hastaFecha. With a
    ''' PAGARE of 100 at 1 and an installment of 50 at 2, the result is 200. ISNULL turns an empty
    ''' part into 0, so one row always comes back.
    ''' </summary>
    Function SaldoCliente(ByVal codCliente As Long, ByVal hastaFecha As String) As Decimal
        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT ISNULL((SELECT SUM(P.SALDOPAGARE * P.COTIZACION1) AS SALDOPAGARE " & _
              " FROM PAGARE P " & _
              " WHERE P.CODCLIENTE = " & codCliente & " AND P.FECHAVCTO <= @HASTAFECHA), 0) " & _
              " + " & _
              " ISNULL((SELECT SUM(FC.SALDOCUOTA * V.COTIZACION1) AS SALDOFACTURA " & _
              " FROM FACTURACOBRAR FC INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA " & _
              " WHERE SALDOCUOTA > 0 " & _
              " AND V.CODCLIENTE = " & codCliente & " AND FC.FECHAVCTO <= @HASTAFECHA), 0) " & _
              " AS SALDOCLIENTE "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' The date goes over as text and the server converts it for the <= comparison, so it
            ' must be in a format the server reads.
            cmd.Parameters.AddWithValue("@HASTAFECHA", If(hastaFecha, ""))
            dr = cmd.ExecuteReader
            While dr.Read
                Return dr("SALDOCLIENTE")
            End While
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Voids a return in one transaction and returns True on commit or False on any error. If a
    ''' collection matches the voucher type and number, installment balances are restored when the
    ''' sale's MODALIDADPAGO is 1, and then that collection's note, affected-invoice and collection
    ''' rows are deleted. Next, the returned quantities are taken back out of stock, ESTADO is set
    ''' to 1 and the audit movement is logged.
    ''' </summary>
    Function anular(ByVal cod_Devolucion As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal importes As String, ByVal codusuario As Long) As Boolean
        ser.Abrir(sqlc)
        Dim transaccion As SqlTransaction = sqlc.BeginTransaction(IsolationLevel.Snapshot, "AnularDevolucion")
        cmd.Connection = sqlc
        cmd.Transaction = transaccion
        Dim cantidad As String
        Dim i As Integer
        Try
            ' The number is embedded in the WHERE text with single quotes doubled. Only a positive
            ' code leads into the collection branch.
            Dim codcobranza As Long = funcion.Maximo("CODCOBRANZA", "COBRANZAS WHERE CODCOMPROBANTE = " & codcomprobante & " AND NUMCOMPROBANTE = '" & Replace(numero, "'", "''") & "' ")
            If codcobranza > 0 Then
                Dim codventa As Long = funcion.Validar_Tabla("CODVENTA", "DEVOLUCION", "CODDEVOLUCION", cod_Devolucion, codempresa)
                Dim modpago As Long = funcion.Validar_Tabla("MODALIDADPAGO", "VENTAS", "CODVENTA", codventa, codempresa)
                If modpago = 1 Then
                    Dim saldofc As Decimal
                    Dim monto As Decimal
                    Dim drCuotas As SqlDataReader
                    ' importes is converted from text to Decimal here, and it is the amount spread
                    ' back over the installments.
                    Dim saldo As Decimal = importes
                    drCuotas = cobranzas.Debitos_AnularDevolucion(codventa, codempresa, codcobranza)
                    ' Installments are consumed in the order Debitos_AnularDevolucion returns them
                    ' until the amount runs out. With 150 to spread over IMPORTECUOTA 100 and 80,
                    ' the first installment's SALDOCUOTA is set to 100, leaving 50. The second
                    ' then gets SALDOCUOTA + 50, and the loop ends at 0.
                    While drCuotas.Read And saldo > 0
                        saldofc = drCuotas("IMPORTECUOTA")
                        sql = ""
                        If saldo >= saldofc Then
                            monto = saldofc
                            saldo = saldo - saldofc
                            ' The decimal separator is forced to a dot because the amount is
                            ' written into the SQL text as a literal.
                            sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = " & monto.ToString.Replace(",", ".") & " WHERE CODNUMEROCUOTA = " & drCuotas("CODNUMEROCUOTA") & " AND CODVENTA = " & codventa & " AND CODEMPRESA = " & codempresa
                        Else
                            monto = saldo
                            saldo = 0
                            sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA + " & monto.ToString.Replace(",", ".") & " WHERE CODNUMEROCUOTA = " & drCuotas("CODNUMEROCUOTA") & " AND CODVENTA = " & codventa & " AND CODEMPRESA = " & codempresa
                        End If
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                    End While
                    drCuotas.Close()
                End If
                sql = ""
                ' The note is deleted first, then the affected invoice and then the collection,
                ' all in one batch inside the transaction.
                sql = "DELETE FROM NOTACREDITO WHERE CODCOBRANZA = " & codcobranza & " " & vbNewLine & _
                      "DELETE FROM FACTURAAFECTADA WHERE CODCOBRANZA = " & codcobranza & " AND CODVENTA = " & codventa & " AND CODEMPRESA = " & codempresa & " " & vbNewLine & _
                      "DELETE FROM COBRANZAS WHERE CODCOBRANZA = " & codcobranza & " AND CODEMPRESA = " & codempresa
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If
            sql = ""
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                sql = ""
                ' Stock is reduced only for products whose ACTUALIZARSTOCK is 1. A missing product
                ' row counts as 0 and leaves stock unchanged.
                sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD" & _
                      " WHERE CODSUCURSAL = " & codigo_sucursal & " AND CODPRODUCTO = @PRODUCTO " + _
                      "AND isnull((SELECT ACTUALIZARSTOCK FROM PRODUCTOS WHERE CODPRODUCTO = @PRODUCTO ),0) = 1 " & vbNewLine
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CANTIDAD", cantidad)
                cmd.Parameters.AddWithValue("@PRODUCTO", detalles.Rows(i).Item("Codproducto"))
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            sql = ""
            ' ESTADO 1 drops the return from cantidad_devuelta. The same value, passed back to
            ' eliminar as its estado, makes it skip the stock step.
            sql = "UPDATE DEVOLUCION SET ESTADO = 1 WHERE CODDEVOLUCION = " & cod_Devolucion & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            auditoria.InsertarMovimiento("Devolución", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " ANULACIÓN DE DEVOLUCIÓN. ", numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "ANULACIÓN DE DEVOLUCIÓN DEL NÚMERO : " & numero, importes, detalles.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)

            transaccion.Commit()
            Return True
        Catch ex As Exception
            ' If the rollback itself raises a SqlException, it is swallowed. Every path through
            ' the Catch block returns False.
            Try
                transaccion.Rollback("AnularDevolucion")
            Catch excRollback As SqlException
                If Not transaccion.Connection Is Nothing Then
                    Return False
                End If

            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per detail line, each repeating the header, client, currency, branch,
    ''' voucher and seller data. It uses inner joins written in the WHERE clause. Each sale field
    ''' comes from its own subquery and is "" when the return has no sale. It fills the same
    ''' dtDescripcion as DsRecorrerDescripcion, so calling either clears the rows the other
    ''' returned.
    ''' </summary>
    Function DsRecorrerDescripcionA(ByVal codigo_de_busqueda As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""
            sql = "SELECT D.CODDEVOLUCION, D.CODCLIENTE, D.CODMONEDA, D.CODCOMPROBANTE, D.CODSUCURSAL, " & _
                  "CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, " & _
                  "DD.CODPRODUCTO AS CODPRODUCTO, D.TOTALEXENTA, D.TOTALGRAVADA, D.TOTALIVA, " & _
                  "D.TOTALDESCUENTO, D.TOTALDEVOLUCION, D.COTIZACION1, D.COTIZACION2, D.NUMDEVOLUCION, " & _
                  "CONVERT(VARCHAR(10), D.FECGRA, 103) AS FECGRA, " & _
                  "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(CL.APELLIDO)+', ' + RTRIM(CL.NOMBRE)) AS NOMBRECLIENTE, " & _
                  "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                  "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
                  "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE)AS DESCOMPROBANTE, " & _
                  "ISNULL(D.CODVENTA,0) AS CODVENTA, D.ESTADO, " & _
                  "D.CODVENDEDOR, RTRIM(VN.NUMVENDEDOR) AS NUMVENDEDOR, " & _
                  "DD.CANTIDADDEVUELTA AS CANTIDAD, " & _
                  "ISNULL(RTRIM(CAST((SELECT RTRIM(V.NUMVENTA) AS NUMVENTA FROM VENTAS V WHERE V.CODVENTA = D.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
                  "ISNULL(RTRIM(CAST((SELECT RTRIM(T.CODCOMPROBANTE) AS CODCOMPROBANTEVENTA FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS CODCOMPROBANTEVENTA, " & _
                  "ISNULL(RTRIM(CAST((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMCOMPROBANTEVENTA FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS NUMCOMPROBANTEVENTA, " & _
                  "ISNULL(RTRIM(CAST((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTEVENTA FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS DESCOMPROBANTEVENTA " & _
                  "FROM DEVOLUCION D, CLIENTES CL, MONEDA M, SUCURSAL S, " & _
                  "TIPOCOMPROBANTE TC, VENDEDOR VN, DEVOLUCIONDETALLE DD " & _
                  "WHERE D.CODDEVOLUCION = " & codigo_de_busqueda & " AND D.CODCLIENTE = CL.CODCLIENTE " &
                  " AND D.CODMONEDA = M.CODMONEDA AND D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                  "AND D.CODSUCURSAL = S.CODSUCURSAL AND D.CODVENDEDOR = VN.CODVENDEDOR " & _
                  "AND D.CODDEVOLUCION = DD.CODDEVOLUCION "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
End Class
