' Stand-in for the Microsoft Jet 4.0 OLE DB provider as the project reaches it through System.Data.OleDb.
' Mono's System.Data.OleDb throws NotImplementedException from every member (its finalizer too), so this file
' declares the OleDb types and members the project calls, in the project's own source (VB prefers them over
' System.Data's), and hands the work on to SQLite through Mono.Data.Sqlite. None of Mono's OleDb types is made.
'
' A Jet file (.mdb, .DTA, .Dat) is an SQLite file under the same name. "Data Source" has \ turned into /;
' passwords, User ID and "Jet OLEDB:System Database" are ignored; a missing file throws OleDbException.
'
' Declared column types in the SQLite files (first word of the type, any case; a size such as TEXT(50) is
' ignored) and what a read gives back, as Jet would:
'   LONG, INT, INTEGER4, COUNTER                 -> Int32  (COUNTER in a script does not number itself)
'   INTEGER PRIMARY KEY AUTOINCREMENT            -> Int32  (write this for a Jet AutoNumber / COUNTER column)
'   INTEGER, SHORT, SMALLINT, INTEGER2           -> Int16  (INTEGER is Access's 2-byte "Integer" here)
'   BYTE, TINYINT, INTEGER1                      -> Byte
'   YESNO, BIT, BOOLEAN, LOGICAL, LOGICAL1       -> Boolean (store 1/0: -1 reads True too, but SQL's True is 1)
'   CURRENCY, MONEY, DECIMAL, NUMERIC            -> Decimal
'   DOUBLE, FLOAT, FLOAT8, NUMBER, IEEEDOUBLE    -> Double
'   SINGLE, REAL, FLOAT4, IEEESINGLE             -> Single
'   DATETIME, DATE, TIME, TIMESTAMP              -> DateTime (store text 'yyyy-MM-dd HH:mm:ss' or 'yyyy-MM-dd')
'   TEXT(n), VARCHAR(n), CHAR(n), LONGTEXT       -> String  (not MEMO: SQLite gives MEMO numeric affinity, so
'                                                           '007' would come back as '7'; use LONGTEXT)
'   no declared type (an expression)             -> by value: integer Int32 (Int64 if too big), real Double,
'                                                   text String
' SQL: [names], "text" literals (dates among them are stored as 'yyyy-MM-dd HH:mm:ss'), True/False (1/0),
' TOP n (LIMIT n), ? and @name markers (bound by position; Boolean goes in as 1/0, Date as that ISO text,
' Decimal as a real), CInt(); SQLite itself takes IIF, Trim and Jet's
' (A INNER JOIN B ON ..) INNER JOIN C joins. CREATE TABLE / ALTER TABLE [T] ( col type, ... ): COUNTER and
' AUTOINCREMENT become INTEGER PRIMARY KEY AUTOINCREMENT, MEMO becomes LONGTEXT, and ALTER runs one
' ALTER TABLE .. ADD COLUMN per column.

Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbException
        Inherits System.Runtime.InteropServices.ExternalException
        Friend Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class OleDbConnection
        Private m_Sqlite As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(JetCInt))
        End Sub

        Public Property ConnectionString As String = ""

        Public ReadOnly Property DataSource As String
            Get
                For Each part As String In ConnectionString.Split(";"c)
                    Dim eq As Integer = part.IndexOf("="c)
                    If eq > 0 AndAlso part.Substring(0, eq).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then Return part.Substring(eq + 1).Trim()
                Next
                Return ""
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(m_Sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                Return m_Sqlite
            End Get
        End Property

        Public Sub Open()
            Close()
            Dim path As String = DataSource.Replace("\"c, "/"c)
            If Not File.Exists(path) Then Throw New OleDbException("Could not find file '" & DataSource & "'.", Nothing)
            Try
                Dim conn As New SqliteConnection("Data Source=" & path & ";FailIfMissing=True")
                conn.Open()
                m_Sqlite = conn
            Catch ex As Exception
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

        Public Sub Close()
            If m_Sqlite IsNot Nothing Then m_Sqlite.Dispose()
            m_Sqlite = Nothing
        End Sub

        Public Sub Dispose()
            Close()
        End Sub

        Public Shared Sub ReleaseObjectPool()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)
        ' Jet binds markers by position, so only the order counts.
        Public Sub AddWithValue(parameterName As String, value As Object)
            Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String = ""
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Query())
        End Function

        Public Function ExecuteScalar() As Object
            Dim t As DataTable = Query()
            Return If(t.Rows.Count = 0 OrElse t.Columns.Count = 0, Nothing, t.Rows(0)(0))
        End Function

        Public Sub Dispose()
        End Sub

        Friend Function Query() As DataTable
            Return Run(Function(c)
                           Using r As SqliteDataReader = c.ExecuteReader()
                               Return JetSql.Load(r)
                           End Using
                       End Function)
        End Function

        Private Function Run(Of T)(action As Func(Of SqliteCommand, T)) As T
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The command needs an open connection.")
            End If
            Try
                Using c As SqliteCommand = Connection.Sqlite.CreateCommand()
                    c.CommandText = JetSql.Translate(CommandText)
                    For Each value As Object In Parameters
                        Dim p As SqliteParameter = c.CreateParameter()
                        p.Value = JetSql.ToSqlite(value)
                        c.Parameters.Add(p)
                    Next
                    Return action(c)
                End Using
            Catch ex As Exception
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(dataSet As DataSet) As Integer
            If Not dataSet.Tables.Contains("Table") Then dataSet.Tables.Add("Table")
            Return Fill(dataSet.Tables("Table"))
        End Function

        Public Function Fill(dataTable As DataTable) As Integer
            ' Like DbDataAdapter, a closed connection is opened for the fill and closed again.
            Dim conn As OleDbConnection = SelectCommand.Connection
            Dim wasClosed As Boolean = conn.State = ConnectionState.Closed
            If wasClosed Then conn.Open()
            Try
                Dim result As DataTable = SelectCommand.Query()
                dataTable.Load(result.CreateDataReader())
                Return result.Rows.Count
            Finally
                If wasClosed Then conn.Close()
            End Try
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    ''' <summary>The whole result is read at once (typed as Jet types it), so the connection is free again.</summary>
    Public Class OleDbDataReader
        Inherits DbDataReader
        Private ReadOnly r As DataTableReader

        Friend Sub New(table As DataTable)
            r = table.CreateDataReader()
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return r.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return r.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return r.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return -1
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return r(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return r(name)
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Return r.Read()
        End Function
        Public Overrides Function NextResult() As Boolean
            Return False
        End Function
        Public Overrides Sub Close()
            r.Close()
        End Sub
        Public Overrides Function GetSchemaTable() As DataTable
            Return r.GetSchemaTable()
        End Function
        Public Overrides Function GetName(ordinal As Integer) As String
            Return r.GetName(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return r.GetOrdinal(name)
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return r.GetDataTypeName(ordinal)
        End Function
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return r.GetFieldType(ordinal)
        End Function
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return r.GetValue(ordinal)
        End Function
        Public Overrides Function GetValues(values() As Object) As Integer
            Return r.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return r.IsDBNull(ordinal)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        ' The typed getters convert, so e.g. GetDecimal also reads an expression that SQLite gives as a Double.
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Convert.ToBoolean(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Convert.ToChar(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As DateTime
            Return Convert.ToDateTime(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Convert.ToDouble(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return r.GetGuid(ordinal)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(r.GetValue(ordinal))
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return Convert.ToString(r.GetValue(ordinal), CultureInfo.CurrentCulture)
        End Function
    End Class

    ''' <summary>Jet's CInt for SQL text: rounds half to even.</summary>
    <SqliteFunction(Name:="CInt", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetCInt
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If TypeOf args(0) Is DBNull Then Return DBNull.Value
            Return CLng(Math.Round(Convert.ToDouble(args(0), CultureInfo.InvariantCulture), MidpointRounding.ToEven))
        End Function
    End Class

    ''' <summary>Jet SQL to SQLite SQL, parameter values in, and SQLite values out as Jet types.</summary>
    Friend NotInheritable Class JetSql
        Private Const IsoDate As String = "yyyy-MM-dd HH:mm:ss"
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Function Translate(sql As String) As String
            Dim s As String = Ddl(sql.Trim().TrimEnd(";"c))
            Dim o As New StringBuilder()
            Dim limits As New Dictionary(Of Integer, String)  ' paren depth -> the TOP n of the SELECT at that depth
            Dim depth As Integer = 0, lastWord As String = "", i As Integer = 0
            While i < s.Length
                Dim ch As Char = s(i)
                If ch = "'"c OrElse ch = """"c Then
                    Dim j As Integer = i + 1
                    Dim text As New StringBuilder()
                    While j < s.Length
                        If s(j) = ch Then
                            If j + 1 < s.Length AndAlso s(j + 1) = ch Then j += 1 Else Exit While
                        End If
                        text.Append(s(j))
                        j += 1
                    End While
                    Dim literal As String = text.ToString()
                    If ch = """"c Then literal = DateLiteral(literal)
                    o.Append("'"c).Append(literal.Replace("'", "''")).Append("'"c)
                    i = j + 1
                    lastWord = ""
                ElseIf ch = "["c Then
                    Dim j As Integer = s.IndexOf("]"c, i + 1)
                    While j >= 0 AndAlso j + 1 < s.Length AndAlso s(j + 1) = "]"c
                        j = s.IndexOf("]"c, j + 2)
                    End While
                    If j < 0 Then j = s.Length
                    Dim name As String = s.Substring(i + 1, Math.Min(j, s.Length) - i - 1).Replace("]]", "]")
                    o.Append(""""c).Append(name.Replace("""", """""")).Append(""""c)
                    i = j + 1
                    lastWord = ""
                ElseIf Char.IsLetter(ch) OrElse ch = "_"c OrElse ch = "@"c Then
                    Dim j As Integer = i + 1
                    While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c)
                        j += 1
                    End While
                    Dim word As String = s.Substring(i, j - i)
                    Dim upper As String = word.ToUpperInvariant()
                    Dim top As Match = If(upper = "TOP", Regex.Match(s.Substring(j), "^\s+(\d+)"), Match.Empty)
                    If ch = "@"c Then
                        o.Append("?"c)
                    ElseIf upper = "TOP" AndAlso (lastWord = "SELECT" OrElse lastWord = "DISTINCT") AndAlso top.Success Then
                        limits(depth) = top.Groups(1).Value
                        j += top.Length
                    ElseIf upper = "TRUE" OrElse upper = "FALSE" Then
                        o.Append(If(upper = "TRUE", "1", "0"))
                    Else
                        o.Append(word)
                    End If
                    lastWord = upper
                    i = j
                Else
                    If ch = "("c Then depth += 1
                    If ch = ")"c Then
                        If limits.ContainsKey(depth) Then o.Append(" LIMIT ").Append(limits(depth)) : limits.Remove(depth)
                        depth -= 1
                    End If
                    o.Append(ch)
                    If Not Char.IsWhiteSpace(ch) Then lastWord = ""
                    i += 1
                End If
            End While
            If limits.ContainsKey(depth) Then o.Append(" LIMIT ").Append(limits(depth))
            Return o.ToString()
        End Function

        ''' <summary>A double-quoted Jet literal that is a date (AddData/AmendData write the general date) is
        ''' stored in the ISO form that reads back as DateTime and compares in order.</summary>
        Private Shared Function DateLiteral(text As String) As String
            Dim d As DateTime
            If Regex.IsMatch(text, "^\d{1,4}[/.-]\d{1,2}[/.-]\d{1,4}(\s|$)") AndAlso
               DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d.ToString(IsoDate, Inv)
            Return text
        End Function

        ''' <summary>CREATE TABLE t ( defs ) and ALTER TABLE t ( defs ) / ALTER TABLE t ADD [COLUMN] def.</summary>
        Private Shared Function Ddl(sql As String) As String
            Dim m As Match = Regex.Match(sql, "^(CREATE|ALTER)\s+TABLE\s+(\[[^\]]*\]|""[^""]*""|\S+)\s*(?:\((.*)\)|(ADD\s.*))$",
                                         RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return sql
            Dim defs As New List(Of String)
            If m.Groups(4).Success Then
                defs.Add(m.Groups(4).Value)
            Else
                Dim depth As Integer = 0, start As Integer = 0, body As String = m.Groups(3).Value
                For k As Integer = 0 To body.Length
                    If k = body.Length OrElse (body(k) = ","c AndAlso depth = 0) Then
                        defs.Add(body.Substring(start, k - start)) : start = k + 1
                    ElseIf body(k) = "("c Then
                        depth += 1
                    ElseIf body(k) = ")"c Then
                        depth -= 1
                    End If
                Next
            End If
            Dim head As String = m.Groups(1).Value.ToUpperInvariant() & " TABLE " & m.Groups(2).Value
            Dim cols As List(Of String) = defs.ConvertAll(AddressOf DdlColumn)
            If head.StartsWith("CREATE") Then Return head & " (" & String.Join(", ", cols) & ")"
            Return String.Join("; ", cols.ConvertAll(Function(c) head & " ADD COLUMN " & c))
        End Function

        Private Shared Function DdlColumn(def As String) As String
            Dim m As Match = Regex.Match(def, "^\s*(?:ADD\s+)?(?:COLUMN\s+)?(\[[^\]]*\]|""[^""]*""|\w+)\s+(\w+)(.*)$",
                                         RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success OrElse Regex.IsMatch(def, "^\s*(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN)\b", RegexOptions.IgnoreCase) Then Return def.Trim()
            Dim rest As String = m.Groups(3).Value
            Select Case m.Groups(2).Value.ToUpperInvariant()
                Case "COUNTER", "AUTOINCREMENT"
                    rest = Regex.Replace(rest, "^\s*\(\s*\d+\s*,\s*\d+\s*\)|(CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY", "", RegexOptions.IgnoreCase)
                    Return m.Groups(1).Value & " INTEGER PRIMARY KEY AUTOINCREMENT" & rest
                Case "MEMO"
                    Return m.Groups(1).Value & " LONGTEXT" & rest
            End Select
            Return m.Groups(1).Value & " " & m.Groups(2).Value & rest
        End Function

        Friend Shared Function ToSqlite(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
            If TypeOf value Is DateTime Then Return CDate(value).ToString(IsoDate, Inv)
            If TypeOf value Is Decimal OrElse TypeOf value Is Single Then Return Convert.ToDouble(value, Inv)
            If TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer Then Return Convert.ToInt64(value, Inv)
            If TypeOf value Is Char Then Return value.ToString()
            Return value
        End Function

        ''' <summary>The Jet type for a declared SQLite column type; Nothing when there is none (an expression).</summary>
        Private Shared Function DeclaredType(decl As String, autoIncrement As Boolean) As Type
            Select Case Regex.Match(If(decl, ""), "^\s*(\w*)").Groups(1).Value.ToUpperInvariant()
                Case "" : Return Nothing
                Case "LONG", "INT", "INTEGER4", "COUNTER", "AUTOINCREMENT" : Return GetType(Integer)
                Case "INTEGER" : Return If(autoIncrement, GetType(Integer), GetType(Short))
                Case "SHORT", "SMALLINT", "INTEGER2" : Return GetType(Short)
                Case "BYTE", "TINYINT", "INTEGER1" : Return GetType(Byte)
                Case "YESNO", "BIT", "BOOLEAN", "LOGICAL", "LOGICAL1" : Return GetType(Boolean)
                Case "CURRENCY", "MONEY", "DECIMAL", "NUMERIC" : Return GetType(Decimal)
                Case "DOUBLE", "FLOAT", "FLOAT8", "NUMBER", "IEEEDOUBLE" : Return GetType(Double)
                Case "SINGLE", "REAL", "FLOAT4", "IEEESINGLE" : Return GetType(Single)
                Case "DATETIME", "DATE", "TIME", "TIMESTAMP" : Return GetType(DateTime)
                Case Else : Return GetType(String)
            End Select
        End Function

        ''' <summary>Reads the whole result into a DataTable whose columns carry the Jet types.</summary>
        Friend Shared Function Load(r As SqliteDataReader) As DataTable
            Dim n As Integer = r.FieldCount
            Dim types(n - 1) As Type
            Dim schema As DataTable = Nothing
            For i As Integer = 0 To n - 1
                Dim decl As String = If(r.GetDataTypeName(i), "")
                Dim auto As Boolean = False
                If Regex.IsMatch(decl, "^\s*INTEGER\s*$", RegexOptions.IgnoreCase) Then
                    If schema Is Nothing Then schema = r.GetSchemaTable()
                    auto = Object.Equals(schema.Rows(i)("IsAutoIncrement"), True)
                End If
                types(i) = DeclaredType(decl, auto)
            Next
            Dim rows As New List(Of Object())
            While r.Read()
                Dim row(n - 1) As Object
                For i As Integer = 0 To n - 1
                    row(i) = RawValue(r, i, types(i))
                Next
                rows.Add(row)
            End While
            Dim table As New DataTable()
            For i As Integer = 0 To n - 1
                If types(i) Is Nothing Then types(i) = ValueType(rows, i)
                Dim name As String = r.GetName(i), unique As String = name
                Dim k As Integer = 1
                While table.Columns.Contains(unique)
                    unique = name & k : k += 1
                End While
                table.Columns.Add(unique, types(i))
            Next
            table.BeginLoadData()
            For Each row As Object() In rows
                For i As Integer = 0 To n - 1
                    row(i) = ToJet(row(i), types(i))
                Next
                table.Rows.Add(row)
            Next
            table.EndLoadData()
            table.AcceptChanges()
            Return table
        End Function

        Private Shared Function RawValue(r As SqliteDataReader, i As Integer, type As Type) As Object
            If r.IsDBNull(i) Then Return DBNull.Value
            If type Is GetType(DateTime) Then
                ' Date text is parsed here: Mono.Data.Sqlite only knows ISO text and throws on e.g. 18/12/2026.
                Try
                    Return ParseDate(r.GetString(i))
                Catch ex As InvalidCastException
                End Try
            End If
            Return r.GetValue(i)
        End Function

        Private Shared Function ParseDate(text As String) As DateTime
            Dim d As DateTime
            If DateTime.TryParseExact(text, {IsoDate, "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}, Inv, DateTimeStyles.None, d) Then Return d
            Return DateTime.Parse(text, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>The type of an expression column, from its values: integer, real or text.</summary>
        Private Shared Function ValueType(rows As List(Of Object()), i As Integer) As Type
            Dim numeric() As Type = {GetType(Integer), GetType(Long), GetType(Double)}
            Dim result As Type = Nothing
            For Each row As Object() In rows
                Dim v As Object = row(i)
                If TypeOf v Is DBNull Then Continue For
                Dim t As Type = v.GetType()
                If TypeOf v Is Long Then t = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, GetType(Integer), GetType(Long))
                If result Is Nothing OrElse result Is t Then
                    result = t
                ElseIf Array.IndexOf(numeric, result) >= 0 AndAlso Array.IndexOf(numeric, t) >= 0 Then
                    result = numeric(Math.Max(Array.IndexOf(numeric, result), Array.IndexOf(numeric, t)))
                Else
                    result = GetType(String)
                End If
            Next
            Return If(result, GetType(String))
        End Function

        Private Shared Function ToJet(v As Object, type As Type) As Object
            If TypeOf v Is DBNull OrElse v.GetType() Is type Then Return v
            If type Is GetType(DateTime) AndAlso TypeOf v Is String Then Return ParseDate(CStr(v))
            If type Is GetType(Boolean) AndAlso Not TypeOf v Is String Then Return Convert.ToDouble(v, Inv) <> 0
            Return Convert.ChangeType(v, type, Inv)
        End Function
    End Class

End Namespace
