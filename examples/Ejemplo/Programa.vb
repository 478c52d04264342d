''' <summary>
''' Starts the SQL Server stand-in on the port of App.config with the schema and Datos.sql, then
''' calls each job of Devolucion once, as a screen would, and prints what comes back.
''' </summary>
Module Programa
    ''' <summary>
    ''' Needs the BD connection string in App.config with a Data Source of the form host,port, and
    ''' Esquema.sql and Datos.sql beside the executable. The schema runs before the data so that the
    ''' rows find their tables.
    ''' </summary>
    Sub Main()
        Dim conexion As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
        Dim carpeta As String = AppDomain.CurrentDomain.BaseDirectory
        SqlServer.Servidor.Iniciar(CInt(conexion.DataSource.Split(","c)(1)), Path.Combine(carpeta, "Esquema.sql"), Path.Combine(carpeta, "Datos.sql"))

        Dim devolucion As New SentDevolucion.Devolucion
        Dim detalles As New DataTable
        ' The amount columns are built as text and Codproducto is added after them as Long, so
        ' each Rows.Add lists its values in this order with the product code last.
        For Each columna In {"cantidad", "precioventabruto", "precioventaneto", "precioventalista", "costopromedio", "ultimocosto", "poriva", "pordesc", "porcencomi"}
            detalles.Columns.Add(columna, GetType(String))
        Next
        detalles.Columns.Add("Codproducto", GetType(Long))
        detalles.Rows.Add("2", "50", "50", "50", "42,5", "45", "10", "0", "0", 1)
        detalles.Rows.Add("1", "50", "50", "50", "0", "0", "10", "0", "0", 3)

        ' The Long that insertar returns is kept and passed as the first argument of each later
        ' call that takes it.
        Dim codigo As Long = devolucion.insertar(1, 1, 1, 1, 1, 1, "100", New Date(2026, 12, 15), "7000", "7000", "0", "136.36", "13.64", "150", "0", "1", "0", detalles, "PC1", 1, "100", "12345678", "Devolución de ejemplo")
        Console.WriteLine("insertar: " & codigo)
        Mostrar("DsRecorrerCodigo", devolucion.DsRecorrerCodigo(1))
        Mostrar("DsRecorrerDescripcion", devolucion.DsRecorrerDescripcion(codigo))
        Mostrar("DsRecorrerDescripcionA", devolucion.DsRecorrerDescripcionA(codigo))
        Mostrar("DsRecorrerDetalle", devolucion.DsRecorrerDetalle(codigo))
        Mostrar("ProductoDatos", devolucion.ProductoDatos(1))
        Mostrar("OrdenPrioridad", devolucion.OrdenPrioridad("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", 1))
        Console.WriteLine("cantidad_devuelta: " & devolucion.cantidad_devuelta(1, 1))
        Console.WriteLine("SaldoFactura: " & devolucion.SaldoFactura(1))
        Console.WriteLine("SaldoCliente: " & devolucion.SaldoCliente(1, "12/31/2026"))
        ' anular and eliminar run one after the other on the same code and the same detalles
        ' table, so eliminar sees the row as anular left it.
        Console.WriteLine("anular: " & devolucion.anular(codigo, 1, detalles, 1, 1, "100", 1, "7000", "7000", "12/15/2026", "150", 1))
        Console.WriteLine("eliminar: " & devolucion.eliminar(codigo, 1, detalles, 1, 1, 1, 1, "7000", "7000", "12/15/2026", "150", "100", "1"))
    End Sub

    Private Sub Mostrar(ByVal trabajo As String, ByVal tabla As DataTable)
        Console.WriteLine(trabajo & ":")
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine("  " & String.Join(", ", tabla.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & fila(c).ToString)))
        Next
    End Sub
End Module
