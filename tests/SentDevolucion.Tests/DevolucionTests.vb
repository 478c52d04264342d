''' <summary>
''' Starts the SQL Server stand-in once, on the port of App.config, with the schema, the example's
''' Datos.sql and Pruebas.sql. The tests share that database, so each uses its own return numbers
''' and sales, and measures stock as a change.
''' </summary>
Public Class BaseDePrueba
    Sub New()
        ' The port is read from the "BD" connection string, whose DataSource must be "host,port":
        ' Split(","c)(1) takes the part after the comma, so "localhost,14330" gives 14330. A
        ' DataSource without a comma throws here.
        Dim conexion As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
        Dim carpeta As String = AppDomain.CurrentDomain.BaseDirectory
        ' The scripts are taken from the test output folder and passed in order: schema first,
        ' then the example data, then the test data that the assertions below rely on.
        SqlServer.Servidor.Iniciar(CInt(conexion.DataSource.Split(","c)(1)), Path.Combine(carpeta, "Esquema.sql"), Path.Combine(carpeta, "Datos.sql"), Path.Combine(carpeta, "Pruebas.sql"))
    End Sub
End Class

''' <summary>
''' xUnit builds one BaseDePrueba for this class and shares it among all its tests, so the database
''' is started once rather than per test.
''' </summary>
Public Class DevolucionTests
    Implements IClassFixture(Of BaseDePrueba)

    ''' <summary>Return lines as a screen passes them: pairs of product and quantity in comma-decimal form.</summary>
    Private Shared Function Detalles(ByVal ParamArray productoCantidad() As Object) As DataTable
        Dim tabla As New DataTable
        ' Quantity, price and percent columns are String so they keep the comma-decimal text a
        ' screen would pass, such as "42,5".
        For Each columna In {"cantidad", "precioventabruto", "precioventaneto", "precioventalista", "costopromedio", "ultimocosto", "poriva", "pordesc", "porcencomi"}
            tabla.Columns.Add(columna, GetType(String))
        Next
        tabla.Columns.Add("Codproducto", GetType(Long))
        ' Arguments alternate product and quantity. Detalles(1, "2", 2, "1,5") gives two rows:
        ' product 1 with "2" and product 2 with "1,5". An odd count makes i + 1 run past the end.
        For i As Integer = 0 To productoCantidad.Length - 1 Step 2
            ' Values follow the column order: quantity first, then the fixed prices and percents,
            ' with Codproducto last.
            tabla.Rows.Add(productoCantidad(i + 1), "50", "50", "50", "42,5", "45", "10", "0", "0", productoCantidad(i))
        Next
        Return tabla
    End Function

    Private Shared Function Insertar(ByVal devolucion As Devolucion, ByVal numero As String, ByVal venta As String, ByVal lineas As DataTable) As Long
        ' Only the number, the sale and the lines vary. "0" as the sale is used for a return with
        ' no sale. The result is the new CODDEVOLUCION.
        Return devolucion.insertar(1, 1, 1, 1, 1, 1, numero, New Date(2026, 12, 15), "1", "1", "0", "100", "10", "110", "0", venta, "0", lineas, "PC1", 1, numero, "12345678", "prueba")
    End Function

    Private Shared Function Anular(ByVal devolucion As Devolucion, ByVal codigo As Long, ByVal numero As String, ByVal lineas As DataTable) As Boolean
        ' Lines must match those inserted, since annulling works from them. The date string is
        ' month first.
        Return devolucion.anular(codigo, 1, lineas, 1, 1, numero, 1, "1", "1", "12/15/2026", "150", 1)
    End Function

    Private Shared Function Eliminar(ByVal devolucion As Devolucion, ByVal codigo As Long, ByVal lineas As DataTable, ByVal estado As String) As Boolean
        ' estado decides whether stock goes back: "0" takes out what the insert added, while "1"
        ' leaves it, as Eliminar_BorraYDevuelveStockSoloConEstadoCero checks.
        Return devolucion.eliminar(codigo, 1, lineas, 1, 1, 1, 1, "1", "1", "12/15/2026", "110", "0", estado)
    End Function

    ''' <summary>A stored value, read with a plain query; @P0, @P1 ... are the values.</summary>
    Private Shared Function Valor(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        ' Each read opens its own connection, outside any transaction of Devolucion, so it sees
        ' only what was committed.
        Using conexion As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            conexion.Open()
            Dim cmd As New SqlCommand(sql, conexion)
            For i As Integer = 0 To valores.Length - 1
                ' Parameters are named by position, so the first value is @P0.
                cmd.Parameters.AddWithValue("@P" & i, valores(i))
            Next
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches.
            Return cmd.ExecuteScalar
        End Using
    End Function

    Private Shared Function Stock(ByVal producto As Long) As Decimal
        ' Only branch 1 is read. The Object result is converted to Decimal implicitly, and a
        ' missing row converts to 0.
        Return Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @P0 AND CODSUCURSAL = 1", producto)
    End Function

    Private Shared Function Saldos(ByVal venta As Long) As String
        Dim cuotas As New List(Of String)
        ' Instalments 1 to 3 are each formatted without decimals, giving text like "100 50 100"
        ' that a test compares whole.
        For cuota As Integer = 1 To 3
            cuotas.Add(CDec(Valor("SELECT SALDOCUOTA FROM FACTURACOBRAR WHERE CODVENTA = @P0 AND CODNUMEROCUOTA = @P1", venta, cuota)).ToString("0"))
        Next
        Return String.Join(" ", cuotas)
    End Function

    <Fact>
    Sub Insertar_GuardaLaDevolucionSumaStockYCreaElQueFalta()
        ' Stock is read first and compared as a difference because other tests also change product
        ' 1.
        Dim antes As Decimal = Stock(1)
        ' On a workstation that writes dates day first.
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' es-PY writes dates day first. The insert runs under it to show the stored date does not
        ' follow the thread culture, and Finally restores the culture even if the insert throws.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Dim codigo As Long
        Try
            codigo = Insertar(New Devolucion, "600", "1", Detalles(1, "2", 2, "1,5"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
        Assert.True(codigo > 0)
        ' Style 103 formats as dd/mm/yyyy.
        Assert.Equal("15/12/2026", Valor("SELECT CONVERT(VARCHAR(10), FECHADEVOLUCION, 103) FROM DEVOLUCION WHERE CODDEVOLUCION = @P0", codigo))
        Assert.Equal(antes + 2, Stock(1))
        ' Product 2 is checked as an absolute 1.5 with initial stock 0, which holds only if the
        ' insert creates its branch row.
        Assert.Equal(1.5D, Stock(2))
        Assert.Equal(0D, CDec(Valor("SELECT STOCKINICIAL FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @P0", 2)))
        Assert.Equal("15/12/2026", Valor("SELECT CONVERT(VARCHAR(10), ULTIMOINVENTARIO, 103) FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @P0", 2))
        Assert.Equal("600", Valor("SELECT ULTIMO FROM DETPC WHERE IP = @P0", "PC1"))
        ' The audit row is matched on "600 " with a trailing space.
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM AUDITORIA WHERE NUMERO = @P0 AND ALTA = 1", "600 ")))
    End Sub

    <Fact>
    Sub Insertar_NumeroPasaLosYaTomados()
        Dim devolucion As New Devolucion
        For Each esperado In {"500", "501", "502"}
            ' Every call asks for "500". Getting 500, 501 and 502 shows that a number already
            ' taken moves on to the next one.
            Dim codigo As Long = Insertar(devolucion, "500", "0", Detalles(1, "1"))
            Assert.Equal(esperado, Valor("SELECT NUMDEVOLUCION FROM DEVOLUCION WHERE CODDEVOLUCION = @P0", codigo))
        Next
        ' Another client is saving 503 at the same time: this save waits for it, then goes past it.
        Using otra As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            otra.Open()
            Dim transaccion As SqlTransaction = otra.BeginTransaction
            ' The uncommitted row holds 503, and MAX + 1 gives it a free code.
            Call New SqlCommand("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODCOMPROBANTE, NUMDEVOLUCION) VALUES ((SELECT MAX(CODDEVOLUCION) + 1 FROM DEVOLUCION), 1, '503')", otra, transaccion).ExecuteNonQuery()
            ' The save runs on another thread so it can block on the uncommitted 503 while this
            ' thread commits.
            Dim guardada As Threading.Tasks.Task(Of Long) = Threading.Tasks.Task.Run(Function() Insertar(devolucion, "503", "0", Detalles(1, "1")))
            Threading.Thread.Sleep(500)
            transaccion.Commit()
            ' Result waits for the save. 504 shows it waited for 503 to be committed and then went
            ' past it.
            Assert.Equal("504", Valor("SELECT NUMDEVOLUCION FROM DEVOLUCION WHERE CODDEVOLUCION = @P0", guardada.Result))
        End Using
    End Sub

    <Fact>
    Sub DsRecorrerCodigo_DaLasDevolucionesDeLaEmpresa()
        Dim devolucion As New Devolucion
        Dim codigo As Long = Insertar(devolucion, "610", "0", Detalles(1, "1"))
        ' Contains rather than a count, because the shared database holds returns from other
        ' tests.
        Assert.Contains(devolucion.DsRecorrerCodigo(1).Rows.Cast(Of DataRow), Function(fila) CLng(fila("CODDEVOLUCION")) = codigo)
    End Sub

    <Fact>
    Sub DsRecorrerDescripcion_ConYSinVenta()
        Dim devolucion As New Devolucion
        ' Sale "1" comes from the seeded data and supplies the branch, client and invoice fields.
        Dim fila As DataRow = devolucion.DsRecorrerDescripcion(Insertar(devolucion, "620", "1", Detalles(1, "1"))).Rows(0)
        Assert.Equal("Casa Central", fila("DESSUCURSAL"))
        Assert.Equal("Gómez Ana", fila("NOMBRECLIENTE"))
        Assert.Equal("15/12/2026", fila("FECHADEVOLUCION"))
        Assert.Equal("001-001-0000050", fila("NUMVENTA"))
        Assert.Equal("Factura Crédito", fila("DESCOMPROBANTEVENTA"))
        fila = devolucion.DsRecorrerDescripcion(Insertar(devolucion, "621", "0", Detalles(1, "1"))).Rows(0)
        ' With no sale, CODVENTA is 0 and NUMVENTA is an empty string rather than null.
        Assert.Equal(0L, CLng(fila("CODVENTA")))
        Assert.Equal("", fila("NUMVENTA"))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcionA_RepiteLaCabeceraEnCadaLinea()
        Dim devolucion As New Devolucion
        Dim tabla As DataTable = devolucion.DsRecorrerDescripcionA(Insertar(devolucion, "630", "1", Detalles(3, "1", 1, "2")))
        Assert.Equal(2, tabla.Rows.Count)
        ' Here the client name comes with a comma, unlike the name from DsRecorrerDescripcion.
        Assert.All(tabla.Rows.Cast(Of DataRow), Sub(fila) Assert.Equal("Gómez, Ana", fila("NOMBRECLIENTE")))
        ' Quantities 1 and 2 over the two lines give 3.
        Assert.Equal(3D, tabla.Rows.Cast(Of DataRow).Sum(Function(fila) CDec(fila("CANTIDAD"))))
    End Sub

    <Fact>
    Sub DsRecorrerDetalle_DaLasLineasEnOrdenDeCarga()
        Dim devolucion As New Devolucion
        Dim tabla As DataTable = devolucion.DsRecorrerDetalle(Insertar(devolucion, "640", "0", Detalles(3, "1", 1, "2,5")))
        ' Product 3 is loaded before product 1, and the rows come back in that order.
        Assert.Equal({"Servicio de envío", "Yerba 1 kg"}, tabla.Rows.Cast(Of DataRow).Select(Function(fila) CStr(fila("DESPRODUCTO"))))
        Assert.Equal(2.5D, CDec(tabla.Rows(1)("CANTIDADDEVUELTA")))
        Assert.Equal(11D, CDec(tabla.Rows(1)("COHEFICIENTE")))
    End Sub

    <Fact>
    Sub ProductoDatos_DaDescripcionCostosEIva()
        Dim fila As DataRow = New Devolucion().ProductoDatos(1).Rows(0)
        Assert.Equal("Yerba 1 kg", fila("DESPRODUCTO"))
        Assert.Equal(5D, CDec(fila("PORCENTAJEDESCUENTO")))
        Assert.Equal(42.5D, CDec(fila("COSTOPP")))
        Assert.Equal(10D, CDec(fila("PORCENTAJEIVA")))
    End Sub

    <Fact>
    Sub OrdenPrioridad_DaSoloLasFilasDeOrdenUno()
        ' Table and column names are passed as text. Of the seeded currencies, only GS has order
        ' 1.
        Dim tabla As DataTable = New Devolucion().OrdenPrioridad("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", 1)
        Assert.Equal({"GS"}, tabla.Rows.Cast(Of DataRow).Select(Function(fila) CStr(fila("NUMMONEDA"))))
    End Sub

    <Fact>
    Sub CantidadDevuelta_NoCuentaLasAnuladas()
        Dim devolucion As New Devolucion
        ' Both returns are on sale 10. The annulled one, with 4 units, is left out, so the total
        ' is 3.
        Insertar(devolucion, "650", "10", Detalles(1, "3"))
        Dim anulada As Long = Insertar(devolucion, "651", "10", Detalles(1, "4"))
        Assert.True(Anular(devolucion, anulada, "651", Detalles(1, "4")))
        Assert.Equal(3D, devolucion.cantidad_devuelta(10, 1))
    End Sub

    <Fact>
    Sub SaldoFactura_DaElSaldoAbiertoEnMonedaLocal()
        Assert.Equal(700000D, New Devolucion().SaldoFactura(1))
    End Sub

    <Fact>
    Sub SaldoCliente_SumaPagaresYCuotasHastaLaFecha()
        Dim devolucion As New Devolucion
        ' The cutoff is month first. The later cutoff takes in more notes and instalments, giving
        ' 1050000 against 350000.
        Assert.Equal(1050000D, devolucion.SaldoCliente(1, "12/31/2026"))
        Assert.Equal(350000D, devolucion.SaldoCliente(1, "10/15/2026"))
    End Sub

    <Fact>
    Sub SinCoincidencias_DanCeroOVacio()
        Dim devolucion As New Devolucion
        ' None of these codes exists in the seeded data. The scalar methods give 0 rather than
        ' Nothing.
        Assert.Equal(0, devolucion.DsRecorrerCodigo(99).Rows.Count)
        Assert.Equal(0, devolucion.DsRecorrerDescripcion(99999).Rows.Count)
        Assert.Equal(0, devolucion.DsRecorrerDetalle(99999).Rows.Count)
        Assert.Equal(0, devolucion.ProductoDatos(999).Rows.Count)
        Assert.Equal(0D, devolucion.cantidad_devuelta(999, 1))
        Assert.Equal(0D, devolucion.SaldoFactura(999))
        Assert.Equal(0D, devolucion.SaldoCliente(999, "12/31/2026"))
    End Sub

    <Fact>
    Sub Anular_RestauraCuotasBorraLaCobranzaYSacaStockSoloSiSeActualiza()
        Dim devolucion As New Devolucion
        Dim lineas As DataTable = Detalles(1, "2", 3, "1")
        Dim stock1 As Decimal = Stock(1)
        Dim stock3 As Decimal = Stock(3)
        ' The same lines go to insert and annul, so the stock they add and remove can be compared.
        Dim codigo As Long = Insertar(devolucion, "7001", "20", lineas)
        Assert.True(Anular(devolucion, codigo, "7001", lineas))
        ' The insert uses up instalment balances (for sale 30 it leaves "0 0 100"), and annulling
        ' puts them back.
        Assert.Equal("100 50 100", Saldos(20))
        ' Collection code 20 must have no rows left in any of the three tables.
        Assert.Equal(0L, CLng(Valor("SELECT (SELECT COUNT(*) FROM COBRANZAS WHERE CODCOBRANZA = @P0) + (SELECT COUNT(*) FROM NOTACREDITO WHERE CODCOBRANZA = @P0) + (SELECT COUNT(*) FROM FACTURAAFECTADA WHERE CODCOBRANZA = @P0)", 20)))
        Assert.Equal(stock1, Stock(1))
        ' Product 1 ends where it started, while product 3 keeps the unit the insert added, so
        ' annulling removes stock for some lines only.
        Assert.Equal(stock3 + 1, Stock(3))
        ' ESTADO 1 marks the return as annulled.
        Assert.Equal(1L, CLng(Valor("SELECT ESTADO FROM DEVOLUCION WHERE CODDEVOLUCION = @P0", codigo)))
    End Sub

    <Fact>
    Sub Anular_LineaIlegible_DevuelveFalseYDeshaceTodo()
        Dim devolucion As New Devolucion
        Dim codigo As Long = Insertar(devolucion, "7002", "30", Detalles(1, "2"))
        Dim stock1 As Decimal = Stock(1)
        ' The second line has a null quantity. Annul returns False, and balances, stock and ESTADO
        ' stay as they were.
        Assert.False(Anular(devolucion, codigo, "7002", Detalles(1, "2", 1, DBNull.Value)))
        Assert.Equal("0 0 100", Saldos(30))
        Assert.Equal(stock1, Stock(1))
        Assert.Equal(0L, CLng(Valor("SELECT ESTADO FROM DEVOLUCION WHERE CODDEVOLUCION = @P0", codigo)))
        ' The same Devolucion annuls it once the lines can be read.
        Assert.True(Anular(devolucion, codigo, "7002", Detalles(1, "2")))
        Assert.Equal("100 50 100", Saldos(30))
    End Sub

    <Fact>
    Sub Eliminar_BorraYDevuelveStockSoloConEstadoCero()
        Dim devolucion As New Devolucion
        Dim stock1 As Decimal = Stock(1)
        Dim activa As Long = Insertar(devolucion, "660", "0", Detalles(1, "2"))
        ' With estado "0", the header and its lines are deleted and the 2 units come out of stock
        ' again.
        Assert.True(Eliminar(devolucion, activa, Detalles(1, "2"), "0"))
        Assert.Equal(stock1, Stock(1))
        Assert.Equal(0L, CLng(Valor("SELECT (SELECT COUNT(*) FROM DEVOLUCION WHERE CODDEVOLUCION = @P0) + (SELECT COUNT(*) FROM DEVOLUCIONDETALLE WHERE CODDEVOLUCION = @P0)", activa)))
        Dim anulada As Long = Insertar(devolucion, "661", "0", Detalles(1, "2"))
        ' With estado "1", the return is deleted but its 2 units stay in stock.
        Assert.True(Eliminar(devolucion, anulada, Detalles(1, "2"), "1"))
        Assert.Equal(stock1 + 2, Stock(1))
    End Sub

    <Fact>
    Sub Eliminar_LineaIlegible_DevuelveFalseYDeshaceTodo()
        Dim devolucion As New Devolucion
        Dim codigo As Long = Insertar(devolucion, "670", "0", Detalles(1, "2"))
        Dim stock1 As Decimal = Stock(1)
        ' The null quantity makes the delete fail, so stock is unchanged and the header is still
        ' there.
        Assert.False(Eliminar(devolucion, codigo, Detalles(1, "2", 1, DBNull.Value), "0"))
        Assert.Equal(stock1, Stock(1))
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM DEVOLUCION WHERE CODDEVOLUCION = @P0", codigo)))
    End Sub
End Class
