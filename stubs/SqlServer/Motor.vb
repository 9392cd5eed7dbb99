' Stand-in for Microsoft SQL Server, not the real server: the T-SQL engine. Each batch is parsed
' with ScriptDom, and each statement is translated to SQLite, where the data is kept.

''' <summary>The SQL type of a value: N numeric with its scale, I integer, S text, D datetime,
''' F float, ? not known until a value is seen.</summary>
Public Class Tipo
    Public Clase As Char
    Public Escala As Integer
    Public Identidad As Boolean

    Public Sub New(clase As Char, Optional escala As Integer = 0)
        Me.Clase = clase
        Me.Escala = escala
    End Sub
End Class

Public Class Variable
    Public Tipo As Tipo
    Public Valor As Object
End Class

''' <summary>An error that SQL Server would raise, with its number.</summary>
Public Class ErrorSql
    Inherits Exception
    Public Numero As Integer

    Public Sub New(numero As Integer, mensaje As String)
        MyBase.New(mensaje)
        Me.Numero = numero
    End Sub
End Class

''' <summary>What one statement gives back: a result set, or the count of rows it wrote.</summary>
Public Class Resultado
    Public EsConsulta As Boolean
    Public Nombres As New List(Of String)
    Public Tipos As New List(Of Tipo)
    Public Filas As New List(Of Object())
    Public Cuenta As Long
End Class

Public Class Motor
    Public Const FormatoFecha As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly db As SqliteConnection
    Private ReadOnly catalogo As New Dictionary(Of String, List(Of KeyValuePair(Of String, Tipo)))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ambitos As New List(Of List(Of KeyValuePair(Of String, String)))
    Private vars As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    Private salida As List(Of Resultado)
    ' The session whose open transaction logs what it writes, so that a rollback can undo it.
    Private sesionEnCurso As Object
    Private ultimoError As ErrorSql
    Private agregados As Integer
    ''' <summary>Set for a session whose login is in English: a date written as text is read month first.</summary>
    Public MesPrimero As Boolean

    Public Sub New()
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        ' Text compares as SQL Server's default collation does: case-insensitive, trailing spaces ignored.
        db.CreateCollation("SQLSRV", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        db.CreateFunction(Of Object)("sesion", Function() sesionEnCurso)
        db.CreateFunction(Of String)("getdate", Function() DateTime.Now.ToString(FormatoFecha, Inv))
        db.CreateFunction(Of Object, Long, Object)("a_num", Function(v, escala) ANumero(v, CInt(escala)))
        db.CreateFunction(Of Object, Object)("a_fecha", Function(v) AFecha(v))
        db.CreateFunction(Of Object, Object)("a_texto", Function(v) ATexto(v))
        db.CreateFunction(Of Object, Object)("estilo103", Function(v) Estilo103(v))
        db.CreateFunction(Of Object, Long, Object)("texto_num", Function(v, escala) If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, Convert.ToDecimal(v, Inv).ToString("F" & escala, Inv)))
        ' A scalar subquery may give one row at most.
        db.CreateAggregate(Of Object, Object(), Object)("unico", New Object() {False, Nothing},
            Function(acc, v)
                If CBool(acc(0)) Then Throw Falla(512, "Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression.")
                Return New Object() {True, v}
            End Function,
            Function(acc) acc(1))
        Sqlite("CREATE TABLE deshacer (id INTEGER PRIMARY KEY AUTOINCREMENT, sesion INTEGER, orden TEXT)")
    End Sub

    ''' <summary>Runs a batch. The results of the statements that ran are returned; an error stops the
    ''' batch and comes back in fallo.</summary>
    Public Function Ejecutar(texto As String, parametros As Dictionary(Of String, Variable), sesion As Object, ByRef fallo As ErrorSql) As List(Of Resultado)
        salida = New List(Of Resultado)
        vars = New Dictionary(Of String, Variable)(parametros, StringComparer.OrdinalIgnoreCase)
        sesionEnCurso = sesion
        ambitos.Clear()
        ' Any error here ends the whole batch, unlike SQL Server, which goes on with the next
        ' statement after statement-level errors such as a constraint violation.
        Try
            Dim errores As IList(Of ParseError) = Nothing
            Dim guion = DirectCast(New TSql160Parser(True).Parse(New StringReader(texto), errores), TSqlScript)
            If errores.Count > 0 Then Throw New ErrorSql(102, "Incorrect syntax: " & errores(0).Message)
            ' Variables persist across GO batches in this stub, unlike SQL Server, where each
            ' batch starts with none and a later use raises error 137.
            For Each lote In guion.Batches
                For Each s In lote.Statements
                    Sentencia(s)
                Next
            Next
        Catch ex As ErrorSql
            fallo = ex
        Catch ex As Exception
            fallo = New ErrorSql(50000, ex.Message)
        End Try
        sesionEnCurso = Nothing
        Return salida
    End Function

    ''' <summary>Undoes, newest first, what the session wrote in its transaction.</summary>
    Public Sub Deshacer(sesion As Long)
        vars.Clear()
        sesionEnCurso = Nothing
        For Each fila In Leer("SELECT orden FROM deshacer WHERE sesion = " & sesion & " ORDER BY id DESC")
            Sqlite(CStr(fila(0)))
        Next
        Confirmar(sesion)
    End Sub

    Public Sub Confirmar(sesion As Long)
        Sqlite("DELETE FROM deshacer WHERE sesion = " & sesion)
    End Sub

    Private Sub Sentencia(s As TSqlStatement)
        Select Case True
            ' Declaring a variable a second time just replaces it here, unlike SQL Server, which
            ' raises error 134.
            Case TypeOf s Is DeclareVariableStatement
                For Each d In DirectCast(s, DeclareVariableStatement).Declarations
                    Dim v As New Variable With {.Tipo = TipoDe(d.DataType)}
                    vars(d.VariableName.Value) = v
                    If d.Value IsNot Nothing Then v.Valor = Convertir(Evaluar(d.Value), v.Tipo)
                Next
            Case TypeOf s Is SetVariableStatement
                Dim sv = DirectCast(s, SetVariableStatement)
                Dim v = Buscar(sv.Variable.Name)
                v.Valor = Convertir(Evaluar(sv.Expression), v.Tipo)
            Case TypeOf s Is SelectStatement
                Dim r As New Resultado With {.EsConsulta = True}
                Dim asignas As New List(Of String)
                Dim sql = Consulta(DirectCast(s, SelectStatement).QueryExpression, r.Nombres, r.Tipos, asignas)
                Dim filas = Leer(sql)
                If asignas.Count > 0 Then
                    ' SELECT @var = ...: the last row read sets the variables; no row leaves them.
                    For Each f In filas
                        For k = 0 To asignas.Count - 1
                            vars(asignas(k)).Valor = Convertir(f(k), vars(asignas(k)).Tipo)
                        Next
                    Next
                Else
                    For Each f In filas
                        For k = 0 To f.Length - 1
                            f(k) = Tipificar(f(k), r.Tipos(k))
                        Next
                    Next
                    r.Filas = filas
                    r.Cuenta = filas.Count
                    salida.Add(r)
                End If
            Case TypeOf s Is WhileStatement
                Dim w = DirectCast(s, WhileStatement)
                While Verdad(w.Predicate)
                    Sentencia(w.Statement)
                End While
            Case TypeOf s Is IfStatement
                Dim i = DirectCast(s, IfStatement)
                If Verdad(i.Predicate) Then
                    Sentencia(i.ThenStatement)
                ElseIf i.ElseStatement IsNot Nothing Then
                    Sentencia(i.ElseStatement)
                End If
            Case TypeOf s Is BeginEndBlockStatement
                For Each interna In DirectCast(s, BeginEndBlockStatement).StatementList.Statements
                    Sentencia(interna)
                Next
            Case TypeOf s Is InsertStatement
                salida.Add(New Resultado With {.Cuenta = Sqlite(Insertar(DirectCast(s, InsertStatement).InsertSpecification))})
            Case TypeOf s Is UpdateStatement
                Dim u = DirectCast(s, UpdateStatement).UpdateSpecification
                Dim tabla = Objetivo(u.Target)
                Dim sets As New List(Of String)
                For Each c As AssignmentSetClause In u.SetClauses
                    Dim col = c.Column.MultiPartIdentifier.Identifiers.Last().Value
                    Dim t As Tipo = Nothing
                    sets.Add("[" & col & "] = " & Coercion(X(c.NewValue, t), TipoColumna(tabla, col)))
                Next
                salida.Add(New Resultado With {.Cuenta = Sqlite("UPDATE [" & tabla & "] SET " & String.Join(", ", sets) & Donde(u.WhereClause))})
                ambitos.Clear()
            Case TypeOf s Is DeleteStatement
                Dim d = DirectCast(s, DeleteStatement).DeleteSpecification
                Dim tabla = Objetivo(d.Target)
                salida.Add(New Resultado With {.Cuenta = Sqlite("DELETE FROM [" & tabla & "]" & Donde(d.WhereClause))})
                ambitos.Clear()
            Case TypeOf s Is CreateTableStatement
                CrearTabla(DirectCast(s, CreateTableStatement))
            Case Else
                Throw New ErrorSql(40000, "Statement not supported by the stand-in: " & s.GetType().Name)
        End Select
    End Sub

    ''' <summary>The table that an INSERT, UPDATE or DELETE writes, made the scope of its columns.</summary>
    Private Function Objetivo(r As TableReference) As String
        Dim n = DirectCast(r, NamedTableReference)
        Dim tabla = n.SchemaObject.BaseIdentifier.Value
        Columnas(tabla)
        ambitos.Add(New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)(tabla, tabla)})
        Return tabla
    End Function

    Private Function Donde(w As WhereClause) As String
        Return If(w Is Nothing, "", " WHERE " & B(w.SearchCondition))
    End Function

    Private Function Insertar(i As InsertSpecification) As String
        Dim tabla = Objetivo(i.Target)
        ambitos.Clear()
        Dim nombres = If(i.Columns.Count > 0, i.Columns.Select(Function(c) c.MultiPartIdentifier.Identifiers.Last().Value).ToList(),
                         Columnas(tabla).Where(Function(c) Not c.Value.Identidad).Select(Function(c) c.Key).ToList())
        Dim fuente = TryCast(i.InsertSource, ValuesInsertSource)
        If fuente Is Nothing Then Throw New ErrorSql(40000, "Only INSERT ... VALUES is supported by the stand-in.")
        Dim filas As New List(Of String)
        For Each rv In fuente.RowValues
            If rv.ColumnValues.Count <> nombres.Count Then Throw New ErrorSql(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause, or the reverse.")
            Dim valores As New List(Of String)
            For k = 0 To nombres.Count - 1
                Dim t As Tipo = Nothing
                valores.Add(Coercion(X(rv.ColumnValues(k), t), TipoColumna(tabla, nombres(k))))
            Next
            filas.Add("(" & String.Join(", ", valores) & ")")
        Next
        Return "INSERT INTO [" & tabla & "] (" & String.Join(", ", nombres.Select(Function(n) "[" & n & "]")) & ") VALUES " & String.Join(", ", filas)
    End Function

    Private Sub CrearTabla(s As CreateTableStatement)
        Dim tabla = s.SchemaObjectName.BaseIdentifier.Value
        Dim columnas As New List(Of KeyValuePair(Of String, Tipo))
        Dim defs As New List(Of String)
        For Each c In s.Definition.ColumnDefinitions
            Dim t = TipoDe(c.DataType)
            t.Identidad = c.IdentityOptions IsNot Nothing
            columnas.Add(New KeyValuePair(Of String, Tipo)(c.ColumnIdentifier.Value, t))
            ' Only the column's type is kept: lengths, precision, NOT NULL, keys and other
            ' constraints are not enforced here, and an identity column takes explicit values. SQL
            ' Server raises truncation, overflow and constraint errors, and refuses an explicit
            ' identity value unless IDENTITY_INSERT is on.
            Dim decl = If(t.Identidad, "INTEGER PRIMARY KEY AUTOINCREMENT", If(t.Clase = "S"c, "TEXT COLLATE SQLSRV", If(t.Clase = "D"c, "TEXT", If(t.Clase = "F"c, "REAL", "NUMERIC"))))
            defs.Add("[" & c.ColumnIdentifier.Value & "] " & decl)
        Next
        Sqlite("CREATE TABLE [" & tabla & "] (" & String.Join(", ", defs) & ")")
        ' Triggers log, for a session in a transaction, the statement that undoes each change.
        Dim restaurables = columnas.Where(Function(c) Not c.Value.Identidad).Select(Function(c) c.Key).ToList()
        Dim lista = String.Join(", ", restaurables.Select(Function(c) "[" & c & "]"))
        Dim viejos = String.Join(" || ', ' || ", restaurables.Select(Function(c) "quote(OLD.[" & c & "])"))
        Dim asignas = String.Join(" || ', ' || ", restaurables.Select(Function(c) "'[" & c & "] = ' || quote(OLD.[" & c & "])"))
        ' Rows written in an open transaction are visible to other sessions at once in this stub,
        ' unlike SQL Server, whose default READ COMMITTED level never shows uncommitted rows.
        Dim disparador = "CREATE TRIGGER [{0}_{1}] AFTER {1} ON [{0}] WHEN sesion() IS NOT NULL BEGIN INSERT INTO deshacer (sesion, orden) VALUES (sesion(), {2}); END"
        Sqlite(String.Format(disparador, tabla, "INSERT", "'DELETE FROM [" & tabla & "] WHERE rowid = ' || NEW.rowid"))
        Sqlite(String.Format(disparador, tabla, "DELETE", "'INSERT INTO [" & tabla & "] (rowid, " & lista & ") VALUES (' || OLD.rowid || ', ' || " & viejos & " || ')'"))
        Sqlite(String.Format(disparador, tabla, "UPDATE", "'UPDATE [" & tabla & "] SET ' || " & asignas & " || ' WHERE rowid = ' || OLD.rowid"))
        catalogo(tabla) = columnas
    End Sub

    Private Function Columnas(tabla As String) As List(Of KeyValuePair(Of String, Tipo))
        If Not catalogo.ContainsKey(tabla) Then Throw New ErrorSql(208, "Invalid object name '" & tabla & "'.")
        Return catalogo(tabla)
    End Function

    Private Function TipoColumna(tabla As String, columna As String) As Tipo
        For Each c In Columnas(tabla)
            If String.Equals(c.Key, columna, StringComparison.OrdinalIgnoreCase) Then Return c.Value
        Next
        Throw New ErrorSql(207, "Invalid column name '" & columna & "'.")
    End Function

    ''' <summary>Wraps a value written to a column in the conversion to the column's type, which fails
    ''' where SQL Server's would.</summary>
    Private Function Coercion(sql As String, t As Tipo) As String
        Select Case t.Clase
            Case "N"c, "I"c : Return "a_num(" & sql & ", " & t.Escala & ")"
            Case "D"c : Return "a_fecha(" & sql & ")"
            Case "S"c : Return "a_texto(" & sql & ")"
        End Select
        Return sql
    End Function

    Private Function Convertir(v As Object, t As Tipo) As Object
        Select Case t.Clase
            Case "N"c, "I"c : Return ANumero(v, t.Escala)
            Case "D"c : Return AFecha(v)
            Case "S"c : Return ATexto(v)
        End Select
        Return If(TypeOf v Is DBNull, Nothing, v)
    End Function

    Private Function TipoDe(dt As DataTypeReference) As Tipo
        Dim s = TryCast(dt, SqlDataTypeReference)
        If s Is Nothing Then Return New Tipo("S"c)
        Select Case s.SqlDataTypeOption
            Case SqlDataTypeOption.Numeric, SqlDataTypeOption.Decimal
                Return New Tipo("N"c, If(s.Parameters.Count > 1, Integer.Parse(s.Parameters(1).Value), 0))
            Case SqlDataTypeOption.Money, SqlDataTypeOption.SmallMoney
                Return New Tipo("N"c, 4)
            ' bit, tinyint, smallint and int all take any integer here, unlike SQL Server, which
            ' stores any nonzero bit as 1 and raises an overflow error outside each type's range.
            Case SqlDataTypeOption.Int, SqlDataTypeOption.BigInt, SqlDataTypeOption.SmallInt, SqlDataTypeOption.TinyInt, SqlDataTypeOption.Bit
                Return New Tipo("I"c)
            ' date keeps its time part in this stub, unlike SQL Server, which drops it.
            Case SqlDataTypeOption.DateTime, SqlDataTypeOption.SmallDateTime, SqlDataTypeOption.Date, SqlDataTypeOption.DateTime2
                Return New Tipo("D"c)
            Case SqlDataTypeOption.Float, SqlDataTypeOption.Real
                Return New Tipo("F"c)
        End Select
        Return New Tipo("S"c)
    End Function

    ' ---- expressions: each is translated to SQLite, and its SQL Server type worked out ----

    Private Function X(e As ScalarExpression, ByRef t As Tipo) As String
        Select Case True
            Case TypeOf e Is ColumnReferenceExpression
                Dim c = DirectCast(e, ColumnReferenceExpression)
                t = New Tipo("?"c)
                If c.MultiPartIdentifier Is Nothing Then Return "*"
                Dim ids = c.MultiPartIdentifier.Identifiers
                t = TipoReferencia(ids)
                Return String.Join(".", ids.Select(Function(i) "[" & i.Value & "]"))
            Case TypeOf e Is VariableReference
                Dim nombre = DirectCast(e, VariableReference).Name
                t = Buscar(nombre).Tipo
                Return nombre.ToUpperInvariant()
            Case TypeOf e Is IntegerLiteral
                t = New Tipo("I"c)
                Return DirectCast(e, Literal).Value
            Case TypeOf e Is NumericLiteral
                Dim v = DirectCast(e, Literal).Value
                t = New Tipo("N"c, If(v.Contains("."), v.Length - v.IndexOf(".") - 1, 0))
                Return v
            Case TypeOf e Is StringLiteral
                t = New Tipo("S"c)
                Return "'" & DirectCast(e, Literal).Value.Replace("'", "''") & "'"
            Case TypeOf e Is NullLiteral
                t = New Tipo("?"c)
                Return "NULL"
            Case TypeOf e Is ParenthesisExpression
                Return "(" & X(DirectCast(e, ParenthesisExpression).Expression, t) & ")"
            Case TypeOf e Is UnaryExpression
                Dim u = DirectCast(e, UnaryExpression)
                Return If(u.UnaryExpressionType = UnaryExpressionType.Negative, "-", "") & X(u.Expression, t)
            Case TypeOf e Is BinaryExpression
                Dim b = DirectCast(e, BinaryExpression)
                Dim ta As Tipo = Nothing, tb As Tipo = Nothing
                Dim a = X(b.FirstExpression, ta), c = X(b.SecondExpression, tb)
                ' + joins text only when neither side is a number; otherwise text is converted.
                If b.BinaryExpressionType = BinaryExpressionType.Add AndAlso (ta.Clase = "S"c OrElse tb.Clase = "S"c) AndAlso
                   "NIF".IndexOf(ta.Clase) < 0 AndAlso "NIF".IndexOf(tb.Clase) < 0 Then
                    t = New Tipo("S"c)
                    Return a & " || " & c
                End If
                ' Text beside a number is left to SQLite, which reads non-numeric text such as
                ' 'abc' as 0, whereas SQL Server raises conversion error 245.
                t = Mezcla(ta, tb)
                Dim op = {"+", "-", "*", "/", "%"}(Array.IndexOf({BinaryExpressionType.Add, BinaryExpressionType.Subtract, BinaryExpressionType.Multiply, BinaryExpressionType.Divide, BinaryExpressionType.Modulo}, b.BinaryExpressionType))
                Return a & " " & op & " " & c
            Case TypeOf e Is FunctionCall
                Return Funcion(DirectCast(e, FunctionCall), t)
            Case TypeOf e Is CastCall
                Dim c = DirectCast(e, CastCall)
                Return Conversion(c.DataType, c.Parameter, "", t)
            Case TypeOf e Is ConvertCall
                Dim c = DirectCast(e, ConvertCall)
                Return Conversion(c.DataType, c.Parameter, If(c.Style Is Nothing, "", DirectCast(c.Style, Literal).Value), t)
            Case TypeOf e Is ScalarSubquery
                Dim tipos As New List(Of Tipo)
                Dim sql = Consulta(DirectCast(e, ScalarSubquery).QueryExpression, New List(Of String), tipos, Nothing, True)
                t = tipos(0)
                Return "(" & sql & ")"
        End Select
        Throw New ErrorSql(40000, "Expression not supported by the stand-in: " & e.GetType().Name)
    End Function

    Private Function Mezcla(a As Tipo, b As Tipo) As Tipo
        If a.Clase = "?"c Then Return b
        If b.Clase = "?"c Then Return a
        If a.Clase = "F"c OrElse b.Clase = "F"c Then Return New Tipo("F"c)
        If a.Clase = "N"c OrElse b.Clase = "N"c Then Return New Tipo("N"c, Math.Max(If(a.Clase = "N"c, a.Escala, 0), If(b.Clase = "N"c, b.Escala, 0)))
        If a.Clase = "D"c OrElse b.Clase = "D"c Then Return New Tipo("D"c)
        Return New Tipo("I"c)
    End Function

    Private Function Funcion(f As FunctionCall, ByRef t As Tipo) As String
        Dim nombre = f.FunctionName.Value.ToUpperInvariant()
        Dim args As New List(Of String), tipos As New List(Of Tipo)
        For Each p In f.Parameters
            Dim tp As Tipo = Nothing
            args.Add(X(p, tp))
            tipos.Add(tp)
        Next
        Dim distinto = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
        Select Case nombre
            Case "ISNULL"
                t = If(tipos(0).Clase = "?"c, tipos(1), tipos(0))
                Return "ifnull(" & args(0) & ", " & args(1) & ")"
            Case "RTRIM", "LTRIM", "UPPER", "LOWER"
                t = New Tipo("S"c)
                Return nombre.ToLowerInvariant() & "(" & Texto(args(0), tipos(0)) & ")"
            Case "GETDATE"
                t = New Tipo("D"c)
                Return "getdate()"
            Case "MAX", "MIN", "SUM", "AVG"
                agregados += 1
                t = tipos(0)
                Return nombre & "(" & distinto & args(0) & ")"
            Case "COUNT"
                agregados += 1
                t = New Tipo("I"c)
                Return "count(" & distinto & args(0) & ")"
        End Select
        Throw New ErrorSql(195, "'" & f.FunctionName.Value & "' is not a recognized built-in function name.")
    End Function

    Private Function Conversion(dt As DataTypeReference, valor As ScalarExpression, estilo As String, ByRef t As Tipo) As String
        Dim tv As Tipo = Nothing
        Dim sql = X(valor, tv)
        t = TipoDe(dt)
        Select Case t.Clase
            Case "S"c
                ' Styles other than 103 are ignored here, unlike SQL Server, where for example
                ' style 112 writes a date as yyyymmdd.
                sql = If(estilo = "103", "estilo103(" & sql & ")", "a_texto(" & Texto(sql, tv) & ")")
                Dim s = DirectCast(dt, SqlDataTypeReference)
                If s.Parameters.Count > 0 AndAlso TypeOf s.Parameters(0) Is IntegerLiteral Then sql = "substr(" & sql & ", 1, " & s.Parameters(0).Value & ")"
                Return sql
            Case "N"c, "I"c, "D"c
                Return Coercion(sql, t)
        End Select
        Return sql
    End Function

    ''' <summary>A number as text shows all the digits of its scale, as SQL Server writes a numeric.</summary>
    Private Function Texto(sql As String, t As Tipo) As String
        Return If(t.Clase = "N"c AndAlso t.Escala > 0, "texto_num(" & sql & ", " & t.Escala & ")", sql)
    End Function

    Private Function B(e As BooleanExpression) As String
        Dim t As Tipo = Nothing
        Select Case True
            Case TypeOf e Is BooleanComparisonExpression
                Dim c = DirectCast(e, BooleanComparisonExpression)
                Dim op = {"=", ">", "<", ">=", "<=", "<>", "<>"}(Array.IndexOf({BooleanComparisonType.Equals, BooleanComparisonType.GreaterThan, BooleanComparisonType.LessThan, BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation}, c.ComparisonType))
                Return X(c.FirstExpression, t) & " " & op & " " & X(c.SecondExpression, t)
            Case TypeOf e Is BooleanBinaryExpression
                Dim c = DirectCast(e, BooleanBinaryExpression)
                Return "(" & B(c.FirstExpression) & If(c.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ") & B(c.SecondExpression) & ")"
            Case TypeOf e Is BooleanNotExpression
                Return "NOT (" & B(DirectCast(e, BooleanNotExpression).Expression) & ")"
            Case TypeOf e Is BooleanParenthesisExpression
                Return "(" & B(DirectCast(e, BooleanParenthesisExpression).Expression) & ")"
            Case TypeOf e Is BooleanIsNullExpression
                Dim c = DirectCast(e, BooleanIsNullExpression)
                Return X(c.Expression, t) & If(c.IsNot, " IS NOT NULL", " IS NULL")
            Case TypeOf e Is InPredicate
                Dim c = DirectCast(e, InPredicate)
                Dim lista = If(c.Subquery IsNot Nothing, Consulta(c.Subquery.QueryExpression, New List(Of String), New List(Of Tipo), Nothing),
                               String.Join(", ", c.Values.Select(Function(v) X(v, t))))
                Return X(c.Expression, t) & If(c.NotDefined, " NOT IN (", " IN (") & lista & ")"
            Case TypeOf e Is LikePredicate
                Dim c = DirectCast(e, LikePredicate)
                Return X(c.FirstExpression, t) & If(c.NotDefined, " NOT LIKE ", " LIKE ") & X(c.SecondExpression, t)
            Case TypeOf e Is ExistsPredicate
                Return "EXISTS (" & Consulta(DirectCast(e, ExistsPredicate).Subquery.QueryExpression, New List(Of String), New List(Of Tipo), Nothing) & ")"
        End Select
        Throw New ErrorSql(40000, "Condition not supported by the stand-in: " & e.GetType().Name)
    End Function

    ''' <summary>Translates a query. Names and types of its columns are added to the lists; the
    ''' variables of a SELECT @var = ... go to asignas. The single column of a scalar subquery
    ''' that is not an aggregate goes through unico.</summary>
    Private Function Consulta(q As QueryExpression, nombres As List(Of String), tipos As List(Of Tipo), asignas As List(Of String), Optional escalar As Boolean = False) As String
        If TypeOf q Is QueryParenthesisExpression Then Return Consulta(DirectCast(q, QueryParenthesisExpression).QueryExpression, nombres, tipos, asignas, escalar)
        Dim qs = TryCast(q, QuerySpecification)
        If qs Is Nothing Then Throw New ErrorSql(40000, "Query not supported by the stand-in: " & q.GetType().Name)
        Dim ambito As New List(Of KeyValuePair(Of String, String))
        ambitos.Add(ambito)
        Dim previos = agregados
        Try
            Dim desde = ""
            If qs.FromClause IsNot Nothing Then desde = " FROM " & String.Join(", ", qs.FromClause.TableReferences.Select(Function(r) Tabla(r, ambito)))
            Dim cols As New List(Of String)
            For Each el In qs.SelectElements
                Dim t As Tipo = Nothing
                Select Case True
                    Case TypeOf el Is SelectScalarExpression
                        Dim se = DirectCast(el, SelectScalarExpression)
                        Dim sql = X(se.Expression, t)
                        ' With GROUP BY, unico is skipped, so a subquery that gives several groups
                        ' yields SQLite's first row here, where SQL Server raises error 512.
                        If escalar AndAlso agregados = previos AndAlso qs.GroupByClause Is Nothing AndAlso qs.SelectElements.Count = 1 Then sql = "unico(" & sql & ")"
                        Dim col = TryCast(se.Expression, ColumnReferenceExpression)
                        nombres.Add(If(se.ColumnName IsNot Nothing, se.ColumnName.Value, If(col IsNot Nothing, col.MultiPartIdentifier.Identifiers.Last().Value, "")))
                        tipos.Add(t)
                        cols.Add(sql & If(se.ColumnName IsNot Nothing, " AS [" & se.ColumnName.Value & "]", ""))
                    Case TypeOf el Is SelectSetVariable
                        Dim sv = DirectCast(el, SelectSetVariable)
                        Buscar(sv.Variable.Name)
                        cols.Add(X(sv.Expression, t))
                        asignas.Add(sv.Variable.Name)
                    Case TypeOf el Is SelectStarExpression
                        Dim calif = DirectCast(el, SelectStarExpression).Qualifier
                        For Each par In ambito
                            If calif IsNot Nothing AndAlso Not String.Equals(calif.Identifiers.Last().Value, par.Key, StringComparison.OrdinalIgnoreCase) Then Continue For
                            For Each c In Columnas(par.Value)
                                cols.Add("[" & par.Key & "].[" & c.Key & "]")
                                nombres.Add(c.Key)
                                tipos.Add(c.Value)
                            Next
                        Next
                End Select
            Next
            Dim sb As New StringBuilder("SELECT " & If(qs.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "") & String.Join(", ", cols) & desde)
            Dim tt As Tipo = Nothing
            If qs.WhereClause IsNot Nothing Then sb.Append(" WHERE " & B(qs.WhereClause.SearchCondition))
            If qs.GroupByClause IsNot Nothing Then sb.Append(" GROUP BY " & String.Join(", ", qs.GroupByClause.GroupingSpecifications.Select(Function(g) X(DirectCast(g, ExpressionGroupingSpecification).Expression, tt))))
            If qs.HavingClause IsNot Nothing Then sb.Append(" HAVING " & B(qs.HavingClause.SearchCondition))
            If qs.OrderByClause IsNot Nothing Then sb.Append(" ORDER BY " & String.Join(", ", qs.OrderByClause.OrderByElements.Select(Function(o) X(o.Expression, tt) & If(o.SortOrder = SortOrder.Descending, " DESC", ""))))
            If qs.TopRowFilter IsNot Nothing Then sb.Append(" LIMIT " & X(qs.TopRowFilter.Expression, tt))
            Return sb.ToString()
        Finally
            agregados = previos
            ambitos.Remove(ambito)
        End Try
    End Function

    Private Function Tabla(r As TableReference, ambito As List(Of KeyValuePair(Of String, String))) As String
        If TypeOf r Is NamedTableReference Then
            Dim n = DirectCast(r, NamedTableReference)
            Dim nombre = n.SchemaObject.BaseIdentifier.Value
            Columnas(nombre)
            ambito.Add(New KeyValuePair(Of String, String)(If(n.Alias IsNot Nothing, n.Alias.Value, nombre), nombre))
            Return "[" & nombre & "]" & If(n.Alias IsNot Nothing, " AS [" & n.Alias.Value & "]", "")
        End If
        Dim j = TryCast(r, QualifiedJoin)
        If j Is Nothing Then Throw New ErrorSql(40000, "Table source not supported by the stand-in: " & r.GetType().Name)
        Dim izquierda = Tabla(j.FirstTableReference, ambito)
        Dim derecha = Tabla(j.SecondTableReference, ambito)
        Dim union = {" INNER JOIN ", " LEFT OUTER JOIN ", " RIGHT OUTER JOIN ", " FULL OUTER JOIN "}(Array.IndexOf({QualifiedJoinType.Inner, QualifiedJoinType.LeftOuter, QualifiedJoinType.RightOuter, QualifiedJoinType.FullOuter}, j.QualifiedJoinType))
        Return izquierda & union & derecha & " ON " & B(j.SearchCondition)
    End Function

    ''' <summary>The type of a column, looked up in the tables of the query and of the queries around it.
    ''' An output alias, as in ORDER BY, has no table and its type is not needed.</summary>
    Private Function TipoReferencia(ids As IList(Of Identifier)) As Tipo
        Dim columna = ids.Last().Value
        Dim calif = If(ids.Count > 1, ids(ids.Count - 2).Value, Nothing)
        For i = ambitos.Count - 1 To 0 Step -1
            For Each par In ambitos(i)
                If calif IsNot Nothing AndAlso Not String.Equals(par.Key, calif, StringComparison.OrdinalIgnoreCase) Then Continue For
                For Each c In Columnas(par.Value)
                    If String.Equals(c.Key, columna, StringComparison.OrdinalIgnoreCase) Then Return c.Value
                Next
            Next
        Next
        Return New Tipo("?"c)
    End Function

    Private Function Buscar(nombre As String) As Variable
        If Not vars.ContainsKey(nombre) Then Throw New ErrorSql(137, "Must declare the scalar variable """ & nombre & """.")
        Return vars(nombre)
    End Function

    Private Function Evaluar(e As ScalarExpression) As Object
        Dim t As Tipo = Nothing
        Return Leer("SELECT " & X(e, t))(0)(0)
    End Function

    Private Function Verdad(e As BooleanExpression) As Boolean
        Return CLng(Leer("SELECT CASE WHEN " & B(e) & " THEN 1 ELSE 0 END")(0)(0)) = 1
    End Function

    ' ---- SQLite ----

    Private Function Comando(sql As String) As SqliteCommand
        Dim cmd = db.CreateCommand()
        cmd.CommandText = sql
        For Each v In vars
            cmd.Parameters.AddWithValue(v.Key.ToUpperInvariant(), If(v.Value.Valor, DBNull.Value))
        Next
        ultimoError = Nothing
        Return cmd
    End Function

    Private Function Sqlite(sql As String) As Long
        Using cmd = Comando(sql)
            Try
                Return cmd.ExecuteNonQuery()
            Catch ex As SqliteException
                Throw Traducir(ex)
            End Try
        End Using
    End Function

    Private Function Leer(sql As String) As List(Of Object())
        Dim filas As New List(Of Object())
        Using cmd = Comando(sql)
            Try
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim f(r.FieldCount - 1) As Object
                        r.GetValues(f)
                        filas.Add(f)
                    End While
                End Using
            Catch ex As SqliteException
                Throw Traducir(ex)
            End Try
        End Using
        Return filas
    End Function

    Private Function Traducir(ex As SqliteException) As ErrorSql
        If ultimoError IsNot Nothing Then Return ultimoError
        Dim m = Regex.Match(ex.Message, "no such (table|column): ([^'.]+)")
        If m.Success AndAlso m.Groups(1).Value = "table" Then Return New ErrorSql(208, "Invalid object name '" & m.Groups(2).Value & "'.")
        If m.Success Then Return New ErrorSql(207, "Invalid column name '" & m.Groups(2).Value & "'.")
        Return New ErrorSql(50000, ex.Message)
    End Function

    ' ---- conversions, as SQL Server makes them ----

    Private Function Falla(numero As Integer, mensaje As String) As ErrorSql
        ultimoError = New ErrorSql(numero, mensaje)
        Return ultimoError
    End Function

    Private Function ANumero(v As Object, escala As Integer) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim d As Decimal
        If TypeOf v Is String Then
            If Not Decimal.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, d) Then Throw Falla(8114, "Error converting data type varchar to numeric.")
        Else
            d = Convert.ToDecimal(v, Inv)
        End If
        d = Math.Round(d, escala, MidpointRounding.AwayFromZero)
        If d = Decimal.Truncate(d) Then Return CLng(d)
        Return CDbl(d)
    End Function

    Private Function AFecha(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return New DateTime(1900, 1, 1).AddDays(CDbl(v)).ToString(FormatoFecha, Inv)
        Dim s = CStr(v).Trim()
        If s = "" Then Return "1900-01-01 00:00:00.000"
        ' ISO and yyyymmdd, or day first as for a Spanish login (month first for an English one), with an
        ' optional time and a. m. / p. m.
        Dim m = Regex.Match(s, "^(?:(?<a>\d{4})-?(?<m>\d{1,2})-?(?<d>\d{1,2})|(?<" & If(MesPrimero, "m", "d") & ">\d{1,2})[/.-](?<" & If(MesPrimero, "d", "m") & ">\d{1,2})[/.-](?<a>\d{4}))" &
                               "(?:[ T]+(?<h>\d{1,2}):(?<n>\d{2})(?::(?<s>\d{2})(?:\.(?<f>\d{1,7}))?)?)?\s*(?:(?<p>[ap])\.?\s*m\.?)?$", RegexOptions.IgnoreCase)
        ' A yyyy-mm-dd text is read as year, month, day whatever the login, unlike SQL Server,
        ' whose datetime reads it as year, day, month under a day-first date format.
        Try
            If Not m.Success Then Throw New FormatException()
            Dim h = If(m.Groups("h").Success, Integer.Parse(m.Groups("h").Value), 0)
            If m.Groups("p").Success Then h = (h Mod 12) + If(m.Groups("p").Value.ToLowerInvariant() = "p", 12, 0)
            Dim f = New DateTime(Integer.Parse(m.Groups("a").Value), Integer.Parse(m.Groups("m").Value), Integer.Parse(m.Groups("d").Value), h,
                                 If(m.Groups("n").Success, Integer.Parse(m.Groups("n").Value), 0), If(m.Groups("s").Success, Integer.Parse(m.Groups("s").Value), 0))
            ' Milliseconds are kept exactly here, unlike SQL Server's datetime, which rounds them
            ' to steps of .000, .003 and .007.
            If m.Groups("f").Success Then f = f.AddMilliseconds(Double.Parse("0." & m.Groups("f").Value, Inv) * 1000)
            Return f.ToString(FormatoFecha, Inv)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentOutOfRangeException
            Throw Falla(241, "Conversion failed when converting date and/or time from character string.")
        End Try
    End Function

    Private Function ATexto(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Return Convert.ToString(v, Inv)
    End Function

    Private Function Estilo103(v As Object) As Object
        Dim f As DateTime
        If TypeOf v Is String AndAlso DateTime.TryParseExact(CStr(v), FormatoFecha, Inv, DateTimeStyles.None, f) Then Return f.ToString("dd/MM/yyyy", Inv)
        Return ATexto(v)
    End Function

    ''' <summary>A value read from SQLite, as the .NET type of its SQL Server type.</summary>
    Private Function Tipificar(v As Object, t As Tipo) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Select Case t.Clase
            Case "N"c : Return Convert.ToDecimal(ANumero(v, t.Escala), Inv)
            ' Every integer type comes back as Long here, unlike SQL Server, whose client gets
            ' Int32 for int, Int16 for smallint, Byte for tinyint and Boolean for bit.
            Case "I"c : Return CLng(ANumero(v, 0))
            Case "F"c : Return Convert.ToDouble(v, Inv)
            Case "D"c : Return DateTime.ParseExact(CStr(AFecha(v)), FormatoFecha, Inv)
            Case "S"c : Return ATexto(v)
        End Select
        Return v
    End Function
End Class
