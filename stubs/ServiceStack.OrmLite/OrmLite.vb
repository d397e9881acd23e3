' Stand-in for ServiceStack.OrmLite, which the registry here does not serve: the members that DL54
' calls, over MySqlConnector, with row mapping handed to Dapper. Table = class name, column =
' property name, Id the auto-increment key.
Imports System.Collections
Imports System.Globalization
Imports System.Reflection
Imports MySqlConnector

Public Class OrmLiteConnectionFactory
    Private ReadOnly _connectionString As String

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function OpenDbConnection() As IDbConnection
        ' This always opens a MySqlConnector connection. With only a connection string, real
        ' OrmLite's factory would use its configured dialect provider to choose the connection
        ' type.
        Dim c As New MySqlConnection(_connectionString)
        c.Open()
        Return c
    End Function
End Class

''' <summary>Markers for predicates; only their translation to SQL is meaningful.</summary>
Public Class Sql
    ''' <summary>
    ''' Real OrmLite's Sql.In, run outside an expression, compares the value with the list in
    ''' memory. This stub throws instead.
    ''' </summary>
    Public Shared Function [In](Of T)(value As T, values As Object) As Boolean
        Throw New NotSupportedException("Sql.In is only meaningful inside a predicate.")
    End Function

    ''' <summary>
    ''' Real OrmLite's Sql.Max returns its argument when run outside an expression. This stub throws
    ''' instead.
    ''' </summary>
    Public Shared Function Max(Of T)(value As T) As T
        Throw New NotSupportedException("Sql.Max is only meaningful inside a field expression.")
    End Function
End Class

''' <summary>Turns a lambda into SQL text, with values as parameters or, when inline, as escaped literals.</summary>
Friend Class SqlWriter
    Public ReadOnly Parameters As New Dictionary(Of String, Object)
    Private ReadOnly _inline As Boolean

    Public Sub New(Optional inline As Boolean = False)
        _inline = inline
    End Sub

    Public Function Condition(e As Expression) As String
        e = StripConvert(e)
        If e.Type = GetType(Boolean) AndAlso IsColumn(e) Then Return $"({Column(e)} = 1)"
        Return Write(e)
    End Function

    Public Function Write(e As Expression) As String
        e = StripConvert(e)
        Select Case e.NodeType
            Case ExpressionType.AndAlso, ExpressionType.And
                Dim b = DirectCast(e, BinaryExpression)
                Return $"({Condition(b.Left)} AND {Condition(b.Right)})"
            Case ExpressionType.OrElse, ExpressionType.Or
                Dim b = DirectCast(e, BinaryExpression)
                Return $"({Condition(b.Left)} OR {Condition(b.Right)})"
            Case ExpressionType.Not
                Return $"(NOT {Condition(DirectCast(e, UnaryExpression).Operand)})"
            Case ExpressionType.Equal, ExpressionType.NotEqual, ExpressionType.LessThan,
                 ExpressionType.LessThanOrEqual, ExpressionType.GreaterThan, ExpressionType.GreaterThanOrEqual
                Return Comparison(DirectCast(e, BinaryExpression))
            Case ExpressionType.MemberAccess
                If IsColumn(e) Then Return Column(e)
            Case ExpressionType.Call
                Dim c = DirectCast(e, MethodCallExpression)
                If c.Method.DeclaringType Is GetType(Sql) Then
                    If c.Method.Name = "Max" Then Return $"MAX({Write(c.Arguments(0))})"
                    Return InList(c.Arguments(0), Evaluate(c.Arguments(1)))
                End If
        End Select
        Return Value(Evaluate(e))
    End Function

    Private Function Comparison(b As BinaryExpression) As String
        Dim left = StripConvert(b.Left)
        Dim right = StripConvert(b.Right)
        ' Visual Basic compares strings through CompareString(a, b, textCompare) = 0.
        Dim c = TryCast(left, MethodCallExpression)
        If c IsNot Nothing AndAlso c.Method.Name = "CompareString" Then
            left = StripConvert(c.Arguments(0))
            right = StripConvert(c.Arguments(1))
        End If
        Dim op As String
        Select Case b.NodeType
            Case ExpressionType.Equal : op = "="
            Case ExpressionType.NotEqual : op = "<>"
            Case ExpressionType.LessThan : op = "<"
            Case ExpressionType.LessThanOrEqual : op = "<="
            Case ExpressionType.GreaterThan : op = ">"
            Case Else : op = ">="
        End Select
        Dim r = Write(right)
        If r = "NULL" Then Return $"({Write(left)} IS {If(op = "=", "", "NOT ")}NULL)"
        Return $"({Write(left)} {op} {r})"
    End Function

    Private Function InList(column As Expression, values As Object) As String
        If values Is Nothing OrElse TypeOf values Is String OrElse Not TypeOf values Is IEnumerable Then
            Return $"({Write(column)} = {Value(values)})"
        End If
        Dim items = DirectCast(values, IEnumerable).Cast(Of Object).Select(Function(v) Value(v)).ToList
        If items.Count = 0 Then Return "(1 = 0)"
        Return $"({Write(column)} IN ({String.Join(", ", items)}))"
    End Function

    Public Function Value(v As Object) As String
        If v Is Nothing Then Return "NULL"
        If Not _inline Then
            Dim name = "@p" & Parameters.Count
            Parameters(name) = v
            Return name
        End If
        Select Case True
            Case TypeOf v Is Boolean : Return If(CBool(v), "1", "0")
            Case TypeOf v Is String : Return "'" & CStr(v).Replace("\", "\\").Replace("'", "''") & "'"
            Case TypeOf v Is DateTime : Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            Case TypeOf v Is IFormattable : Return DirectCast(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Case Else : Return Value(v.ToString())
        End Select
    End Function

    Private Shared Function StripConvert(e As Expression) As Expression
        While e.NodeType = ExpressionType.Convert OrElse e.NodeType = ExpressionType.ConvertChecked
            e = DirectCast(e, UnaryExpression).Operand
        End While
        Return e
    End Function

    Private Shared Function IsColumn(e As Expression) As Boolean
        Dim m = TryCast(e, MemberExpression)
        Return m IsNot Nothing AndAlso TypeOf m.Expression Is ParameterExpression
    End Function

    Public Shared Function Column(e As Expression) As String
        Return $"`{DirectCast(StripConvert(e), MemberExpression).Member.Name}`"
    End Function

    Private Shared Function Evaluate(e As Expression) As Object
        Return Expression.Lambda(e).Compile().DynamicInvoke()
    End Function

    ''' <summary>The columns that a field selector names: one member, or the members of New With {...}.</summary>
    Public Function Fields(body As Expression) As List(Of String)
        body = StripConvert(body)
        Dim n = TryCast(body, NewExpression)
        If n Is Nothing Then Return New List(Of String) From {Write(body)}
        Return n.Arguments.Select(Function(a) Write(a)).ToList
    End Function
End Class

Public Class SqlExpressionVisitor(Of T)
    Private _select As String = "*"
    Private _where As String

    Public Function SelectDistinct(Of TKey)(fields As Expression(Of Func(Of T, TKey))) As SqlExpressionVisitor(Of T)
        _select = "DISTINCT " & String.Join(", ", New SqlWriter(True).Fields(fields.Body))
        Return Me
    End Function

    Public Function Where(predicate As Expression(Of Func(Of T, Boolean))) As SqlExpressionVisitor(Of T)
        _where = New SqlWriter(True).Condition(predicate.Body)
        Return Me
    End Function

    Public Function ToSelectStatement() As String
        Return $"SELECT {_select} FROM `{GetType(T).Name}`" & If(_where Is Nothing, "", " WHERE " & _where)
    End Function
End Class

Public Module OrmLiteExtensions

    Private Function Columns(Of T)() As List(Of PropertyInfo)
        Return GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.CanWrite).ToList
    End Function

    Private Function Filter(Of T)(predicate As Expression(Of Func(Of T, Boolean)), w As SqlWriter) As String
        Return $"FROM `{GetType(T).Name}` WHERE {w.Condition(predicate.Body)}"
    End Function

    <Extension>
    Public Function CreateExpression(Of T)(db As IDbConnection) As SqlExpressionVisitor(Of T)
        Return New SqlExpressionVisitor(Of T)
    End Function

    <Extension>
    Public Function GetScalar(Of T, TKey)(db As IDbConnection, field As Expression(Of Func(Of T, TKey)), predicate As Expression(Of Func(Of T, Boolean))) As TKey
        Dim w As New SqlWriter
        Dim sqlText = $"SELECT {w.Fields(field.Body)(0)} {Filter(predicate, w)} LIMIT 1"
        Dim r = db.ExecuteScalar(sqlText, New DynamicParameters(w.Parameters))
        If r Is Nothing OrElse TypeOf r Is DBNull Then Return Nothing
        Return CType(Convert.ChangeType(r, GetType(TKey), CultureInfo.InvariantCulture), TKey)
    End Function

    <Extension>
    Public Function [Select](Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As List(Of T)
        Dim w As New SqlWriter
        Return db.Query(Of T)($"SELECT * {Filter(predicate, w)}", New DynamicParameters(w.Parameters)).ToList
    End Function

    <Extension>
    Public Function Exists(Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As Boolean
        Dim w As New SqlWriter
        Return db.ExecuteScalar($"SELECT 1 {Filter(predicate, w)} LIMIT 1", New DynamicParameters(w.Parameters)) IsNot Nothing
    End Function

    ''' <summary>Inserts the row when its Id is 0 and sets the new Id on it; else updates every column by Id.</summary>
    <Extension>
    Public Sub Save(Of T)(db As IDbConnection, row As T, Optional transaction As IDbTransaction = Nothing)
        ' Real OrmLite's Save returns a Boolean that tells whether it inserted, and it takes no
        ' transaction argument. This stub returns nothing and takes the transaction directly.
        Dim idProp = GetType(T).GetProperty("Id")
        Dim cols = Columns(Of T)().Where(Function(p) p.Name <> "Id").ToList
        Dim values = New DynamicParameters()
        For Each p In cols
            values.Add(p.Name, p.GetValue(row))
        Next
        If CInt(idProp.GetValue(row)) = 0 Then
            Dim sqlText = $"INSERT INTO `{GetType(T).Name}` ({String.Join(", ", cols.Select(Function(p) $"`{p.Name}`"))}) VALUES ({String.Join(", ", cols.Select(Function(p) "@" & p.Name))}); SELECT LAST_INSERT_ID();"
            idProp.SetValue(row, Convert.ToInt32(db.ExecuteScalar(sqlText, values, transaction)))
        Else
            values.Add("Id", idProp.GetValue(row))
            db.Execute($"UPDATE `{GetType(T).Name}` SET {String.Join(", ", cols.Select(Function(p) $"`{p.Name}` = @{p.Name}"))} WHERE `Id` = @Id", values, transaction)
        End If
    End Sub

    <Extension>
    Public Function SqlList(Of T)(db As IDbConnection, sqlText As String) As List(Of T)
        Return db.Query(Of T)(sqlText).ToList
    End Function

    ''' <summary>First column the key, the list of the second column's values the value.</summary>
    <Extension>
    Public Function Lookup(Of K, V)(db As IDbConnection, sqlText As String) As Dictionary(Of K, List(Of V))
        Dim r As New Dictionary(Of K, List(Of V))
        For Each pair In Pairs(Of K, V)(db, sqlText)
            If Not r.ContainsKey(pair.Key) Then r(pair.Key) = New List(Of V)
            r(pair.Key).Add(pair.Value)
        Next
        Return r
    End Function

    <Extension>
    Public Function Dictionary(Of K, V)(db As IDbConnection, sqlText As String) As Dictionary(Of K, V)
        Dim r As New Dictionary(Of K, V)
        For Each pair In Pairs(Of K, V)(db, sqlText)
            r(pair.Key) = pair.Value
        Next
        Return r
    End Function

    Private Iterator Function Pairs(Of K, V)(db As IDbConnection, sqlText As String) As IEnumerable(Of KeyValuePair(Of K, V))
        Using reader = db.ExecuteReader(sqlText)
            While reader.Read()
                Yield New KeyValuePair(Of K, V)(CType(Convert.ChangeType(reader(0), GetType(K), CultureInfo.InvariantCulture), K),
                                                CType(Convert.ChangeType(reader(1), GetType(V), CultureInfo.InvariantCulture), V))
            End While
        End Using
    End Function

    <Extension>
    Public Function GetByIds(Of T)(db As IDbConnection, ids As IEnumerable) As List(Of T)
        Dim w As New SqlWriter
        Return db.Query(Of T)($"SELECT * FROM `{GetType(T).Name}` WHERE `Id` IN ({String.Join(", ", ids.Cast(Of Object).Select(Function(id) w.Value(id)).DefaultIfEmpty("NULL"))})",
                              New DynamicParameters(w.Parameters)).ToList
    End Function

    ''' <summary>Sets only the members named in fields (New With {x.A, x.B}) to their values in obj, on the rows that match.</summary>
    <Extension>
    Public Function UpdateOnly(Of T)(db As IDbConnection, obj As T, fields As Expression(Of Func(Of T, Object)), where As Expression(Of Func(Of T, Boolean))) As Integer
        Dim w As New SqlWriter
        Dim sets = w.Fields(fields.Body).Select(Function(c) $"{c} = {w.Value(GetType(T).GetProperty(c.Trim("`"c)).GetValue(obj))}").ToList
        Return db.Execute($"UPDATE `{GetType(T).Name}` SET {String.Join(", ", sets)} WHERE {w.Condition(where.Body)}", New DynamicParameters(w.Parameters))
    End Function

    <Extension>
    Public Function Delete(Of T)(db As IDbConnection, predicate As Expression(Of Func(Of T, Boolean))) As Integer
        Dim w As New SqlWriter
        Return db.Execute($"DELETE {Filter(predicate, w)}", New DynamicParameters(w.Parameters))
    End Function

    <Extension>
    Public Function DeleteByIdParam(Of T)(db As IDbConnection, id As Object) As Integer
        Return db.Execute($"DELETE FROM `{GetType(T).Name}` WHERE `Id` = @Id", New With {.Id = id})
    End Function

End Module
