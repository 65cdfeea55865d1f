' Part of the SQL Server stand-in: runs one T-SQL batch, as the program sends it, on SQLite.
' Variables become SQLite parameters of the same name, table variables temporary tables, cursors
' lists of rows; the rest of the dialect is rewritten token by token.
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>A result set, or the rows a statement affected (Columnas is Nothing).</summary>
Public Class Resultado
    Public Columnas As String()
    Public Tipos As String()
    Public Filas As New List(Of Object())
    Public Cantidad As Long
End Class

Public Class Lote
    Private Enum TipoToken
        Palabra
        Cadena
        Numero
        Variable
        Simbolo
    End Enum

    Private Class Token
        Public Tipo As TipoToken
        Public Texto As String
        Public Sub New(ByVal t As TipoToken, ByVal s As String)
            Tipo = t
            Texto = s
        End Sub
        Public Function Es(ByVal s As String) As Boolean
            Return (Tipo = TipoToken.Palabra Or Tipo = TipoToken.Simbolo) AndAlso String.Equals(Texto, s, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ' A statement, or a WHILE with its condition and body.
    Private Class Sentencia
        Public Tokens As List(Of Token)
        Public Cuerpo As List(Of Sentencia)
    End Class

    Private Class Cursor
        Public Consulta As List(Of Token)
        Public Filas As List(Of Object())
        Public Posicion As Integer
    End Class

    ''' <summary>
    ''' Only statements that start with these words are split apart. SET, IF, PRINT, BREAK and the
    ''' rest of T-SQL, which SQL Server runs, are not statements here.
    ''' </summary>
    Private Shared ReadOnly Inicios As String() = {"DECLARE", "SELECT", "INSERT", "UPDATE", "DELETE", "OPEN", "FETCH", "WHILE", "BEGIN", "END", "CLOSE", "DEALLOCATE"}

    Private ReadOnly oCon As SqliteConnection
    Private ReadOnly Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Tablas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Cursores As New Dictionary(Of String, Cursor)(StringComparer.OrdinalIgnoreCase)
    Private FetchStatus As Integer = -1
    Public ReadOnly Resultados As New List(Of Resultado)

    ''' <param name="parametros">"@NAME" to value, from sp_executesql; may be Nothing.</param>
    Public Sub New(ByVal conexion As SqliteConnection, ByVal parametros As Dictionary(Of String, Object))
        oCon = conexion
        If parametros IsNot Nothing Then
            For Each p In parametros
                Variables(p.Key) = p.Value
            Next
        End If
    End Sub

    ''' <summary>Runs the batch; the table variables are dropped at its end, even on an error.</summary>
    Public Sub Ejecuta(ByVal sTexto As String)
        Dim oTokens = Tokeniza(sTexto)
        Try
            EjecutaBloque(Analiza(oTokens, 0, False))
        Finally
            For Each sTabla In Tablas.Values
                Comando("DROP TABLE IF EXISTS " & sTabla).ExecuteNonQuery()
            Next
        End Try
    End Sub

    Private Shared Function Tokeniza(ByVal s As String) As List(Of Token)
        Dim oLista As New List(Of Token)
        Dim i = 0
        Do While i < s.Length
            Dim c = s(i)
            Dim j = i + 1
            If Char.IsWhiteSpace(c) Or c = "{"c Or c = "}"c Then
                ' {d '2021-08-01'} stands for its string.
                If c = "{"c Then j = s.IndexOf("'"c, i)
            ElseIf c = "'"c Then
                Do
                    j = s.IndexOf("'"c, j) + 1
                    If j < s.Length AndAlso s(j) = "'"c Then j += 1 Else Exit Do
                Loop
                oLista.Add(New Token(TipoToken.Cadena, s.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) Or (c = "."c AndAlso j < s.Length AndAlso Char.IsDigit(s(j))) Then
                Do While j < s.Length AndAlso (Char.IsDigit(s(j)) Or s(j) = "."c)
                    j += 1
                Loop
                oLista.Add(New Token(TipoToken.Numero, s.Substring(i, j - i)))
            ElseIf Char.IsLetter(c) Or c = "_"c Or c = "@"c Then
                Do While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) Or s(j) = "_"c Or s(j) = "@"c)
                    j += 1
                Loop
                oLista.Add(New Token(If(c = "@"c, TipoToken.Variable, TipoToken.Palabra), s.Substring(i, j - i).ToUpperInvariant()))
            Else
                If j < s.Length AndAlso "<>!".Contains(c) AndAlso "=>".Contains(s(j)) Then j += 1
                oLista.Add(New Token(TipoToken.Simbolo, s.Substring(i, j - i)))
            End If
            i = j
        Loop
        Return oLista
    End Function

    ' Splits tokens into statements, from i to the END of the block or the end of the batch.
    Private Shared Function Analiza(ByVal t As List(Of Token), ByRef i As Integer, ByVal bHastaEnd As Boolean) As List(Of Sentencia)
        Dim oBloque As New List(Of Sentencia)
        Do While i < t.Count
            If t(i).Es(";") Then
                i += 1
            ElseIf t(i).Es("END") Then
                i += 1
                If bHastaEnd Then Exit Do
            ElseIf t(i).Es("BEGIN") Then
                i += 1
                oBloque.AddRange(Analiza(t, i, True))
            ElseIf t(i).Es("WHILE") Then
                Dim oWhile As New Sentencia With {.Tokens = New List(Of Token)}
                i += 1
                Do Until t(i).Es("BEGIN")
                    oWhile.Tokens.Add(t(i))
                    i += 1
                Loop
                i += 1
                oWhile.Cuerpo = Analiza(t, i, True)
                oBloque.Add(oWhile)
            Else
                Dim oSentencia As New Sentencia With {.Tokens = New List(Of Token) From {t(i)}}
                Dim iNivel = 0, iCase = 0
                Dim bConSelect = Not t(i).Es("INSERT")
                i += 1
                Do While i < t.Count
                    Dim x = t(i)
                    If x.Es("(") Then iNivel += 1
                    If x.Es(")") Then iNivel -= 1
                    If x.Es("CASE") Then iCase += 1
                    If x.Es("END") AndAlso iCase > 0 Then
                        iCase -= 1
                    ElseIf iNivel = 0 AndAlso x.Tipo = TipoToken.Palabra AndAlso Inicios.Contains(x.Texto) Then
                        ' The SELECT of INSERT INTO x SELECT or of CURSOR FOR SELECT belongs here.
                        If Not (x.Es("SELECT") AndAlso (Not bConSelect Or t(i - 1).Es("FOR"))) Then Exit Do
                        bConSelect = True
                    End If
                    oSentencia.Tokens.Add(x)
                    i += 1
                Loop
                oBloque.Add(oSentencia)
            End If
        Loop
        Return oBloque
    End Function

    Private Sub EjecutaBloque(ByVal oBloque As List(Of Sentencia))
        For Each s In oBloque
            If s.Cuerpo IsNot Nothing Then
                Do While CInt(Evalua(s.Tokens, True)) = 1
                    EjecutaBloque(s.Cuerpo)
                Loop
            Else
                EjecutaSentencia(s.Tokens)
            End If
        Next
    End Sub

    Private Sub EjecutaSentencia(ByVal t As List(Of Token))
        Select Case t(0).Texto
            Case "DECLARE"
                Declara(t)
            Case "SELECT"
                Resultados.Add(Consulta(t))
            Case "OPEN"
                Dim oCursor = Cursores(t(1).Texto)
                oCursor.Filas = Consulta(oCursor.Consulta).Filas
                oCursor.Posicion = 0
            Case "FETCH"
                ' FETCH [NEXT FROM] c INTO @a, @b
                Dim iInto = t.FindIndex(Function(x) x.Es("INTO"))
                Dim oCursor = Cursores(t(iInto - 1).Texto)
                If oCursor.Posicion < oCursor.Filas.Count Then
                    Dim oFila = oCursor.Filas(oCursor.Posicion)
                    Dim k = 0
                    For Each v In t.Skip(iInto + 1).Where(Function(x) x.Tipo = TipoToken.Variable)
                        Variables(v.Texto) = oFila(k)
                        k += 1
                    Next
                    oCursor.Posicion += 1
                    FetchStatus = 0
                Else
                    FetchStatus = -1
                End If
            ' CLOSE and DEALLOCATE are ignored. A FETCH after CLOSE still reads rows, and an OPEN
            ' after DEALLOCATE still works, whereas SQL Server reports an error in both cases.
            Case "CLOSE", "DEALLOCATE"
            Case Else
                ' INSERT, UPDATE and DELETE.
                Resultados.Add(New Resultado With {.Cantidad = Prepara(t).ExecuteNonQuery()})
        End Select
    End Sub

    ' DECLARE @T [AS] TABLE (...), DECLARE c CURSOR FOR SELECT ..., or DECLARE @a [AS] type [= value], ...
    Private Sub Declara(ByVal t As List(Of Token))
        If t(2).Es("CURSOR") Then
            Cursores(t(1).Texto) = New Cursor With {.Consulta = t.Skip(4).ToList()}
            Exit Sub
        End If
        Dim i = 1
        Do While i < t.Count
            Dim sNombre = t(i).Texto
            i += 1
            If t(i).Es("AS") Then i += 1
            Dim sTipo = t(i).Texto
            i += 1
            If sTipo = "TABLE" Then
                Dim sTabla = "tv_" & sNombre.Substring(1)
                Tablas(sNombre) = sTabla
                Comando("DROP TABLE IF EXISTS " & sTabla & "; CREATE TEMP TABLE " & sTabla & Une(t.Skip(i))).ExecuteNonQuery()
                Exit Sub
            End If
            ' A length is read only when one is written, so DECLARE @a CHAR = 'xyz' keeps 'xyz',
            ' whereas SQL Server takes CHAR without a length as CHAR(1) and keeps 'x'. A value
            ' shorter than a CHAR(n) is also not padded with spaces to n, as SQL Server pads it.
            Dim iLargo = 0
            If i < t.Count AndAlso t(i).Es("(") Then
                iLargo = CInt(Val(t(i + 1).Texto))
                i = t.FindIndex(i, Function(x) x.Es(")")) + 1
            End If
            Dim oValor As Object = DBNull.Value
            If i < t.Count AndAlso t(i).Es("=") Then
                Dim iFin = i + 1, iNivel = 0
                Do While iFin < t.Count AndAlso Not (iNivel = 0 And t(iFin).Es(","))
                    If t(iFin).Es("(") Then iNivel += 1
                    If t(iFin).Es(")") Then iNivel -= 1
                    iFin += 1
                Loop
                oValor = Evalua(t.GetRange(i + 1, iFin - i - 1), False)
                ' A CHAR(2) keeps at most two characters.
                If iLargo > 0 AndAlso TypeOf oValor Is String AndAlso sTipo.Contains("CHAR") Then oValor = Left(oValor, iLargo)
                i = iFin
            End If
            Variables(sNombre) = oValor
            i += 1
        Loop
    End Sub

    ' The value of an expression, or 1 or 0 for a condition.
    Private Function Evalua(ByVal t As List(Of Token), ByVal bCondicion As Boolean) As Object
        Dim oExpresion As New List(Of Token)
        oExpresion.Add(New Token(TipoToken.Palabra, If(bCondicion, "SELECT CASE WHEN", "SELECT")))
        oExpresion.AddRange(t)
        If bCondicion Then oExpresion.Add(New Token(TipoToken.Palabra, "THEN 1 ELSE 0 END"))
        Return Consulta(oExpresion).Filas(0)(0)
    End Function

    Private Function Consulta(ByVal t As List(Of Token)) As Resultado
        Dim r As New Resultado
        Using oLector = Prepara(t).ExecuteReader()
            Dim iColumnas = oLector.FieldCount
            r.Columnas = New String(iColumnas - 1) {}
            r.Tipos = New String(iColumnas - 1) {}
            For k = 0 To iColumnas - 1
                r.Columnas(k) = oLector.GetName(k)
                r.Tipos(k) = TipoDeclarado(oLector.GetDataTypeName(k))
            Next
            Do While oLector.Read()
                Dim oFila(iColumnas - 1) As Object
                oLector.GetValues(oFila)
                r.Filas.Add(oFila)
            Loop
        End Using
        ' Expressions are typed by their values.
        For k = 0 To r.Tipos.Length - 1
            Dim c = k
            If r.Tipos(c) IsNot Nothing Then Continue For
            Dim oValores = r.Filas.Select(Function(f) f(c)).Where(Function(v) Not IsDBNull(v)).ToList()
            ' An expression column with no non-null values, such as a SUM over no rows, is sent as
            ' nvarchar, whereas SQL Server gives it the type of the expression.
            r.Tipos(c) = "nvarchar"
            If oValores.Count > 0 AndAlso oValores.All(Function(v) TypeOf v Is Long Or TypeOf v Is Integer Or TypeOf v Is Double) Then
                r.Tipos(c) = If(oValores.Any(Function(v) TypeOf v Is Double), "float", "int")
            End If
        Next
        r.Cantidad = r.Filas.Count
        Return r
    End Function

    Private Shared Function TipoDeclarado(ByVal sDeclarado As String) As String
        Dim s = If(sDeclarado, "").ToUpperInvariant()
        If s.StartsWith("INT") Then Return "int"
        If s.StartsWith("FLOAT") Then Return "float"
        If s.StartsWith("BIT") Then Return "bit"
        If s.StartsWith("DATE") Then Return "datetime"
        If s.Contains("CHAR") Then Return "nvarchar"
        Return Nothing
    End Function

    ' The statement rewritten for SQLite, with the variables it names bound.
    Private Function Prepara(ByVal t As List(Of Token)) As SqliteCommand
        t = Reordena(t)
        Dim oCmd = Comando("")
        Dim sb As New StringBuilder
        ' Per open parenthesis: what closes it, and the LIMIT of a TOP inside it.
        Dim oCierres As New Stack(Of String)
        Dim oLimites As New Stack(Of String)
        oLimites.Push("")
        Dim i = 0
        Do While i < t.Count
            Dim x = t(i)
            Dim s = x.Texto
            If x.Tipo = TipoToken.Variable Then
                If s = "@@FETCH_STATUS" Then
                    s = FetchStatus.ToString()
                ElseIf Tablas.ContainsKey(s) Then
                    s = Tablas(s)
                ElseIf Not Variables.ContainsKey(s) Then
                    Throw New InvalidOperationException("Must declare the scalar variable """ & s & """.")
                ElseIf Not oCmd.Parameters.Contains(s) Then
                    oCmd.Parameters.Add(New SqliteParameter(s, ValorSqlite(Variables(s))))
                End If
            ElseIf x.Es("WITH") AndAlso i + 1 < t.Count AndAlso t(i + 1).Es("(") Then
                ' WITH (NOLOCK)
                i += 4
                Continue Do
            ElseIf x.Es("TOP") Then
                ' Only TOP followed by a literal number is handled here; SQL Server also accepts
                ' TOP (expression), PERCENT and WITH TIES.
                oLimites.Pop()
                oLimites.Push(" LIMIT " & t(i + 1).Texto)
                i += 2
                Continue Do
            ElseIf x.Es("SUBSTRING") Then
                s = "SUBSTR"
            ElseIf (x.Es("YEAR") Or x.Es("MONTH")) AndAlso i + 1 < t.Count AndAlso t(i + 1).Es("(") Then
                s = "CAST(strftime('" & If(x.Es("YEAR"), "%Y", "%m") & "',"
                oCierres.Push(") AS INTEGER)")
                oLimites.Push("")
                i += 1
            ElseIf x.Es("(") Then
                oCierres.Push(")")
                oLimites.Push("")
            ElseIf x.Es(")") Then
                s = oLimites.Pop() & oCierres.Pop()
            End If
            If sb.Length > 0 AndAlso Not (x.Es(".") Or sb(sb.Length - 1) = "."c) Then sb.Append(" ")
            sb.Append(s)
            i += 1
        Loop
        sb.Append(oLimites.Pop())
        oCmd.CommandText = sb.ToString()
        Return oCmd
    End Function

    ' Token-level rewrites: "alias = expression" in a select list becomes "expression AS alias",
    ' and "SET T.COLUMN =" in an UPDATE drops the "T.".
    Private Shared Function Reordena(ByVal t As List(Of Token)) As List(Of Token)
        t = New List(Of Token)(t)
        ' Per parenthesis level: inside a select list, and at the start of one of its items.
        Dim oLista As New Stack(Of Boolean), oInicio As New Stack(Of Boolean)
        oLista.Push(False) : oInicio.Push(False)
        Dim bSet = False
        Dim i = 0
        Do While i < t.Count
            Dim x = t(i)
            Dim bInicio = False
            If x.Es("(") Then
                oLista.Push(False) : oInicio.Push(False)
            ElseIf x.Es(")") Then
                oLista.Pop() : oInicio.Pop()
            ElseIf x.Es("SELECT") Or x.Es("DISTINCT") Then
                oLista.Pop() : oLista.Push(True)
                bInicio = True
            ElseIf x.Es("TOP") Then
                bInicio = True
                i += 1
            ElseIf x.Es("FROM") Then
                oLista.Pop() : oLista.Push(False)
            ElseIf x.Es("SET") And oLista.Count = 1 Then
                bSet = True
                bInicio = True
            ElseIf x.Es("WHERE") And oLista.Count = 1 Then
                bSet = False
            ElseIf x.Es(",") Then
                bInicio = oLista.Peek() Or bSet
            ElseIf oInicio.Peek() AndAlso bSet AndAlso i + 3 < t.Count AndAlso t(i + 1).Es(".") AndAlso t(i + 3).Es("=") Then
                t.RemoveRange(i, 2)
            ElseIf oInicio.Peek() AndAlso oLista.Peek() AndAlso x.Tipo = TipoToken.Palabra AndAlso i + 1 < t.Count AndAlso t(i + 1).Es("=") Then
                Dim iFin = i + 2, iNivel = 0
                Do While iFin < t.Count AndAlso Not (iNivel = 0 AndAlso (t(iFin).Es(",") Or t(iFin).Es("FROM") Or t(iFin).Es(")")))
                    If t(iFin).Es("(") Then iNivel += 1
                    If t(iFin).Es(")") Then iNivel -= 1
                    iFin += 1
                Loop
                t.InsertRange(iFin, {New Token(TipoToken.Palabra, "AS"), x})
                t.RemoveRange(i, 2)
                Continue Do
            End If
            oInicio.Pop() : oInicio.Push(bInicio)
            i += 1
        Loop
        Return t
    End Function

    Private Shared Function Une(ByVal t As IEnumerable(Of Token)) As String
        Return " " & String.Join(" ", t.Select(Function(x) x.Texto))
    End Function

    Private Function Comando(ByVal sTexto As String) As SqliteCommand
        Return New SqliteCommand(sTexto, oCon)
    End Function

    ' Dates are kept as 'yyyy-MM-dd' text, with the time only when there is one, so that BETWEEN
    ' compares them as SQL Server would; Booleans as 1 and 0.
    Public Shared Function ValorSqlite(ByVal v As Object) As Object
        If TypeOf v Is Date Then
            Dim d = CDate(v)
            Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        Return v
    End Function
End Class
