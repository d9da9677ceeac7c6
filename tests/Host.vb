''' <summary>The host's part for a test: a company database with src/'s user tables and the example's small company.</summary>
Module Host
    Function NewCompany() As Company
        Dim company As New Company()
        company.RunScript(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "UserTables.sql")))
        company.RunScript(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "company.sql")))
        Return company
    End Function

    ''' <summary>Loads the record whose field has the value, sets the field and value pairs, and updates it.</summary>
    Function LoadAndUpdate(record As BusinessObject, field As String, value As String, ParamArray fields() As String) As Integer
        Assert.Equal(0, record.Load(field, value))
        For i = 0 To fields.Length - 1 Step 2
            record.SetValue(fields(i), fields(i + 1))
        Next
        Return record.Update(True)
    End Function

    Function Text(table As DataTable) As String
        Return String.Join("|", table.Rows.Select(Function(row) String.Join(",", row)))
    End Function
End Module
