' Stand-in for SQL Server, part 2 of 2: runs the T-SQL subset that SentDevolucion sends on SQLite.
' Batches of statements with no separators, DECLARE, SET, SELECT @v = ..., IF / ELSE, WHILE and
' BEGIN ... END are interpreted here; each plain statement goes to SQLite with ISNULL, GETDATE(),
' CONVERT(..., 103), and + next to a string literal rewritten, table hints dropped, and with the
' variables and parameters bound. Dates are stored as 'yyyy-mm-dd hh:mm:ss' text; string
' literals and values in m/d/yyyy or ISO form are read as dates.

''' <summary>A result set, or the rows that a statement changed when Cuenta is not -1.</summary>
Public Class Resultado
    Public Columnas As New List(Of String)
    Public Filas As New List(Of Object())
    Public Cuenta As Integer = -1
End Class

''' <summary>One session: its own SQLite connection, transaction and batch variables.</summary>
Public Class Interprete
    Private Shared ReadOnly Claves As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END", "CREATE", "ALTER"}
    Private Shared ReadOnly Formatos As String() = {"M/d/yyyy", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"}
    Private conexion As SqliteConnection
    Private variables As Dictionary(Of String, Object)
    Private tipos As Dictionary(Of String, String)
    Private usados As List(Of String)
    Private tokens As List(Of String)
    Private pos As Integer
    Public Resultados As List(Of Resultado)
    Private EnTransaccion As Boolean

    Sub New(ByVal archivo As String, Optional ByVal nueva As Boolean = False)
        conexion = New SqliteConnection("Data Source=" & archivo & ";Journal Mode=Default")
        conexion.Open()
        If nueva Then Directo("PRAGMA journal_mode = WAL")
        Directo("PRAGMA busy_timeout = 10000")
    End Sub

    Sub Cerrar()
        conexion.Close()
    End Sub

    ''' <summary>BEGIN, COMMIT or ROLLBACK of the session's transaction.</summary>
    Sub Transaccion(ByVal orden As String)
        If orden <> "BEGIN" AndAlso Not EnTransaccion Then Return
        Directo(orden)
        EnTransaccion = (orden = "BEGIN")
    End Sub

    Private Sub Directo(ByVal texto As String)
        Using c As New SqliteCommand(texto, conexion)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a batch with its parameters; the results stand in Resultados, also after an error.</summary>
    Sub Ejecutar(ByVal texto As String, ByVal parametros As Dictionary(Of String, Object))
        variables = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        tipos = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In parametros
            variables(p.Key) = If(TypeOf p.Value Is Date, CDate(p.Value).ToString("yyyy-MM-dd HH:mm:ss"), If(Fecha(TryCast(p.Value, String)), p.Value))
        Next
        Resultados = New List(Of Resultado)
        usados = New List(Of String)
        tokens = Tokenizar(texto)
        pos = 0
        While pos < tokens.Count
            Sentencia(True)
        End While
    End Sub

    Private Shared Function Tokenizar(ByVal texto As String) As List(Of String)
        Dim lista As New List(Of String)
        Dim i As Integer = 0
        While i < texto.Length
            Dim c As Char = texto(i)
            Dim j As Integer = i + 1
            If Char.IsWhiteSpace(c) Then
                i = j
                Continue While
            ElseIf c = "/"c AndAlso j < texto.Length AndAlso texto(j) = "*"c Then
                i = texto.IndexOf("*/", j + 1) + 2
                Continue While
            ElseIf c = "'"c Then
                Do
                    j = texto.IndexOf("'"c, j) + 1
                    If j < texto.Length AndAlso texto(j) = "'"c Then j += 1 Else Exit Do
                Loop
            ElseIf c = "["c Then
                j = texto.IndexOf("]"c, j) + 1
            ElseIf Char.IsLetterOrDigit(c) OrElse "@_#".Contains(c) Then
                While j < texto.Length AndAlso (Char.IsLetterOrDigit(texto(j)) OrElse "@_#.$".Contains(texto(j)))
                    j += 1
                End While
            ElseIf j < texto.Length AndAlso {"<=", ">=", "<>", "!=", "||"}.Contains(texto.Substring(i, 2)) Then
                j += 1
            End If
            lista.Add(texto.Substring(i, j - i))
            i = j
        End While
        Return lista
    End Function

    ''' <summary>The date in text as 'yyyy-mm-dd hh:mm:ss', Nothing when it is not a date.</summary>
    Private Shared Function Fecha(ByVal texto As String) As String
        Dim valor As Date
        If texto IsNot Nothing AndAlso Date.TryParseExact(texto.Trim, Formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, valor) Then Return valor.ToString("yyyy-MM-dd HH:mm:ss")
        Return Nothing
    End Function

    Private Function Es(ByVal i As Integer, ByVal palabra As String) As Boolean
        Return i < tokens.Count AndAlso String.Equals(tokens(i), palabra, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Moves pos to the next statement keyword outside parentheses and returns where it started.</summary>
    Private Function Hasta(Optional ByVal conSet As Boolean = False) As Integer
        Dim inicio As Integer = pos
        Dim nivel As Integer = 0
        While pos < tokens.Count
            If tokens(pos) = "(" Then nivel += 1
            If tokens(pos) = ")" Then nivel -= 1
            If nivel = 0 AndAlso Claves.Contains(tokens(pos).ToUpper) Then
                If Not (conSet AndAlso Es(pos, "SET")) Then Exit While
                conSet = False
            End If
            pos += 1
        End While
        Return inicio
    End Function

    Private Sub Sentencia(ByVal ejecutar As Boolean)
        Dim palabra As String = tokens(pos).ToUpper
        pos += 1
        Select Case palabra
            Case "BEGIN"
                While pos < tokens.Count AndAlso Not Es(pos, "END")
                    Sentencia(ejecutar)
                End While
                pos += 1
            Case "IF"
                Dim inicio As Integer = Hasta()
                Dim cierto As Boolean = ejecutar AndAlso Condicion(inicio, pos)
                Sentencia(cierto)
                If Es(pos, "ELSE") Then
                    pos += 1
                    Sentencia(ejecutar AndAlso Not cierto)
                End If
            Case "WHILE"
                Dim inicio As Integer = pos
                Dim cierto As Boolean
                Do
                    pos = inicio
                    Dim inicioCondicion As Integer = Hasta()
                    cierto = ejecutar AndAlso Condicion(inicioCondicion, pos)
                    Sentencia(cierto)
                Loop While cierto
            Case "DECLARE"
                Dim i As Integer = Hasta()
                While ejecutar AndAlso i < pos
                    Dim tipo As Integer = If(Es(i + 1, "AS"), i + 2, i + 1)
                    tipos(tokens(i)) = tokens(tipo).ToUpper
                    variables(tokens(i)) = DBNull.Value
                    ' Only the name and type are read. An initial value such as DECLARE @n INT = 5
                    ' is skipped and the variable stays NULL, unlike SQL Server, which assigns it.
                    i = Siguiente(tipo, pos) + 1
                End While
            Case "SET"
                Dim i As Integer = Hasta()
                If ejecutar Then Asignar(tokens(i), Evaluar("SELECT " & Traducir(i + 2, pos)))
            Case Else
                Dim i As Integer = Hasta(palabra = "UPDATE" OrElse palabra = "ALTER") - 1
                If ejecutar Then Plana(palabra, i, pos)
        End Select
    End Sub

    ''' <summary>The next comma outside parentheses from i, or fin.</summary>
    Private Function Siguiente(ByVal i As Integer, ByVal fin As Integer) As Integer
        Dim nivel As Integer = 0
        While i < fin AndAlso Not (nivel = 0 AndAlso (tokens(i) = "," OrElse Es(i, "FROM")))
            If tokens(i) = "(" Then nivel += 1
            If tokens(i) = ")" Then nivel -= 1
            i += 1
        End While
        Return i
    End Function

    Private Function Condicion(ByVal inicio As Integer, ByVal fin As Integer) As Boolean
        Return CLng(Evaluar("SELECT CASE WHEN " & Traducir(inicio, fin) & " THEN 1 ELSE 0 END")) = 1
    End Function

    ''' <summary>Stores a value in a variable, converted to the variable's declared type.</summary>
    Private Sub Asignar(ByVal nombre As String, ByVal valor As Object)
        Dim tipo As String = Nothing
        If tipos.TryGetValue(nombre, tipo) AndAlso Not IsDBNull(valor) Then
            ' Unlike SQL Server, CHAR values are not cut to the declared length, and DECIMAL or
            ' MONEY variables keep no fixed scale: a whole value is stored as Long and any other
            ' value as Double.
            If tipo.Contains("CHAR") Then
                valor = Convert.ToString(valor, CultureInfo.InvariantCulture)
            Else
                Dim numero As Decimal = Convert.ToDecimal(valor, CultureInfo.InvariantCulture)
                valor = If(numero = Decimal.Truncate(numero), CObj(CLng(numero)), CObj(CDbl(numero)))
            End If
        End If
        variables(nombre) = valor
    End Sub

    Private Function Comando(ByVal texto As String) As SqliteCommand
        Dim c As New SqliteCommand(texto, conexion)
        For Each nombre In usados.Distinct
            Dim valor As Object = DBNull.Value
            variables.TryGetValue(nombre, valor)
            c.Parameters.AddWithValue(nombre, valor)
        Next
        usados.Clear()
        Return c
    End Function

    Private Function Evaluar(ByVal texto As String) As Object
        Using c As SqliteCommand = Comando(texto)
            Return c.ExecuteScalar
        End Using
    End Function

    ''' <summary>INSERT, UPDATE, DELETE, CREATE, ALTER (nothing to do) or SELECT, plain or assigning variables.</summary>
    Private Sub Plana(ByVal palabra As String, ByVal inicio As Integer, ByVal fin As Integer)
        ' ALTER changes nothing here, unlike SQL Server, which alters the table.
        If palabra = "ALTER" Then Return
        Dim nombres As New List(Of String)
        Dim texto As String = Traducir(inicio, inicio + 1)
        If palabra = "SELECT" AndAlso tokens(inicio + 1).StartsWith("@") AndAlso tokens(inicio + 2) = "=" Then
            Dim i As Integer = inicio + 1
            While i < fin AndAlso Not Es(i, "FROM")
                Dim coma As Integer = Siguiente(i + 2, fin)
                nombres.Add(tokens(i))
                texto &= If(nombres.Count > 1, ", ", "") & Traducir(i + 2, coma)
                i = If(Es(coma, "FROM"), coma, coma + 1)
            End While
            texto &= " " & Traducir(i, fin)
        Else
            texto &= " " & Traducir(inicio + 1, fin)
        End If
        Using c As SqliteCommand = Comando(texto)
            If palabra <> "SELECT" Then
                Dim cuenta As Integer = c.ExecuteNonQuery
                If palabra <> "CREATE" Then Resultados.Add(New Resultado With {.Cuenta = cuenta})
                Return
            End If
            Using lector As SqliteDataReader = c.ExecuteReader
                Dim resultado As New Resultado
                For i As Integer = 0 To lector.FieldCount - 1
                    resultado.Columnas.Add(lector.GetName(i))
                Next
                While lector.Read
                    Dim fila(lector.FieldCount - 1) As Object
                    lector.GetValues(fila)
                    resultado.Filas.Add(fila)
                    For i As Integer = 0 To nombres.Count - 1
                        Asignar(nombres(i), fila(i))
                    Next
                End While
                If nombres.Count = 0 Then Resultados.Add(resultado)
            End Using
        End Using
    End Sub

    ''' <summary>Tokens inicio to fin as SQLite text; the variables they name are bound by Comando.</summary>
    Private Function Traducir(ByVal inicio As Integer, ByVal fin As Integer) As String
        Dim texto As New StringBuilder
        Dim i As Integer = inicio
        While i < fin
            Dim t As String = tokens(i)
            Select Case t.ToUpper
                Case "ISNULL"
                    t = "IFNULL"
                Case "GETDATE"
                    t = "datetime('now', 'localtime')"
                    i += 2
                Case "CONVERT"
                    ' CONVERT(VARCHAR(n), x, 103): dd/mm/yyyy, the only style sent.
                    Dim x As Integer = Siguiente(i + 2, fin) + 1
                    Dim estilo As Integer = Siguiente(x, fin)
                    t = "strftime('%d/%m/%Y', " & Traducir(x, estilo) & ")"
                    i = estilo + 2
                Case "WITH"
                    ' A table hint. In a transaction UPDLOCK takes SQLite's write lock, so another
                    ' session waits here until this one ends, as on SQL Server's update lock.
                    Dim cierre As Integer = tokens.IndexOf(")", i)
                    ' SQLite's write lock covers the whole database, so every other writing
                    ' session waits, not only one that touches the same rows as on SQL Server.
                    If EnTransaccion AndAlso tokens.GetRange(i, cierre - i).Contains("UPDLOCK") Then Directo("DELETE FROM " & tokens(i - 1) & " WHERE 0")
                    t = ""
                    i = cierre
                Case "+"
                    ' + becomes concatenation only next to a string literal. Two string variables
                    ' joined with + are added as numbers by SQLite, unlike SQL Server, which
                    ' concatenates them.
                    If tokens(i - 1).EndsWith("'") OrElse tokens(i + 1).StartsWith("'") Then t = "||"
                Case Else
                    If t.StartsWith("@") Then
                        t = t.ToUpper
                        usados.Add(t)
                    ElseIf t.StartsWith("'") Then
                        ' Any literal that parses in one of the Formatos is rewritten as ISO date
                        ' text, even where SQL Server would keep the string as written.
                        Dim valor As String = Fecha(t.Substring(1, t.Length - 2).Replace("''", "'"))
                        If valor IsNot Nothing Then t = "'" & valor & "'"
                    End If
            End Select
            texto.Append(t).Append(" "c)
            i += 1
        End While
        Return texto.ToString
    End Function
End Class
