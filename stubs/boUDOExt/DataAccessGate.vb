' Stand-in for the data access gate of the ERP host's boUDOExt library: the rows of one table of
' the company database, held in memory until the business object saves them.
Public Class DataAccessGate
    Friend Class Row
        Inherits Dictionary(Of String, Object)
        ''' <summary>The row's rowid in the company database; 0 until it is saved.</summary>
        Friend RowId As Long

        Friend Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    Friend ReadOnly Company As Company
    Friend ReadOnly Table As String
    Friend ReadOnly Rows As New List(Of Row)
    Private ReadOnly conditions As New List(Of KeyValuePair(Of String, String))

    Friend Sub New(company As Company, table As String)
        Me.Company = company
        Me.Table = table
    End Sub

    ''' <summary>An empty gate on the same table; the files call it with withData False only.</summary>
    Public Function Clone(withData As Boolean) As DataAccessGate
        Return New DataAccessGate(Company, Table)
    End Function

    ''' <summary>Sets the number of rows; keep holds the rows there are, else all start empty.</summary>
    Public Sub SetRecordsCount(count As Integer, Optional keep As Boolean = False)
        If Not keep Then Rows.Clear()
        If Rows.Count > count Then Rows.RemoveRange(count, Rows.Count - count)
        While Rows.Count < count
            Rows.Add(New Row())
        End While
    End Sub

    Public Function GetRecordsCount() As Integer
        Return Rows.Count
    End Function

    Public Sub SetValue(field As String, value As Object, Optional row As Integer = 0)
        Rows(row)(field) = value
    End Sub

    Public Function GetValue(field As String, row As Integer) As String
        Dim value As Object = Nothing
        Rows(row).TryGetValue(field, value)
        Return Company.Text(value)
    End Function

    ''' <summary>The fields of a row and their values, for the host's side.</summary>
    Public Function Fields(row As Integer) As IReadOnlyDictionary(Of String, Object)
        Return Rows(row)
    End Function

    Public Sub AddStaticCondition(field As String, op As et_QRYOpType, value As String)
        If op <> et_QRYOpType.qot_EQUAL Then Throw New NotSupportedException("Condition " & op.ToString())
        conditions.Add(New KeyValuePair(Of String, String)(field, value))
    End Sub

    ''' <summary>Loads the rows that meet every condition: 0 when any are found, else -1.</summary>
    Public Function DoQuery() As Integer
        Dim where = String.Join(" AND ", conditions.Select(Function(c, i) "[" & c.Key & "] = $p" & i))
        Return Load(If(where = "", "1", where), conditions.Select(Function(c) CObj(c.Value)).ToArray())
    End Function

    ''' <summary>Deletes the loaded rows from the table.</summary>
    Public Function Delete() As Integer
        For Each row In Rows
            Company.Command("DELETE FROM [" & Table & "] WHERE rowid = $p0", row.RowId).ExecuteNonQuery()
        Next
        Rows.Clear()
        Return 0
    End Function

    Friend Function Load(where As String, ParamArray values() As Object) As Integer
        Rows.Clear()
        If Not Company.TableExists(Table) Then Return -1
        Using reader = Company.Command("SELECT rowid, * FROM [" & Table & "] WHERE " & where, values).ExecuteReader()
            While reader.Read()
                Dim row As New Row With {.RowId = reader.GetInt64(0)}
                For i = 1 To reader.FieldCount - 1
                    row(reader.GetName(i)) = reader.GetValue(i)
                Next
                Rows.Add(row)
            End While
        End Using
        Return If(Rows.Count > 0, 0, -1)
    End Function

    ''' <summary>Inserts the new rows and writes the loaded ones back, creating a missing table or field.</summary>
    Friend Sub Save()
        Company.EnsureColumns(Table, Rows.SelectMany(Function(r) r.Keys))
        For Each row In Rows
            Dim names = row.Keys.ToList()
            Dim values = names.Select(Function(name) row(name)).ToList()
            Dim sql As String
            If row.RowId = 0 Then
                sql = "INSERT INTO [" & Table & "] (" & String.Join(",", names.Select(Function(name) "[" & name & "]")) &
                    ") VALUES (" & String.Join(",", names.Select(Function(name, i) "$p" & i)) & ") RETURNING rowid"
            Else
                sql = "UPDATE [" & Table & "] SET " & String.Join(",", names.Select(Function(name, i) "[" & name & "] = $p" & i)) &
                    " WHERE rowid = $p" & names.Count & " RETURNING rowid"
                values.Add(row.RowId)
            End If
            row.RowId = CLng(Company.Command(sql, values.ToArray()).ExecuteScalar())
        Next
    End Sub
End Class
