' Stand-in for SQL Server, part 1 of 2: listens on 127.0.0.1 and speaks TDS 7.4 to
' System.Data.SqlClient: prelogin, login, SQL batches, sp_executesql with its parameters,
' transactions begun, committed and rolled back, result sets, row counts and errors. The
' T-SQL is run by Interprete on a fresh SQLite database file in WAL mode, one SQLite
' connection per TDS connection.

Public Class Servidor
    Private Shared ReadOnly Intercalacion As Byte() = {9, 4, &HD0, 0, &H34}
    Private Shared archivo As String

    ''' <summary>
    ''' Creates a fresh database, runs the given T-SQL files into it and listens on 127.0.0.1 at
    ''' puerto on a background thread.
    ''' </summary>
    Public Shared Sub Iniciar(ByVal puerto As Integer, ByVal ParamArray scripts() As String)
        ' Each start builds a new database file from the scripts, so nothing written in an earlier
        ' run is kept, unlike a SQL Server database.
        archivo = Path.Combine(Path.GetTempPath(), "sqlserver-" & Guid.NewGuid.ToString("N") & ".db")
        Dim carga As New Interprete(archivo, True)
        For Each script In scripts
            carga.Ejecutar(File.ReadAllText(script), New Dictionary(Of String, Object))
        Next
        carga.Cerrar()
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Dim hilo As New Thread(Sub()
                                   Do
                                       Dim cliente As TcpClient = escucha.AcceptTcpClient
                                       Dim atencion As New Thread(Sub() Atender(cliente))
                                       atencion.IsBackground = True
                                       atencion.Start()
                                   Loop
                               End Sub)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    Private Shared Sub Atender(ByVal cliente As TcpClient)
        Dim red As NetworkStream = cliente.GetStream
        Dim sesion As New Interprete(archivo)
        Try
            Do
                Dim tipo, estado As Byte
                Dim datos As Byte() = Recibir(red, tipo, estado)
                If datos Is Nothing Then Exit Do
                ' RESETCONNECTION: a pooled connection was reopened; its session starts anew.
                If (estado And 8) <> 0 Then sesion.Transaccion("ROLLBACK")
                Dim lector As New BinaryReader(New MemoryStream(datos), Encoding.Unicode)
                Dim salida As New BinaryWriter(New MemoryStream, Encoding.Unicode)
                Select Case tipo
                    Case &H12
                        salida.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
                    Case &H10
                        ' Any login is accepted: the user name, password and database in the login
                        ' message are not read, unlike SQL Server, which checks them.
                        salida.Write(New Byte() {&HE3, 8, 0, 7, 5})
                        salida.Write(Intercalacion)
                        salida.Write(New Byte() {0, &HAD})
                        salida.Write(CUShort(10 + 2 * "SqlServer".Length))
                        salida.Write(New Byte() {1, &H74, 0, 0, 4})
                        BVarchar(salida, "SqlServer")
                        salida.Write(&H100010)
                        Fin(salida, 0, 0)
                    Case 1
                        lector.ReadBytes(lector.ReadInt32 - 4)
                        Lote(salida, sesion, New String(lector.ReadChars(datos.Length \ 2)), New Dictionary(Of String, Object))
                    Case 3
                        lector.ReadBytes(lector.ReadInt32 - 4 + 6)
                        Dim parametros As New Dictionary(Of String, Object)
                        Dim texto As String = Nothing
                        While lector.BaseStream.Position < datos.Length
                            Dim nombre As String = New String(lector.ReadChars(lector.ReadByte))
                            lector.ReadByte()
                            Dim dato As Object = Valor(lector)
                            ' Parameter declarations are not read, so each value keeps the type it
                            ' arrived with, unlike SQL Server, which converts it to the declared
                            ' type.
                            If texto Is Nothing Then texto = dato Else If nombre <> "" Then parametros(nombre) = dato
                        End While
                        Lote(salida, sesion, texto, parametros)
                    Case &HE
                        lector.ReadBytes(lector.ReadInt32 - 4)
                        Dim orden As Integer = lector.ReadUInt16
                        ' Every transaction request that is not a begin or a commit is run as a
                        ' rollback, a savepoint request included, unlike SQL Server.
                        sesion.Transaccion(If(orden = 5, "BEGIN", If(orden = 7, "COMMIT", "ROLLBACK")))
                        salida.Write(New Byte() {&HE3, 11, 0, CByte(If(orden = 5, 8, orden + 2))})
                        If orden <> 5 Then salida.Write(New Byte() {0})
                        salida.Write(New Byte() {8, 1, 0, 0, 0, 0, 0, 0, 0})
                        If orden = 5 Then salida.Write(New Byte() {0})
                        Fin(salida, 0, 0)
                End Select
                Enviar(red, CType(salida.BaseStream, MemoryStream).ToArray)
            Loop
        Catch ex As IOException
        Finally
            sesion.Cerrar()
            cliente.Close()
        End Try
    End Sub

    ''' <summary>One client message, its packets joined; Nothing when the client has gone.</summary>
    Private Shared Function Recibir(ByVal red As Stream, ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim mensaje As New MemoryStream
        estado = 0
        Do
            Dim cabecera As Byte() = Leer(red, 8)
            If cabecera Is Nothing Then Return Nothing
            tipo = cabecera(0)
            estado = estado Or cabecera(1)
            Dim cuerpo As Byte() = Leer(red, cabecera(2) * 256 + cabecera(3) - 8)
            mensaje.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) <> 0 Then Return mensaje.ToArray
        Loop
    End Function

    Private Shared Function Leer(ByVal red As Stream, ByVal cantidad As Integer) As Byte()
        Dim bytes(cantidad - 1) As Byte
        Dim leidos As Integer = 0
        While leidos < cantidad
            Dim n As Integer = red.Read(bytes, leidos, cantidad - leidos)
            If n = 0 Then Return Nothing
            leidos += n
        End While
        Return bytes
    End Function

    Private Shared Sub Enviar(ByVal red As Stream, ByVal datos As Byte())
        Dim inicio As Integer = 0
        Dim numero As Integer = 1
        Do
            Dim largo As Integer = Math.Min(4088, datos.Length - inicio)
            Dim ultimo As Boolean = inicio + largo = datos.Length
            red.Write(New Byte() {4, CByte(If(ultimo, 1, 0)), CByte((largo + 8) >> 8), CByte((largo + 8) And 255), 0, 0, CByte(numero And 255), 0}, 0, 8)
            red.Write(datos, inicio, largo)
            inicio += largo
            numero += 1
        Loop Until inicio = datos.Length
    End Sub

    ''' <summary>A parameter's TYPE_INFO and value, for the types that AddWithValue sends.</summary>
    Private Shared Function Valor(ByVal r As BinaryReader) As Object
        Dim tipo As Byte = r.ReadByte
        Select Case tipo
            Case &HE7, &H63
                If tipo = &HE7 Then r.ReadUInt16() Else r.ReadInt32()
                r.ReadBytes(5)
                Dim largo As Integer = If(tipo = &HE7, r.ReadUInt16, r.ReadInt32)
                If largo = &HFFFF Then Return DBNull.Value
                Return New String(r.ReadChars(largo \ 2))
        End Select
        r.ReadByte()
        Dim escala As Byte = 0
        If tipo = &H6C Then
            r.ReadByte()
            escala = r.ReadByte
        End If
        Dim n As Byte = r.ReadByte
        If n = 0 Then Return DBNull.Value
        Select Case tipo
            Case &H26
                Return If(n = 8, r.ReadInt64, If(n = 4, r.ReadInt32, If(n = 2, r.ReadInt16, CLng(r.ReadByte))))
            Case &H6D
                Return If(n = 8, r.ReadDouble, CDbl(r.ReadSingle))
            Case &H6F
                Return New Date(1900, 1, 1).AddDays(r.ReadInt32).AddMilliseconds(r.ReadUInt32 / 0.3)
            Case &H6C
                Dim positivo As Boolean = r.ReadByte = 1
                Dim magnitud(15) As Byte
                r.ReadBytes(n - 1).CopyTo(magnitud, 0)
                Return New Decimal(BitConverter.ToInt32(magnitud, 0), BitConverter.ToInt32(magnitud, 4), BitConverter.ToInt32(magnitud, 8), Not positivo, escala)
        End Select
        Throw New NotSupportedException("TDS type " & tipo)
    End Function

    ''' <summary>Runs a batch and writes its result sets and row counts, and the error that stopped it.</summary>
    Private Shared Sub Lote(ByVal w As BinaryWriter, ByVal sesion As Interprete, ByVal texto As String, ByVal parametros As Dictionary(Of String, Object))
        Dim falla As Exception = Nothing
        Try
            sesion.Ejecutar(texto, parametros)
        Catch ex As Exception
            falla = ex
        End Try
        Dim resultados As List(Of Resultado) = sesion.Resultados
        For i As Integer = 0 To resultados.Count - 1
            Dim mas As Integer = If(falla Is Nothing AndAlso i = resultados.Count - 1, 0, 1)
            If resultados(i).Cuenta >= 0 Then
                Fin(w, &H10 Or mas, resultados(i).Cuenta)
            Else
                Tabla(w, resultados(i))
                Fin(w, &H10 Or mas, resultados(i).Filas.Count)
            End If
        Next
        If falla IsNot Nothing Then
            Dim mensaje As String = falla.Message
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + 2 * mensaje.Length + 1 + 1 + 4))
            ' Every failure goes back with the same fixed error number, state and severity, unlike
            ' SQL Server, which reports the number of each error.
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CUShort(mensaje.Length))
            w.Write(mensaje.ToCharArray)
            w.Write(New Byte() {0, 0})
            w.Write(1)
            Fin(w, 2, 0)
        ElseIf resultados.Count = 0 Then
            Fin(w, 0, 0)
        End If
    End Sub

    ''' <summary>COLMETADATA and ROWs; each column's type follows the values that SQLite gave.</summary>
    Private Shared Sub Tabla(ByVal w As BinaryWriter, ByVal resultado As Resultado)
        Dim columnas As Integer = resultado.Columnas.Count
        Dim tipos(columnas - 1) As Char
        Dim escalas(columnas - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(columnas))
        For c As Integer = 0 To columnas - 1
            Dim clases As String = ""
            For Each fila In resultado.Filas
                If TypeOf fila(c) Is Decimal Then escalas(c) = Math.Max(escalas(c), CByte((Decimal.GetBits(CDec(fila(c)))(3) >> 16) And 255))
                clases &= If(TypeOf fila(c) Is String, "S", If(TypeOf fila(c) Is Date, "D", If(TypeOf fila(c) Is Double, "F", If(TypeOf fila(c) Is Decimal, "N", If(IsDBNull(fila(c)), "", "I")))))
            Next
            ' Column types come from the values, not from declared columns as on SQL Server. An
            ' empty or all-NULL column is sent as text, and mixed values take the first class
            ' found in SDFNI order, so 1 and 2.5 give F.
            tipos(c) = "SDFNI".FirstOrDefault(Function(clase) clases.Contains(clase))
            If tipos(c) = Nothing Then tipos(c) = "S"c
            w.Write(0)
            w.Write(CUShort(9))
            Select Case tipos(c)
                Case "S"c
                    w.Write(New Byte() {&HE7, &H40, &H1F})
                    w.Write(Intercalacion)
                Case "D"c
                    w.Write(New Byte() {&H6F, 8})
                Case "F"c
                    w.Write(New Byte() {&H6D, 8})
                Case "N"c
                    w.Write(New Byte() {&H6C, 17, 38, escalas(c)})
                Case Else
                    w.Write(New Byte() {&H26, 8})
            End Select
            BVarchar(w, resultado.Columnas(c))
        Next
        For Each fila In resultado.Filas
            w.Write(CByte(&HD1))
            For c As Integer = 0 To columnas - 1
                Dim v As Object = fila(c)
                If IsDBNull(v) Then
                    If tipos(c) = "S"c Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case tipos(c)
                    Case "S"c
                        Dim texto As String = Convert.ToString(v, CultureInfo.InvariantCulture)
                        w.Write(CUShort(2 * texto.Length))
                        w.Write(texto.ToCharArray)
                    Case "D"c
                        w.Write(CByte(8))
                        w.Write((CDate(v).Date - New Date(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Round(CDate(v).TimeOfDay.TotalMilliseconds * 0.3)))
                    Case "F"c
                        w.Write(CByte(8))
                        w.Write(CDbl(v))
                    Case "N"c
                        Dim numero As Decimal = Math.Round(CDec(v) * CDec(10 ^ escalas(c)))
                        Dim partes As Integer() = Decimal.GetBits(Math.Abs(numero))
                        w.Write(New Byte() {17, CByte(If(numero < 0, 0, 1))})
                        w.Write(partes(0))
                        w.Write(partes(1))
                        w.Write(partes(2))
                        w.Write(0)
                    Case Else
                        w.Write(CByte(8))
                        w.Write(CLng(v))
                End Select
            Next
        Next
    End Sub

    Private Shared Sub BVarchar(ByVal w As BinaryWriter, ByVal texto As String)
        w.Write(CByte(texto.Length))
        w.Write(texto.ToCharArray)
    End Sub

    ''' <summary>DONE: status 1 more follows, 2 error, 16 count set.</summary>
    Private Shared Sub Fin(ByVal w As BinaryWriter, ByVal estado As Integer, ByVal cuenta As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(estado))
        w.Write(CUShort(0))
        w.Write(cuenta)
    End Sub
End Class
