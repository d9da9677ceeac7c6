' Stand-in for the query tables of the ERP host's boUDOExt library: a named table runs SQL on the
' company database and holds the result as text.
Public Class DataTable
    Private ReadOnly company As Company

    Public ReadOnly Property Columns As New List(Of String)
    Public ReadOnly Property Rows As New List(Of String())

    Friend Sub New(company As Company)
        Me.company = company
    End Sub

    Public Sub ExecuteQuery(sql As String)
        Columns.Clear()
        Rows.Clear()
        company.Execute(sql, Me)
    End Sub

    ''' <summary>The value at a column, named or counted from 0, as text; "" past the last row.</summary>
    Public Function GetValue(column As Object, row As Integer) As String
        Dim index As Integer
        If TypeOf column Is String Then
            index = Columns.FindIndex(Function(name) String.Equals(name, column, StringComparison.OrdinalIgnoreCase))
        Else
            index = CInt(column)
        End If
        If index < 0 OrElse index >= Columns.Count Then Throw New ArgumentException("No column " & CStr(column) & " in the result")
        If row < 0 OrElse row >= Rows.Count Then Return ""
        Return Rows(row)(index)
    End Function
End Class

Public Class DataTables
    Private ReadOnly company As Company
    Private ReadOnly tables As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(company As Company)
        Me.company = company
    End Sub

    Public Function Exists(name As String) As Boolean
        Return tables.ContainsKey(name)
    End Function

    Public Function Add(name As String) As DataTable
        If tables.ContainsKey(name) Then Throw New ArgumentException("A data table named " & name & " exists already")
        tables(name) = New DataTable(company)
        Return tables(name)
    End Function

    Public Function Item(name As String) As DataTable
        Return tables(name)
    End Function
End Class
