' Stand-in for the ERP host's company database (SQL Server) and the host's side of its business
' objects: an in-memory SQLite database that carries out the T-SQL that the extensions send, with
' plain stand-ins for the database's own procedures xp_fileexist, B2_UpdateARAP and
' B2_UpdateTempJeSts.
Public Class Company
    Private Shared ReadOnly Starters As String() = {"declare", "exec", "execute", "select", "if", "create", "bulk", "insert", "update", "delete", "drop"}
    Private Shared ReadOnly KeyColumns As String() = {"DocEntry", "TransId", "LineId"}
    Private ReadOnly connection As New SqliteConnection("Data Source=:memory:")

    Public Sub New()
        connection.Open()
    End Sub

    ''' <summary>Makes a business object of the object code, with its extension, if any, set up on it.</summary>
    Public Function CreateBusinessObject(code As String, Optional extension As UDOExt = Nothing) As BusinessObject
        Return New BusinessObject(Me, code, extension)
    End Function

    ''' <summary>Runs a script of SQL statements, such as the user tables file or input records.</summary>
    Public Sub RunScript(sql As String)
        Command(sql).ExecuteNonQuery()
    End Sub

    ''' <summary>Runs SQL as a query table does, and gives its result.</summary>
    Public Function Query(sql As String) As DataTable
        Dim table As New DataTable(Me)
        table.ExecuteQuery(sql)
        Return table
    End Function

    ''' <summary>
    ''' The table of an object at an array offset (1 the header, 12, 13, ... its child tables). A user
    ''' object's tables follow its code: B2060 has [@B2060], [@B2061], [@B2062]. Another object's are
    ''' OBJ and its code: OBJ30 and OBJ30_12 for a journal entry.
    ''' </summary>
    Friend Shared Function TableName(code As String, offset As Integer) As String
        Dim m = Regex.Match(code, "^([A-Za-z]+)(\d+)$")
        If m.Success Then Return "@" & m.Groups(1).Value & (Integer.Parse(m.Groups(2).Value) + If(offset = 1, 0, offset - 11))
        Return "OBJ" & code & If(offset = 1, "", "_" & offset)
    End Function

    Friend Function Command(sql As String, ParamArray values() As Object) As SqliteCommand
        Dim cmd = connection.CreateCommand()
        cmd.CommandText = sql
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("$p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Friend Shared Function Text(value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Friend Function TableExists(table As String) As Boolean
        Return Columns(table).Count > 0
    End Function

    Private Function Columns(table As String) As List(Of String)
        Dim names As New List(Of String)
        Using reader = Command("SELECT name FROM pragma_table_info($p0)", table).ExecuteReader()
            While reader.Read()
                names.Add(reader.GetString(0))
            End While
        End Using
        Return names
    End Function

    ''' <summary>Creates the table, or adds the fields it lacks; DocEntry, TransId and LineId hold integers.</summary>
    Friend Sub EnsureColumns(table As String, names As IEnumerable(Of String))
        Dim existing = Columns(table)
        Dim missing = names.Distinct(StringComparer.OrdinalIgnoreCase).
            Where(Function(name) Not existing.Contains(name, StringComparer.OrdinalIgnoreCase)).
            Select(Function(name) "[" & name & "]" & If(KeyColumns.Contains(name, StringComparer.OrdinalIgnoreCase), " INTEGER", "")).ToList()
        If missing.Count = 0 Then Return
        If existing.Count = 0 Then
            Command("CREATE TABLE [" & table & "] (" & String.Join(", ", missing) & ")").ExecuteNonQuery()
        Else
            For Each column In missing
                Command("ALTER TABLE [" & table & "] ADD COLUMN " & column).ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Carries out a T-SQL batch statement by statement. SQLite runs what it takes; the stand-in does
    ''' Declare, Exec, If object_id(...), bulk insert, #temp tables and Update ... from with an alias.
    ''' The first statement that gives rows fills the result.
    ''' </summary>
    Friend Sub Execute(sql As String, result As DataTable)
        Dim variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim skip = False
        For Each statement In SplitBatch(sql)
            If skip Then
                skip = False
                Continue For
            End If
            Dim m As Match
            If StartsWith(statement, "if") Then
                m = Regex.Match(statement, "^if\s+object_id\s*\(\s*'(tempdb\.\.)?([^']+)'\s*\)\s+is\s+(not\s+)?null$", RegexOptions.IgnoreCase)
                If Not m.Success Then Throw New NotSupportedException(statement)
                Dim exists = CLng(Command("SELECT count(*) FROM " & If(m.Groups(1).Success, "sqlite_temp_master", "sqlite_master") &
                                          " WHERE name = $p0 COLLATE NOCASE", m.Groups(2).Value).ExecuteScalar()) > 0
                skip = exists <> m.Groups(3).Success
            ElseIf StartsWith(statement, "declare") Then
                variables(Regex.Match(statement, "@\w+").Value) = DBNull.Value
            ElseIf StartsWith(statement, "exec(ute)?") Then
                Exec(statement, variables)
            ElseIf StartsWith(statement, "bulk") Then
                BulkInsert(statement)
            Else
                statement = Regex.Replace(statement, "^(create|drop)(\s+table\s+)#(\w+)", "$1$2temp.[#$3]", RegexOptions.IgnoreCase)
                m = Regex.Match(statement, "^update\s+(\w+)\s+set\s+(.+?)\s+from\s+(\[[^\]]+\]|\w+)\s+(?:as\s+)?\1\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    statement = "UPDATE " & m.Groups(3).Value & " AS " & m.Groups(1).Value & " SET " &
                        Regex.Replace(m.Groups(2).Value, "(^|,)\s*" & m.Groups(1).Value & "\.", "$1") & m.Groups(4).Value
                End If
                Dim cmd = Command(statement)
                For Each variable In variables
                    cmd.Parameters.AddWithValue(variable.Key, variable.Value)
                Next
                Using reader = cmd.ExecuteReader()
                    If reader.FieldCount > 0 AndAlso result.Columns.Count = 0 Then
                        For i = 0 To reader.FieldCount - 1
                            result.Columns.Add(reader.GetName(i))
                        Next
                        While reader.Read()
                            result.Rows.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) Text(reader.GetValue(i))).ToArray())
                        End While
                    End If
                End Using
            End If
        Next
    End Sub

    Private Shared Function StartsWith(statement As String, word As String) As Boolean
        Return Regex.IsMatch(statement, "^" & word & "\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Splits a batch where a statement's first word stands outside quotes and brackets: "Select"
    ''' inside Exists(...) and "insert" after "bulk" do not start one.
    ''' </summary>
    Private Shared Function SplitBatch(sql As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim start = 0, depth = 0, i = 0
        Dim previous = ""
        While i >= 0 AndAlso i < sql.Length
            Dim c = sql(i)
            If c = "'"c Then
                i = sql.IndexOf("'"c, i + 1)
            ElseIf c = "["c Then
                i = sql.IndexOf("]"c, i + 1)
            ElseIf c = "("c OrElse c = ")"c Then
                depth += If(c = "("c, 1, -1)
            ElseIf Char.IsLetter(c) AndAlso (i = 0 OrElse Not IsWordChar(sql(i - 1))) Then
                Dim j = i
                While j < sql.Length AndAlso IsWordChar(sql(j))
                    j += 1
                End While
                Dim word = sql.Substring(i, j - i)
                If depth = 0 AndAlso i > start AndAlso Starters.Contains(word, StringComparer.OrdinalIgnoreCase) AndAlso
                        Not previous.Equals("bulk", StringComparison.OrdinalIgnoreCase) Then
                    statements.Add(sql.Substring(start, i - start).Trim())
                    start = i
                End If
                previous = word
                i = j - 1
            End If
            If i >= 0 Then i += 1
        End While
        statements.Add(sql.Substring(start).Trim())
        Return statements.Where(Function(s) s <> "").ToList()
    End Function

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse "_@#.$".Contains(c)
    End Function

    ''' <summary>Calls a procedure; its OUTPUT arguments set the batch's variables.</summary>
    Private Sub Exec(statement As String, variables As Dictionary(Of String, Object))
        Dim m = Regex.Match(statement, "^exec(?:ute)?\s+(?:\w+\.)?(\w+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim inputs As New List(Of Object)
        Dim outputs As New List(Of String)
        For Each arg In Regex.Matches(m.Groups(2).Value, "'(?:[^']|'')*'|[^,]+").Select(Function(a) a.Value.Trim())
            Dim output = Regex.Match(arg, "^(@\w+)\s+output$", RegexOptions.IgnoreCase)
            Dim number As Long
            If output.Success Then
                outputs.Add(output.Groups(1).Value)
                inputs.Add(variables(output.Groups(1).Value))
            ElseIf arg.StartsWith("'") Then
                inputs.Add(arg.Substring(1, arg.Length - 2).Replace("''", "'"))
            ElseIf arg.StartsWith("@") Then
                inputs.Add(variables(arg))
            ElseIf Long.TryParse(arg, number) Then
                inputs.Add(number)
            Else
                inputs.Add(arg)
            End If
        Next
        Dim values = CallProcedure(m.Groups(1).Value, inputs)
        For i = 0 To outputs.Count - 1
            variables(outputs(i)) = values(i)
        Next
    End Sub

    ''' <summary>
    ''' The procedures' plain stand-ins. xp_fileexist gives 1 when the file exists, else 0.
    ''' B2_UpdateARAP gives OutError 0, or 1 and a message when no [@B2060] document has the
    ''' DocEntry. B2_UpdateTempJeSts keeps the #TempJe rows in TempJeSts with the DocEntry and
    ''' status it was given, or one row without links when #TempJe is empty.
    ''' </summary>
    Private Function CallProcedure(name As String, args As List(Of Object)) As Object()
        Select Case name.ToLowerInvariant()
            Case "xp_fileexist"
                Return {If(File.Exists(CStr(args(0))), 1, 0)}
            Case "b2_updatearap"
                If CLng(Command("SELECT count(*) FROM [@B2060] WHERE DocEntry = $p0", args(0)).ExecuteScalar()) > 0 Then Return {0, ""}
                Return {1, "No B2060 document has DocEntry " & Text(args(0))}
            Case "b2_updatetempjests"
                Command("CREATE TABLE IF NOT EXISTS TempJeSts (DocEntry, Status, U_Type, U_LineId, U_TransId, U_TableName, U_TransType, U_BsEntry)").ExecuteNonQuery()
                Command("INSERT INTO TempJeSts SELECT $p0, $p1, t.* FROM (SELECT 1) LEFT JOIN temp.[#TempJe] t ON 1", args(0), args(1)).ExecuteNonQuery()
                Return {}
        End Select
        Throw New NotSupportedException("No procedure " & name)
    End Function

    ''' <summary>
    ''' Loads a file's rows as SQL Server reads them: each field up to the field terminator, the last
    ''' one up to the row terminator or the file's end. An empty field is NULL.
    ''' </summary>
    Private Sub BulkInsert(statement As String)
        Dim m = Regex.Match(statement, "^bulk\s+insert\s+(#?)(\S+)\s+from\s+'((?:[^']|'')*)'\s+with\s*\((.*)\)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Throw New NotSupportedException(statement)
        Dim table = If(m.Groups(1).Value = "#", "temp.[#" & m.Groups(2).Value & "]", m.Groups(2).Value)
        Dim fieldEnd = Terminator(m.Groups(4).Value, "fieldterminator", vbTab)
        Dim rowEnd = Terminator(m.Groups(4).Value, "rowterminator", vbCrLf)
        Dim count As Integer
        Using reader = Command("SELECT * FROM " & table & " LIMIT 0").ExecuteReader()
            count = reader.FieldCount
        End Using
        Dim content = File.ReadAllText(m.Groups(3).Value.Replace("''", "'"))
        Dim position = 0
        While position < content.Length
            Dim values(count - 1) As Object
            For i = 0 To count - 1
                Dim ending = If(i = count - 1, rowEnd, fieldEnd)
                Dim found = content.IndexOf(ending, position, StringComparison.Ordinal)
                If found < 0 Then found = content.Length
                values(i) = If(found = position, Nothing, content.Substring(position, found - position))
                position = Math.Min(found + ending.Length, content.Length)
            Next
            Command("INSERT INTO " & table & " VALUES (" & String.Join(",", values.Select(Function(v, i) "$p" & i)) & ")", values).ExecuteNonQuery()
        End While
    End Sub

    ''' <summary>A terminator of the bulk insert's options; '\n' ends a row with CR LF, as on SQL Server.</summary>
    Private Shared Function Terminator(options As String, name As String, fallback As String) As String
        Dim m = Regex.Match(options, name & "\s*=\s*'([^']*)'", RegexOptions.IgnoreCase)
        If Not m.Success Then Return fallback
        Return If(m.Groups(1).Value = "\n", vbCrLf, m.Groups(1).Value.Replace("\t", vbTab))
    End Function
End Class
