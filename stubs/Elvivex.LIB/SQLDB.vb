' Stand-in for the external library's SQL access (SQLDB). The service sends SQL Server SQL; this
' runs it on SQLite (Mono.Data.Sqlite) through a small dialect shim that knows only the constructs
' the service's SQL and the shipped procedures use:
'   - a batch of statements split on ";" (and "--" comments dropped);
'   - DECLARE @v type / SET @v = expression (evaluated by SQLite; datetime variables hold
'     'yyyy-MM-dd HH:mm:ss' text, as the tables store dates); variables are bound as parameters;
'   - SET NOCOUNT ON|OFF (ignored), SET DATEFORMAT mdy|dmy (order of day and month in date text);
'   - SELECT TOP n ... (becomes LIMIT n), "dbo." prefixes (dropped);
'   - DATEADD(unit, n, d), DATEDIFF(unit, a, b) for second/minute/hour/day,
'     CONVERT(DATETIME, x[, style]) and CAST(x AS DATETIME);
'   - a bare procedure call "name arg, arg": the procedure's parameters and body (SQL Server SQL)
'     are stored in the database's StoredProcedures table and run as a batch.
' Each SELECT gives one DataTable ("Table", "Table1", ...) of the returned DataSet.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class SQLDB

    ''' <summary>Connection string used when a call passes none.</summary>
    Public Shared glbConnectionString As String = Nothing

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(ToDateTimeFunction))
    End Sub

    ''' <summary>Runs the batch; Nothing on failure, with the error written to standard error.</summary>
    Public Shared Function VIExecuteDatesetE(sql As String, connectionString As String, timeout As Integer) As DataSet
        Try
            Return Execute(sql, connectionString, timeout)
        Catch ex As Exception
            Console.Error.WriteLine("SQLDB: " & ex.Message & " in: " & sql)
            Return Nothing
        End Try
    End Function

    ''' <summary>Runs the batch; Nothing on failure.</summary>
    Public Shared Function VIExecuteDateset(sql As String, connectionString As String, timeout As Integer) As DataSet
        Try
            Return Execute(sql, connectionString, timeout)
        Catch
            Return Nothing
        End Try
    End Function

    Private Class Variable
        Public Type As String
        Public Value As Object = DBNull.Value
    End Class

    ''' <summary>State of one batch: its connection, variables, date order and results.</summary>
    Private Class Batch
        Public Connection As SqliteConnection
        Public Timeout As Integer
        Public Vars As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
        Public DateFormat As String = "mdy"
        Public Result As New DataSet()
    End Class

    Private Shared Function Execute(sql As String, connectionString As String, timeout As Integer) As DataSet
        Using conn As New SqliteConnection(If(String.IsNullOrEmpty(connectionString), glbConnectionString, connectionString))
            conn.Open()
            Dim b As New Batch With {.Connection = conn, .Timeout = timeout}
            RunBatch(b, sql)
            Return b.Result
        End Using
    End Function

    Private Shared ReadOnly Keywords As String() = {"SELECT", "SET", "DECLARE", "WITH"}

    Private Shared Sub RunBatch(b As Batch, sql As String)
        Dim statements = SplitTopLevel(StripComments(sql), ";"c).Where(Function(x) x.Trim() <> "").ToList()
        Dim first = Regex.Match(sql.TrimStart(), "^\w+").Value
        If statements.Count = 1 AndAlso first <> "" AndAlso Array.IndexOf(Keywords, first.ToUpperInvariant()) < 0 Then
            RunProcedure(b, statements(0).Trim())
            Return
        End If
        For Each st In statements
            RunStatement(b, st.Trim())
        Next
    End Sub

    ''' <summary>"name arg1, arg2": declares the stored parameters, sets them to the arguments, runs the body.</summary>
    Private Shared Sub RunProcedure(b As Batch, callText As String)
        Dim m = Regex.Match(callText, "^(\w+)\s*(.*)$", RegexOptions.Singleline)
        Dim parameters As String = Nothing, body As String = Nothing
        Using cmd As New SqliteCommand("SELECT Parameters, Body FROM StoredProcedures WHERE Name = @name", b.Connection)
            cmd.Parameters.AddWithValue("@name", m.Groups(1).Value)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("Could not find stored procedure '" & m.Groups(1).Value & "'.")
                parameters = r.GetString(0)
                body = r.GetString(1)
            End Using
        End Using
        Dim args = If(m.Groups(2).Value.Trim() = "", New List(Of String), SplitTopLevel(m.Groups(2).Value, ","c))
        Dim prolog As New StringBuilder()
        Dim i = 0
        For Each p In SplitTopLevel(parameters, ","c)
            If p.Trim() = "" Then Continue For
            Dim decl = p.Trim().Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            prolog.AppendFormat("DECLARE {0} {1};", decl(0), decl(1)).AppendLine()
            If i < args.Count Then prolog.AppendFormat("SET {0} = {1};", decl(0), args(i).Trim()).AppendLine()
            i += 1
        Next
        For Each st In SplitTopLevel(StripComments(prolog.ToString() & body), ";"c)
            RunStatement(b, st.Trim())
        Next
    End Sub

    Private Shared Sub RunStatement(b As Batch, st As String)
        If st = "" Then Return
        Dim m = Regex.Match(st, "^DECLARE\s+(@\w+)\s+(?:AS\s+)?(\w+)", RegexOptions.IgnoreCase)
        If m.Success Then
            b.Vars(m.Groups(1).Value) = New Variable With {.Type = m.Groups(2).Value.ToLowerInvariant()}
            Return
        End If
        If Regex.IsMatch(st, "^SET\s+NOCOUNT\s+(ON|OFF)$", RegexOptions.IgnoreCase) Then Return
        m = Regex.Match(st, "^SET\s+DATEFORMAT\s+(\w+)$", RegexOptions.IgnoreCase)
        If m.Success Then
            b.DateFormat = m.Groups(1).Value.ToLowerInvariant()
            Return
        End If
        m = Regex.Match(st, "^SET\s+(@\w+)\s*=\s*(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            Dim v As Variable = Nothing
            If Not b.Vars.TryGetValue(m.Groups(1).Value, v) Then Throw New InvalidOperationException("Must declare the scalar variable """ & m.Groups(1).Value & """.")
            Dim value As Object
            Using cmd = NewCommand(b, "SELECT " & Translate(b, m.Groups(2).Value))
                value = cmd.ExecuteScalar()
            End Using
            If value Is Nothing Then value = DBNull.Value
            If v.Type.StartsWith("date") OrElse v.Type = "smalldatetime" Then value = ToDbDate(value, b.DateFormat)
            v.Value = value
            Return
        End If
        Using cmd = NewCommand(b, Translate(b, st))
            Dim table As New DataTable(If(b.Result.Tables.Count = 0, "Table", "Table" & b.Result.Tables.Count))
            Using adapter As New SqliteDataAdapter(cmd)
                adapter.Fill(table)
            End Using
            If table.Columns.Count > 0 Then b.Result.Tables.Add(table)
        End Using
    End Sub

    ''' <summary>A command on the batch's connection with every variable the text names bound as a parameter.</summary>
    Private Shared Function NewCommand(b As Batch, text As String) As SqliteCommand
        Dim cmd As New SqliteCommand(text, b.Connection)
        If b.Timeout > 0 Then cmd.CommandTimeout = b.Timeout
        For Each name In Regex.Matches(RemoveStrings(text), "@\w+").Cast(Of Match)().Select(Function(x) x.Value).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim v As Variable = Nothing
            If Not b.Vars.TryGetValue(name, v) Then Throw New InvalidOperationException("Must declare the scalar variable """ & name & """.")
            cmd.Parameters.AddWithValue(name, v.Value)
        Next
        Return cmd
    End Function

    ''' <summary>SQL Server statement text to SQLite: dbo., TOP n and the date functions.</summary>
    Private Shared Function Translate(b As Batch, st As String) As String
        Dim s = Regex.Replace(st, "\bdbo\.", "", RegexOptions.IgnoreCase)
        Dim top = Regex.Match(s, "^(\s*SELECT\s+)TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
        If top.Success Then s = top.Groups(1).Value & s.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
        Return RewriteCalls(b, s)
    End Function

    Private Shared Function RewriteCalls(b As Batch, s As String) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < s.Length
            Dim c = s(i)
            If c = "'"c Then
                Dim e = EndOfString(s, i)
                sb.Append(s, i, e - i)
                i = e
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                Dim j = i
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c)
                    j += 1
                End While
                Dim word = s.Substring(i, j - i).ToUpperInvariant()
                Dim k = j
                While k < s.Length AndAlso Char.IsWhiteSpace(s(k))
                    k += 1
                End While
                If k < s.Length AndAlso s(k) = "("c AndAlso (word = "DATEADD" OrElse word = "DATEDIFF" OrElse word = "CONVERT" OrElse word = "CAST") Then
                    Dim e = MatchingParen(s, k)
                    sb.Append(RewriteCall(b, word, s.Substring(k + 1, e - k - 1)))
                    i = e + 1
                Else
                    sb.Append(s, i, j - i)
                    i = j
                End If
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Shared Function RewriteCall(b As Batch, word As String, inner As String) As String
        Dim defaultStyle = If(b.DateFormat = "dmy", "103", "0")
        If word = "CAST" Then
            Dim m = Regex.Match(inner, "^(.*)\s+AS\s+(\w+)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Groups(2).Value.ToUpperInvariant().StartsWith("DATE") Then Return "VI_TODATETIME(" & RewriteCalls(b, m.Groups(1).Value) & ", " & defaultStyle & ")"
            Return "CAST(" & RewriteCalls(b, inner) & ")"
        End If
        Dim args = SplitTopLevel(inner, ","c).Select(Function(a) a.Trim()).ToList()
        Select Case word
            Case "CONVERT"
                If Not args(0).ToUpperInvariant().StartsWith("DATE") Then Return "CAST(" & RewriteCalls(b, args(1)) & " AS " & args(0) & ")"
                Return "VI_TODATETIME(" & RewriteCalls(b, args(1)) & ", " & If(args.Count > 2, args(2), defaultStyle) & ")"
            Case "DATEADD"
                Return "datetime(VI_TODATETIME(" & RewriteCalls(b, args(2)) & ", " & defaultStyle & "), (" & RewriteCalls(b, args(1)) & ") || ' " & DateUnit(args(0)).Key & "')"
            Case Else ' DATEDIFF
                Dim seconds = DateUnit(args(0)).Value
                Return String.Format("(CAST(strftime('%s', VI_TODATETIME({1}, {3})) AS INTEGER) / {0} - CAST(strftime('%s', VI_TODATETIME({2}, {3})) AS INTEGER) / {0})",
                                     seconds, RewriteCalls(b, args(2)), RewriteCalls(b, args(1)), defaultStyle)
        End Select
    End Function

    ''' <summary>SQL Server date part to SQLite modifier unit and its length in seconds.</summary>
    Private Shared Function DateUnit(part As String) As KeyValuePair(Of String, Integer)
        Select Case part.Trim().ToUpperInvariant()
            Case "S", "SS", "SECOND" : Return New KeyValuePair(Of String, Integer)("seconds", 1)
            Case "N", "MI", "MINUTE" : Return New KeyValuePair(Of String, Integer)("minutes", 60)
            Case "HH", "HOUR" : Return New KeyValuePair(Of String, Integer)("hours", 3600)
            Case "D", "DD", "DAY" : Return New KeyValuePair(Of String, Integer)("days", 86400)
        End Select
        Throw New NotSupportedException("Date part " & part & " is not supported.")
    End Function

    ''' <summary>A date value as stored in the tables: 'yyyy-MM-dd HH:mm:ss' text; date text is read in the given order.</summary>
    Private Shared Function ToDbDate(value As Object, dateFormat As String) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
        Dim d As Date
        If TypeOf value Is Date Then
            d = CDate(value)
        ElseIf Not Date.TryParseExact(value.ToString(), {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"},
                                      CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            d = Date.Parse(value.ToString(), CultureInfo.GetCultureInfo(If(dateFormat = "dmy", "en-GB", "en-US")))
        End If
        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>VI_TODATETIME(value, style): CONVERT/CAST to DATETIME; style 103 reads day before month.</summary>
    <SqliteFunction(Name:="VI_TODATETIME", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Private Class ToDateTimeFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return ToDbDate(args(0), If(Convert.ToInt32(args(1)) = 103, "dmy", "mdy"))
        End Function
    End Class

    Private Shared Function EndOfString(s As String, start As Integer) As Integer
        Dim i = start + 1
        While i < s.Length
            If s(i) = "'"c Then
                If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                    i += 2
                    Continue While
                End If
                Return i + 1
            End If
            i += 1
        End While
        Return s.Length
    End Function

    Private Shared Function MatchingParen(s As String, open As Integer) As Integer
        Dim depth = 0
        Dim i = open
        While i < s.Length
            If s(i) = "'"c Then
                i = EndOfString(s, i)
                Continue While
            End If
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then
                depth -= 1
                If depth = 0 Then Return i
            End If
            i += 1
        End While
        Throw New FormatException("Unbalanced parentheses.")
    End Function

    ''' <summary>Splits at the separator where it stands outside quotes and parentheses.</summary>
    Private Shared Function SplitTopLevel(s As String, separator As Char) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0, i = 0
        While i < s.Length
            Dim c = s(i)
            If c = "'"c Then
                i = EndOfString(s, i)
                Continue While
            End If
            If c = "("c Then depth += 1
            If c = ")"c Then depth -= 1
            If c = separator AndAlso depth = 0 Then
                parts.Add(s.Substring(start, i - start))
                start = i + 1
            End If
            i += 1
        End While
        parts.Add(s.Substring(start))
        Return parts
    End Function

    ''' <summary>Drops "--" comments that stand outside quotes.</summary>
    Private Shared Function StripComments(s As String) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < s.Length
            If s(i) = "'"c Then
                Dim e = EndOfString(s, i)
                sb.Append(s, i, e - i)
                i = e
            ElseIf s(i) = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf
                    i += 1
                End While
            Else
                sb.Append(s(i))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Shared Function RemoveStrings(s As String) As String
        Return Regex.Replace(s, "'(?:[^']|'')*'", "''")
    End Function

End Class
