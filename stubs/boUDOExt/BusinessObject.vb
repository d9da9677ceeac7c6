' Stand-in for the business object of the ERP host's boUDOExt library: one record of an object,
' its header and child tables, held in memory and saved to the company database. An object made
' with an extension raises the extension's events as the host does.
Public Class BusinessObject
    Private ReadOnly company As Company
    Private ReadOnly extension As UDOExt
    Private ReadOnly dags As New SortedDictionary(Of Integer, DataAccessGate)

    Public ReadOnly Property Code As String
    Public ReadOnly Property DataTables As DataTables
    ''' <summary>SetError's errors and the errors the host shows, in order.</summary>
    Public ReadOnly Property Errors As New List(Of String)
    Public ReadOnly Property Messages As New List(Of String)

    Friend Sub New(company As Company, code As String, extension As UDOExt)
        Me.company = company
        Me.Code = code
        Me.extension = extension
        DataTables = New DataTables(company)
        GetDAG(et_ArrayOffset.eao_ArrayBase1).SetRecordsCount(1)
        If extension IsNot Nothing Then
            extension.MyBusinessObject = Me
            InitData()
        End If
    End Sub

    ''' <summary>The field that keys the record and its child rows: TransId for a journal entry.</summary>
    Private ReadOnly Property KeyField As String
        Get
            Return If(Code = "30", "TransId", "DocEntry")
        End Get
    End Property

    ''' <summary>The host's side: raises OnInitData, as when it sets the object up.</summary>
    Public Function InitData() As Integer
        Return Run("InitData", True, Nothing)
    End Function

    ''' <summary>The host's side: loads the record whose field has the value, with its child rows.</summary>
    Public Function Load(field As String, value As Object) As Integer
        dags.Clear()
        Dim header = GetDAG(et_ArrayOffset.eao_ArrayBase1)
        Dim ret = header.Load("[" & field & "] = $p0 LIMIT 1", value)
        If ret <> 0 Then
            header.SetRecordsCount(1)
            Return ret
        End If
        Dim key As Object = Nothing
        header.Rows(0).TryGetValue(KeyField, key)
        Dim offset = 12
        While company.TableExists(Company.TableName(Code, offset))
            GetDAG(offset).Load("[" & KeyField & "] = $p0 ORDER BY LineId", key)
            offset += 1
        End While
        Return 0
    End Function

    ''' <summary>Loads the record by its DocEntry (TransId for a journal entry): 0, or -1 when none; mode is taken and not used.</summary>
    Public Function GetByKey(key As String, Optional mode As Integer = 1) As Integer
        Return Load(KeyField, key)
    End Function

    Public Function GetDAG(offset As et_ArrayOffset) As DataAccessGate
        If Not dags.ContainsKey(offset) Then dags(offset) = New DataAccessGate(company, Company.TableName(Code, offset))
        Return dags(offset)
    End Function

    ''' <summary>A gate on a table of another object, apart from this record.</summary>
    Public Function GetDAG(objectCode As String, offset As et_ArrayOffset) As DataAccessGate
        Return New DataAccessGate(company, Company.TableName(objectCode, offset))
    End Function

    Public Function GetValue(field As String, Optional offset As et_ArrayOffset = et_ArrayOffset.eao_ArrayBase1, Optional row As Integer = 0) As String
        Return GetDAG(offset).GetValue(field, row)
    End Function

    Public Sub SetValue(field As String, value As Object, Optional offset As et_ArrayOffset = et_ArrayOffset.eao_ArrayBase1, Optional row As Integer = 0)
        GetDAG(offset).SetValue(field, value, row)
    End Sub

    Public Function CreateBusinessObject(objectCode As String) As BusinessObject
        Return company.CreateBusinessObject(objectCode)
    End Function

    ''' <summary>Saves a new record; raiseEvents False leaves the extension's OnAdd out.</summary>
    Public Function Add(Optional raiseEvents As Boolean = True) As Integer
        Return Run("Add", raiseEvents, Function() Save(True))
    End Function

    ''' <summary>Writes the record back; raiseEvents False leaves the extension's OnUpdate out.</summary>
    Public Function Update(Optional raiseEvents As Boolean = True) As Integer
        Return Run("Update", raiseEvents, Function() Save(False))
    End Function

    Public Sub ReleaseObject()
        dags.Clear()
    End Sub

    ''' <summary>Keeps the error for the host; the last two arguments are taken and not used.</summary>
    Public Sub SetError(errorCode As String, text As String, Optional arg1 As Object = Nothing, Optional arg2 As Object = Nothing)
        Errors.Add(errorCode & " " & text)
    End Sub

    ''' <summary>Keeps the message for the host; the third argument is taken and not used.</summary>
    Public Sub Message(messageCode As String, text As String, Optional arg As Object = Nothing, Optional level As et_WarningLevel = 0)
        Messages.Add(messageCode & " " & text & If(level = et_WarningLevel.eWlWarning, " (warning)", ""))
    End Sub

    ''' <summary>
    ''' Raises the event before the save and, when BubbleEvent stays True, saves and raises it after.
    ''' Gives 0, the save's code, or the extension's ErrorID (-1 when it set none) when BubbleEvent
    ''' was cleared or the extension threw; the exception's message is then kept as an error.
    ''' </summary>
    Private Function Run(eventName As String, raiseEvents As Boolean, save As Func(Of Integer)) As Integer
        Dim errorId = 0
        If Not Raise(eventName, True, raiseEvents, errorId) Then Return If(errorId <> 0, errorId, -1)
        If save IsNot Nothing Then
            Dim ret = save()
            If ret <> 0 Then Return ret
        End If
        If Not Raise(eventName, False, raiseEvents, errorId) Then Return If(errorId <> 0, errorId, -1)
        Return 0
    End Function

    Private Function Raise(eventName As String, beforeAction As Boolean, raiseEvents As Boolean, ByRef errorId As Integer) As Boolean
        If extension Is Nothing OrElse Not raiseEvents Then Return True
        Dim bubble = True
        Try
            extension.Raise(eventName, beforeAction, bubble, errorId)
        Catch ex As Exception
            Errors.Add(ex.Message)
            Return False
        End Try
        Return bubble
    End Function

    ''' <summary>
    ''' A new record gets the next key; child rows get the key, and new ones a LineId. A journal
    ''' entry whose debits and credits differ is refused.
    ''' </summary>
    Private Function Save(isNew As Boolean) As Integer
        Dim header = GetDAG(et_ArrayOffset.eao_ArrayBase1)
        Try
            If isNew Then
                If Code = "30" Then
                    Dim lines = GetDAG(et_ArrayOffset.eao_ArrayBase12)
                    Dim balance = Enumerable.Range(0, lines.GetRecordsCount).Sum(Function(i) Amount(lines, "Debit", i) - Amount(lines, "Credit", i))
                    If balance <> 0 Then
                        SetError("-1", "Debits and credits differ by " & balance.ToString(CultureInfo.InvariantCulture))
                        Return -1
                    End If
                End If
                company.EnsureColumns(header.Table, {KeyField})
                header.SetValue(KeyField, CInt(company.Command("SELECT IFNULL(MAX([" & KeyField & "]), 0) + 1 FROM [" & header.Table & "]").ExecuteScalar()))
            End If
            Dim key As Object = Nothing
            header.Rows(0).TryGetValue(KeyField, key)
            For Each pair In dags
                If pair.Key > 1 Then
                    For i = 0 To pair.Value.Rows.Count - 1
                        pair.Value.Rows(i)(KeyField) = key
                        If pair.Value.Rows(i).RowId = 0 Then pair.Value.Rows(i)("LineId") = i + 1
                    Next
                End If
                pair.Value.Save()
            Next
        Catch ex As SqliteException
            SetError(CStr(ex.SqliteErrorCode), ex.Message)
            Return -1
        End Try
        Return 0
    End Function

    Private Shared Function Amount(dag As DataAccessGate, field As String, row As Integer) As Decimal
        Dim value As Decimal
        Decimal.TryParse(dag.GetValue(field, row), value)
        Return value
    End Function
End Class
