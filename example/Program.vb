' The start: a short program that does the ERP host's part for one of the five extensions, on the
' stand-in company database of stubs/boUDOExt.
Module Program
    Const Usage = "usage: dotnet run --project example -- <data.sql> <ExtensionClass> <ObjectCode> Add|Update Field=Value ..."

    Function Main(args As String()) As Integer
        ' Each argument after the fourth is split at its first "=" only, so a value may itself
        ' hold "="; an argument with no "=" gives one part and fails the check below.
        Dim fields = args.Skip(4).Select(Function(arg) arg.Split("="c, 2)).ToList()
        ' The class is looked up by name in the assembly that holds JournalEntryBatch, under
        ' InventoryPostingUdos; an unknown name gives Nothing.
        Dim extensionType = If(args.Length > 1, GetType(JournalEntryBatch).Assembly.GetType("InventoryPostingUdos." & args(1)), Nothing)
        ' Exit code 2 covers fewer than four arguments, a mode other than Add or Update
        ' (case-sensitive), an Update with no lookup pair, a class not derived from UDOExt, or a
        ' missing data file.
        If args.Length < 4 OrElse Not {"Add", "Update"}.Contains(args(3)) OrElse fields.Any(Function(field) field.Length < 2) OrElse
                (args(3) = "Update" AndAlso fields.Count = 0) OrElse extensionType Is Nothing OrElse
                Not GetType(UDOExt).IsAssignableFrom(extensionType) OrElse Not File.Exists(args(0)) Then
            Console.WriteLine(Usage)
            Return 2
        End If
        ' The host's part: the company database with the user tables and the input records, and the
        ' business object with the extension that the host found by name.
        Dim company As New Company()
        company.RunScript(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "UserTables.sql")))
        company.RunScript(File.ReadAllText(args(0)))
        ' Creating the object with its extension already raises OnInitData, before any field is
        ' set.
        Dim record = company.CreateBusinessObject(args(2), CType(Activator.CreateInstance(extensionType), UDOExt))
        Dim result As Integer
        If args(3) = "Add" Then
            fields.ForEach(Sub(field) record.SetValue(field(0), field(1)))
            result = record.Add(True)
        Else
            ' The first pair picks the record to load and only the rest are written: "DocEntry=3
            ' U_Qty=5" loads DocEntry 3, then sets U_Qty to 5.
            result = record.Load(fields(0)(0), fields(0)(1))
            If result = 0 Then
                fields.Skip(1).ToList().ForEach(Sub(field) record.SetValue(field(0), field(1)))
                result = record.Update(True)
            Else
                Console.WriteLine("no " & args(2) & " record with " & fields(0)(0) & "=" & fields(0)(1))
            End If
        End If
        Console.WriteLine("result: " & result)
        record.Errors.ForEach(Sub(text) Console.WriteLine("error: " & text))
        record.Messages.ForEach(Sub(text) Console.WriteLine("message: " & text))
        Console.WriteLine("fields: " & String.Join(", ", record.GetDAG(et_ArrayOffset.eao_ArrayBase1).Fields(0).Select(Function(field) field.Key & "=" & Convert.ToString(field.Value))))
        ' Only tables in sqlite_master are listed, so #temp tables, kept in sqlite_temp_master,
        ' are not shown.
        For Each table In company.Query("SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name").Rows
            Dim rows = company.Query("SELECT * FROM [" & table(0) & "]")
            If rows.Rows.Count = 0 Then Continue For
            Console.WriteLine("[" & table(0) & "] " & String.Join(",", rows.Columns))
            rows.Rows.ForEach(Sub(row) Console.WriteLine("  " & String.Join(",", row)))
        Next
        ' Any nonzero result, from a cleared event, a thrown extension or a failed save, gives
        ' exit code 1.
        Return If(result = 0, 0, 1)
    End Function
End Module
