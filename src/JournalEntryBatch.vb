' Posts journal entries for a batch document after its record is updated with U_UpType '1', then
' records which entries belong to which source lines. OnInitData binds the two query tables that
' every other method uses, so it has to run before OnAdd or OnUpdate can query anything. OnUpdate
' calls CreateJe, which fills one reused journal business object: four passes per cost group from
' [@B2062] and [@B2061], then one entry per settlement line group from [@B2065] and [@B2066].
' After the new entries are in, DeleteJV removes the previous batch and B2_UpdateARAP runs. Link
' rows gathered in a string are written to a text file and bulk-loaded before B2_UpdateTempJeSts
' runs, and OnAdd and OnUpdate both finish by setting U_UpType back to '0'.
Imports System.IO

''' <summary>
''' The base object's OnAdd, OnInitData and OnUpdate events drive all the work here. The only state
''' kept between events is the two query tables bound in OnInitData.
''' </summary>
Public NotInheritable Class JournalEntryBatch '凭单基础设置
	Inherits boUDOExt.UDOExt
    ''' <summary>
    ''' Shared query table for nearly every SQL statement in the class. Each ExecuteQuery replaces
    ''' its rows, so a result has to be read or copied out before the next query runs on it.
    ''' </summary>
    Private ioDtTemp As boUDOExt.DataTable
    ''' <summary>
    ''' Second query table, used only for the row count in the settlement pass. Because the count
    ''' goes here, ioDtTemp keeps the settlement rows that the loop is still reading.
    ''' </summary>
    Private ioDtTempLine As boUDOExt.DataTable
    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub JournalEntryBatch_OnAdd(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnAdd
        If BeforeAction = False Then
            Dim ls_Code = Me.MyBusinessObject.GetValue("Code", boUDOExt.et_ArrayOffset.eao_ArrayBase1, 0)
            ' Single quotes in the code are doubled so the value stays inside the SQL string
            ' literal. For example, O'K becomes O''K.
            Dim ls_Sql = "Update t10 set t10.U_UpType='0' from [@C2060] t10 where t10.Code='" & Replace(ls_Code, "'", "''") & "'"
            ioDtTemp.ExecuteQuery(ls_Sql)
            ' The in-memory value is set as well, so the object agrees with the row that was just
            ' updated.
            Me.MyBusinessObject.SetValue("U_UpType", "0", boUDOExt.et_ArrayOffset.eao_ArrayBase1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Binds ioDtTemp and ioDtTempLine to the data tables named TempSql and TempSql1. Each table is
    ''' created on first use and reused when the object already holds it, so running init again adds
    ''' no second table with the same name.
    ''' </summary>
    Private Sub JournalEntryBatch_OnInitData(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnInitData
        If BeforeAction = False Then
            If Me.MyBusinessObject.DataTables.Exists("TempSql") = False Then
                ioDtTemp = Me.MyBusinessObject.DataTables.Add("TempSql")
            Else
                ioDtTemp = Me.MyBusinessObject.DataTables.Item("TempSql")
            End If
            If Me.MyBusinessObject.DataTables.Exists("TempSql1") = False Then
                ioDtTempLine = Me.MyBusinessObject.DataTables.Add("TempSql1")
            Else
                ioDtTempLine = Me.MyBusinessObject.DataTables.Item("TempSql1")
            End If

        End If
    End Sub

    ''' <summary>
    ''' After an update, posts entries when U_UpType is '1' and U_UpEntry parses to a positive
    ''' number, then resets U_UpType to '0'. If CreateJe throws, the exception leaves this handler
    ''' before the reset, so U_UpType keeps its saved value. If CreateJe instead returns with
    ''' BubbleEvent False, the reset still runs.
    ''' </summary>
    Private Sub JournalEntryBatch_OnUpdate(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        If BeforeAction = False Then
            Dim ls_UpType = Me.MyBusinessObject.GetValue("U_UpType", boUDOExt.et_ArrayOffset.eao_ArrayBase1, 0)
            ' Trim is applied only to a non-empty value. Nothing or an empty string is left as is
            ' and compares unequal to '1', so no entries are posted.
            If String.IsNullOrEmpty(ls_UpType) = False Then
                ls_UpType = ls_UpType.Trim
            End If

            If ls_UpType = "1" Then
                Dim li_UpEntry As Integer
                ' A value that fails to parse leaves li_UpEntry at 0, and CreateJe is skipped.
                Integer.TryParse(Me.MyBusinessObject.GetValue("U_UpEntry", boUDOExt.et_ArrayOffset.eao_ArrayBase1, 0), li_UpEntry)
                If li_UpEntry > 0 Then
                    ' li_UpEntry becomes the DocEntry used to filter the [@B2062], [@B2065] and
                    ' [@B2060] reads in CreateJe, and it also becomes the B2_UpdateARAP argument.
                    CreateJe(BubbleEvent, li_UpEntry)
                End If
            End If
            Dim ls_Code = Me.MyBusinessObject.GetValue("Code", boUDOExt.et_ArrayOffset.eao_ArrayBase1, 0)
            Dim ls_Sql = "Update t10 set t10.U_UpType='0' from [@C2060] t10 where t10.Code='" & Replace(ls_Code, "'", "''") & "'"
            ioDtTemp.ExecuteQuery(ls_Sql)
            Me.MyBusinessObject.SetValue("U_UpType", "0", boUDOExt.et_ArrayOffset.eao_ArrayBase1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order. The folder and file are checked first, then entries are posted
    ''' per cost group, then settlement entries are posted. After that the previous batch is deleted
    ''' and B2_UpdateARAP runs. Finally writes and loads the link rows and calls B2_UpdateTempJeSts.
    ''' </summary>
    Private Sub CreateJe(ByRef BubbleEvent As Boolean, ByVal liDocEntry As Integer)
        ' In the settlement pass, takes each group's U_BsEntry. It is then the source entry on
        ' that journal entry, its lines and its link row.
        Dim li_DocEntry As Integer
        Dim li_Ret As Integer
        Dim ls_Sql As String
        Dim ls_ErrMsg As String
        ' The upload folder always comes from the [@C2060] row with Code 'C2', whatever record is
        ' being updated.
        ls_Sql = "Select t10.U_UpFile from [@C2060] t10 where t10.Code='C2'"
        ioDtTemp.ExecuteQuery(ls_Sql)
        Dim ls_Path As String
        ls_Path = ioDtTemp.GetValue("U_UpFile", 0)
        If String.IsNullOrEmpty(ls_Path) = False Then
            ls_Path = ls_Path.Trim
        End If

        ' These checks run before the Try block. A failure here throws without writing link rows
        ' and without calling B2_UpdateTempJeSts.
        If String.IsNullOrEmpty(ls_Path) = True Then
            Throw New ArgumentException("批量更新路径不能为空，请在基础设置中设置！")
        End If
        ' Directory.Exists checks the folder as this machine sees it. The xp_fileexist query below
        ' checks the same path as the database server sees it, because the file written here is
        ' later read by a server-side bulk insert.
        If System.IO.Directory.Exists(ls_Path) = False Then
            Throw New ArgumentException("上传文件夹不存在或者没有权限（本机）！")
        End If
        Dim ls_FileName As String
        ' The name is the current time to the second in yyyyMMddHHmmss form, plus .txt, inside the
        ' configured folder.
        ls_FileName = ls_Path + "\" + Now.ToString("yyyyMMddHHmmss") + ".txt"
        ' Creates the file empty now so the server-side check below has a file to find. The link
        ' rows are appended to it later in Finally.
        If File.Exists(ls_FileName) = False Then
            Dim ioWriter As System.IO.StreamWriter
            ioWriter = File.CreateText(ls_FileName)
            ioWriter.Close()
            ioWriter = Nothing
            GC.Collect()
        End If
        ' xp_fileexist sets @result to 1 when the file exists. Any other value, including a failed
        ' parse that leaves li_Exists at 0, raises the database-side error.
        ls_Sql = "DECLARE @result AS INT" & vbCrLf &
                "EXEC sys.xp_fileexist '" + Replace(ls_FileName, "'", "''") + "',@result OUTPUT" & vbCrLf &
                 "Select @result"
        ioDtTemp.ExecuteQuery(ls_Sql)
        Dim li_Exists As Integer
        Integer.TryParse(ioDtTemp.GetValue(0, 0), li_Exists)
        If li_Exists <> 1 Then
            Throw New ArgumentException("上传文件夹不存在或者没有权限(数据库)！")
        End If
        Dim ls_TempTable, ls_Values As String
        ' Only the script is built here. It runs in Finally in the same batch as the bulk insert
        ' and B2_UpdateTempJeSts, so #TempJe exists for both. The leading drop removes a #TempJe
        ' left on the same connection by an earlier call, since Create Table fails on a name that
        ' is already in use.
        ls_TempTable = "if object_id('tempdb..#TempJe')" & vbCrLf &
        "is not null drop table #TempJe" & vbCrLf &
        "Create Table #TempJe(" & vbCrLf &
        "U_Type Nvarchar(10)" & vbCrLf &
        ",U_LineId int" & vbCrLf &
        ",U_TransId int" & vbCrLf &
        ",U_TableName Nvarchar(25)" & vbCrLf &
        ",U_TransType Nvarchar(25)" & vbCrLf &
        ",U_BsEntry int)"
        ' Accumulates one CRLF-terminated link row per posted entry that gets a link. Finally
        ' writes whatever it holds, including after a failure part way through.
        ls_Values = ""
        Try
            Dim Ret As Integer
            Dim ls_DocDate As String
            Dim ls_Account, ls_ShortName, ls_BPLID, ls_LineMemo, ls_Ref1, ls_Ref2, ls_Ref3, ls_Ocr1, ls_Ocr2, ls_Ocr3, ls_Ocr4, ls_Ocr5 As String
            Dim ldc_Debit, ldc_Credit As Decimal
            Dim loJv As boUDOExt.BusinessObject
            Dim DAG As boUDOExt.DataAccessGate
            Dim DAGLine As boUDOExt.DataAccessGate
            Dim li_DetailLineId As Integer
            Dim ls_sql1 As String
            Dim i, li_JsId As Integer
            Dim li_LineNum As Integer = 1
            ' One journal business object (type "30") serves every entry in this method. DAG is
            ' its header and DAGLine its lines, and both are reset before each entry is filled, so
            ' an entry never carries rows from the one before.
            loJv = Me.MyBusinessObject.CreateBusinessObject("30")
            DAG = loJv.GetDAG(boUDOExt.et_ArrayOffset.eao_ArrayBase1)
            DAGLine = loJv.GetDAG(boUDOExt.et_ArrayOffset.eao_ArrayBase12)
            ' Gets the distinct cost groups of the document. Empty values are dropped in the loop
            ' below.
            ls_sql1 = "Select distinct t10.U_CostGrp From [@B2062] t10 " & vbCrLf &
                    "where t10.DocEntry=" & Convert.ToString(liDocEntry) + ""
            ioDtTemp.ExecuteQuery(ls_sql1)
            Dim li_lineid As Integer
            Dim dt_DocDate As Date
            ' The groups are copied into a list because the per-group queries inside the loop
            ' replace ioDtTemp's rows.
            Dim loCostGrps As New ArrayList
            Dim ls_CostGrp As String
            For lj = 0 To ioDtTemp.Rows.Count - 1
                If String.IsNullOrEmpty(ioDtTemp.GetValue(0, lj)) = False Then
                    loCostGrps.Add(ioDtTemp.GetValue(0, lj))
                End If
            Next
            Dim li_Count, li_Count1, li_TCurrent As Integer
            ' With no non-empty cost group, all four passes are skipped and only the settlement
            ' pass runs.
            If loCostGrps.Count > 0 Then
                ' Each cost group gets up to four entries, one per U_Object value, in a fixed
                ' order: W_MCTTL, C2040, B2050, B2051. A pass with no matching rows, or whose
                ' first row has no positive LineId1, posts nothing and moves on to the next pass.
                For Each ls_CostGrp In loCostGrps
                    ' Joins the group's detail rows in [@B2062] to the [@B2061] line of type '2'
                    ' that has the same U_Code and U_CostGrp. U_CardCode holds the detail's
                    ' account code unless U_LocManT is 'Y', in which case it holds the card code.
                    ls_sql1 = "Select t10.LineId,t10.U_AcctCode,(CASE when t10.U_LocManT='Y' then t10.U_CardCode else t10.U_AcctCode end) U_CardCode" & vbCrLf &
                          ",t10.U_Credit,t10.U_Debit,t10.U_OcrCode1,t10.U_OcrCode2,t10.U_OcrCode3,t10.U_OcrCode4,t10.U_OcrCode5" & vbCrLf &
                          ",t10.U_Memo,t10.U_Ref1,t10.U_Ref2,t10.U_Ref3,t10.U_DocDate" & vbCrLf &
                          ",t11.LineId LineId1,t11.U_Memo U_Memo1,t11.U_Ref1 U_Ref11,t11.U_Ref2 U_Ref21" & vbCrLf &
                          ",t11.U_Ref3 U_Ref31,t10.U_BPLId From [@B2062] t10" & vbCrLf &
                          "inner join [@B2061] t11 on t10.DocEntry=t11.DocEntry and t11.U_LineType='2'" & vbCrLf &
                          "and t10.U_Code=t11.U_Code and t10.U_CostGrp = t11.U_CostGrp and t10.U_CostGrp = '" + Replace(ls_CostGrp, "'", "''") + "' " & vbCrLf &
                          "where t11.U_Object ='W_MCTTL'" & vbCrLf &
                          "and t10.DocEntry=" & Convert.ToString(liDocEntry) + ""
                    ioDtTemp.ExecuteQuery(ls_sql1)
                    ' Only row 0's LineId1 is kept. It becomes the U_LineId of this pass's single
                    ' link row.
                    Integer.TryParse(ioDtTemp.GetValue("LineId1", 0), li_lineid)
                    ' Both conditions must hold: the query returned rows, and row 0 carries a
                    ' positive LineId1.
                    If ioDtTemp.Rows.Count > 0 AndAlso li_lineid > 0 Then
                        DAG.SetRecordsCount(0)
                        DAG.SetRecordsCount(1, True) '清空原有行,注：在没有任何行数的时候最好先将行数设置为0，然后再设置为1
                        ' Header date, memo and refs come from row 0. The date comes from the
                        ' detail row, and the memo and refs come from the joined [@B2061] line.
                        ls_DocDate = ioDtTemp.GetValue("U_DocDate", 0)
                        ' FDate accepts any Date.Parse format or an 8-digit yyyyMMdd string.
                        ' Re-formatting gives the yyyyMMdd text that RefDate and DueDate are set
                        ' with.
                        dt_DocDate = FDate(ls_DocDate)
                        ls_DocDate = dt_DocDate.ToString("yyyyMMdd")
                        ls_LineMemo = ioDtTemp.GetValue("U_Memo1", 0)
                        ls_Ref1 = ioDtTemp.GetValue("U_Ref11", 0)
                        ls_Ref2 = ioDtTemp.GetValue("U_Ref21", 0)
                        ls_Ref3 = ioDtTemp.GetValue("U_Ref31", 0)
                        DAG.SetValue("RefDate", ls_DocDate, 0) '制单日期
                        DAG.SetValue("DueDate", ls_DocDate, 0)
                        DAG.SetValue("Memo", ls_LineMemo, 0)
                        DAG.SetValue("Ref1", ls_Ref1, 0)
                        DAG.SetValue("Ref2", ls_Ref2, 0)
                        DAG.SetValue("Ref3", ls_Ref3, 0)
                        DAG.SetValue("U_C2_Source", "1", 0)
                        ' The W_MCTTL pass is tagged C2050, not with its U_Object value, on the
                        ' header, on every line and in its link row.
                        DAG.SetValue("U_B7_TransTypeEx", "C2050", 0)
                        ' The header carries the pass code and the batch document entry, the same
                        ' values that are set on each line below.
                        DAG.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), 0)
                        ' Clears the lines left from the previous entry. Rows are then added one
                        ' at a time.
                        DAGLine.SetRecordsCount(0)
                        li_LineNum = 1
                        ' One journal line per row of the pass, in query order.
                        For i = 0 To ioDtTemp.Rows.Count - 1
                            Integer.TryParse(ioDtTemp.GetValue("LineId", i), li_DetailLineId)
                            ls_Account = ioDtTemp.GetValue("U_AcctCode", i)
                            ls_ShortName = ioDtTemp.GetValue("U_CardCode", i)
                            ls_LineMemo = ioDtTemp.GetValue("U_Memo", i)
                            ls_Ref1 = ioDtTemp.GetValue("U_Ref1", i)
                            ls_Ref2 = ioDtTemp.GetValue("U_Ref2", i)
                            ls_Ref3 = ioDtTemp.GetValue("U_Ref3", i)
                            ls_Ocr1 = ioDtTemp.GetValue("U_OcrCode1", i)
                            ls_Ocr2 = ioDtTemp.GetValue("U_OcrCode2", i)
                            ls_Ocr3 = ioDtTemp.GetValue("U_OcrCode3", i)
                            ls_Ocr4 = ioDtTemp.GetValue("U_OcrCode4", i)
                            ls_Ocr5 = ioDtTemp.GetValue("U_OcrCode5", i)
                            ls_BPLID = ioDtTemp.GetValue("U_BPLId", i)
                            ' A branch of '0' is treated as none, and BPLId is then not set on the
                            ' line.
                            If ls_BPLID = "0" Then
                                ls_BPLID = ""
                            End If
                            ' A value that does not parse leaves 0, so the line carries a zero
                            ' amount on that side.
                            Decimal.TryParse(ioDtTemp.GetValue("U_Debit", i), ldc_Debit)
                            Decimal.TryParse(ioDtTemp.GetValue("U_Credit", i), ldc_Credit)
                            ' Grows the line collection by one and writes to the new last row. For
                            ' example, with 2 rows the count becomes 3 and li_JsId is 2.
                            DAGLine.SetRecordsCount(DAGLine.GetRecordsCount + 1, True)
                            li_JsId = DAGLine.GetRecordsCount - 1
                            DAGLine.SetValue("Account", ls_Account, li_JsId)
                            DAGLine.SetValue("ShortName", ls_ShortName, li_JsId) '对方科目
                            ' Both sides are set on every line, so a row with only a debit sends a
                            ' credit of 0.
                            DAGLine.SetValue("Debit", Convert.ToString(ldc_Debit), li_JsId)
                            DAGLine.SetValue("Credit", Convert.ToString(ldc_Credit), li_JsId)
                            ' Line_ID restarts at 1 for each entry and counts up by one per line.
                            DAGLine.SetValue("Line_ID", Convert.ToString(li_LineNum), li_JsId)
                            DAGLine.SetValue("LineMemo", ls_LineMemo, li_JsId)
                            DAGLine.SetValue("Ref1", ls_Ref1, li_JsId)
                            DAGLine.SetValue("Ref2", ls_Ref2, li_JsId)
                            DAGLine.SetValue("Ref3Line", ls_Ref3, li_JsId)
                            DAGLine.SetValue("ProfitCode", ls_Ocr1, li_JsId)
                            DAGLine.SetValue("OcrCode2", ls_Ocr2, li_JsId) '成本中心编码 I/D/M/Plant
                            DAGLine.SetValue("OcrCode3", ls_Ocr3, li_JsId) '成本中心编码 0/1/2/3
                            DAGLine.SetValue("OcrCode4", ls_Ocr4, li_JsId)
                            DAGLine.SetValue("OcrCode5", ls_Ocr5, li_JsId)
                            ' In this pass every line gets U_C2_FT 'N'.
                            DAGLine.SetValue("U_C2_FT", "N", li_JsId)
                            DAGLine.SetValue("U_B7_TransTypeEx", "C2050", li_JsId)
                            DAGLine.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), li_JsId)
                            ' U_B7_TransRId holds the [@B2062] LineId that the line came from.
                            DAGLine.SetValue("U_B7_TransRId", Convert.ToString(li_DetailLineId), li_JsId)
                            If String.IsNullOrEmpty(ls_BPLID) = False Then
                                DAGLine.SetValue("BPLId", ls_BPLID, li_JsId)
                            End If
                            li_LineNum = li_LineNum + 1
                        Next
                        If DAGLine.GetRecordsCount = 0 Then
                            BubbleEvent = False
                            Exit Sub
                        Else
                            ' Add(True) posts the entry. A nonzero return throws, which leaves
                            ' through Catch and Finally, so the link rows gathered so far are
                            ' still written.
                            Ret = loJv.Add(True)
                            If (Ret <> 0) Then
                                Throw New ArgumentException("Je添加错误（制造费用结转）！")
                            End If
                            Dim li_TransID As Integer
                            ' TransID is read back from the header after Add and stored in the
                            ' link row. A value that does not parse gives 0.
                            Integer.TryParse(DAG.GetValue("TransID", 0), li_TransID)
                            ' Example: with LineId1 7 and TransID 1045 this appends
                            ' 1,7,1045,,C2050,0, which means type 1, an empty table name and a
                            ' zero base entry.
                            ls_Values = ls_Values + "1" + "," + Convert.ToString(li_lineid) + "," + Convert.ToString(li_TransID) + ",,C2050,0" + vbCrLf
                            Me.MyBusinessObject.Message("T1270010", "正在创建日记账分录（制造费用结转）,请稍后...")
                        End If
                    End If
                    ' The query for the C2040 pass is the same as the one above, except for the
                    ' U_Object filter.
                    ls_sql1 = "Select t10.LineId,t10.U_AcctCode,(CASE when t10.U_LocManT='Y' then t10.U_CardCode else t10.U_AcctCode end) U_CardCode" & vbCrLf &
                          ",t10.U_Credit,t10.U_Debit,t10.U_OcrCode1,t10.U_OcrCode2,t10.U_OcrCode3,t10.U_OcrCode4,t10.U_OcrCode5" & vbCrLf &
                          ",t10.U_Memo,t10.U_Ref1,t10.U_Ref2,t10.U_Ref3,t10.U_DocDate" & vbCrLf &
                          ",t11.LineId LineId1,t11.U_Memo U_Memo1,t11.U_Ref1 U_Ref11,t11.U_Ref2 U_Ref21" & vbCrLf &
                          ",t11.U_Ref3 U_Ref31,t10.U_BPLId From [@B2062] t10" & vbCrLf &
                          "inner join [@B2061] t11 on t10.DocEntry=t11.DocEntry and t11.U_LineType='2'" & vbCrLf &
                          "and t10.U_Code=t11.U_Code and t10.U_CostGrp = t11.U_CostGrp and t10.U_CostGrp = '" + Replace(ls_CostGrp, "'", "''") + "' " & vbCrLf &
                          "where t11.U_Object ='C2040'" & vbCrLf &
                          "and t10.DocEntry=" & Convert.ToString(liDocEntry) + ""
                    ioDtTemp.ExecuteQuery(ls_sql1)
                    Integer.TryParse(ioDtTemp.GetValue("LineId1", 0), li_lineid)
                    ' Same test as in the W_MCTTL pass: rows are present and row 0 has a positive
                    ' LineId1.
                    If ioDtTemp.Rows.Count > 0 AndAlso li_lineid > 0 Then
                        DAG.SetRecordsCount(0)
                        DAG.SetRecordsCount(1, True) '清空原有行,注：在没有任何行数的时候最好先将行数设置为0，然后再设置为1
                        ls_DocDate = ioDtTemp.GetValue("U_DocDate", 0)
                        dt_DocDate = FDate(ls_DocDate)
                        ls_DocDate = dt_DocDate.ToString("yyyyMMdd")
                        ls_LineMemo = ioDtTemp.GetValue("U_Memo1", 0)
                        ls_Ref1 = ioDtTemp.GetValue("U_Ref11", 0)
                        ls_Ref2 = ioDtTemp.GetValue("U_Ref21", 0)
                        ls_Ref3 = ioDtTemp.GetValue("U_Ref31", 0)
                        DAG.SetValue("RefDate", ls_DocDate, 0) '制单日期
                        DAG.SetValue("DueDate", ls_DocDate, 0)
                        DAG.SetValue("Memo", ls_LineMemo, 0)
                        DAG.SetValue("Ref1", ls_Ref1, 0)
                        DAG.SetValue("Ref2", ls_Ref2, 0)
                        DAG.SetValue("Ref3", ls_Ref3, 0)
                        DAG.SetValue("U_C2_Source", "1", 0)
                        ' This pass is tagged with its own U_Object value, C2040.
                        DAG.SetValue("U_B7_TransTypeEx", "C2040", 0)
                        DAG.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), 0)
                        li_LineNum = 1
                        DAGLine.SetRecordsCount(0)
                        For i = 0 To ioDtTemp.Rows.Count - 1
                            Integer.TryParse(ioDtTemp.GetValue("LineId", i), li_DetailLineId)
                            ls_Account = ioDtTemp.GetValue("U_AcctCode", i)
                            ls_ShortName = ioDtTemp.GetValue("U_CardCode", i)
                            ls_LineMemo = ioDtTemp.GetValue("U_Memo", i)
                            ls_Ref1 = ioDtTemp.GetValue("U_Ref1", i)
                            ls_Ref2 = ioDtTemp.GetValue("U_Ref2", i)
                            ls_Ref3 = ioDtTemp.GetValue("U_Ref3", i)
                            ls_Ocr1 = ioDtTemp.GetValue("U_OcrCode1", i)
                            ls_Ocr2 = ioDtTemp.GetValue("U_OcrCode2", i)
                            ls_Ocr3 = ioDtTemp.GetValue("U_OcrCode3", i)
                            ls_Ocr4 = ioDtTemp.GetValue("U_OcrCode4", i)
                            ls_Ocr5 = ioDtTemp.GetValue("U_OcrCode5", i)
                            ls_BPLID = ioDtTemp.GetValue("U_BPLId", i)
                            If ls_BPLID = "0" Then
                                ls_BPLID = ""
                            End If

                            Decimal.TryParse(ioDtTemp.GetValue("U_Debit", i), ldc_Debit)
                            Decimal.TryParse(ioDtTemp.GetValue("U_Credit", i), ldc_Credit)
                            DAGLine.SetRecordsCount(DAGLine.GetRecordsCount + 1, True)
                            li_JsId = DAGLine.GetRecordsCount - 1
                            DAGLine.SetValue("Account", ls_Account, li_JsId)
                            DAGLine.SetValue("ShortName", ls_ShortName, li_JsId) '对方科目
                            DAGLine.SetValue("Debit", Convert.ToString(ldc_Debit), li_JsId)
                            DAGLine.SetValue("Credit", Convert.ToString(ldc_Credit), li_JsId)
                            DAGLine.SetValue("Line_ID", Convert.ToString(li_LineNum), li_JsId)
                            DAGLine.SetValue("LineMemo", ls_LineMemo, li_JsId)
                            DAGLine.SetValue("Ref1", ls_Ref1, li_JsId)
                            DAGLine.SetValue("Ref2", ls_Ref2, li_JsId)
                            DAGLine.SetValue("Ref3Line", ls_Ref3, li_JsId)
                            DAGLine.SetValue("ProfitCode", ls_Ocr1, li_JsId)
                            DAGLine.SetValue("OcrCode2", ls_Ocr2, li_JsId) '成本中心编码 I/D/M/Plant
                            DAGLine.SetValue("OcrCode3", ls_Ocr3, li_JsId) '成本中心编码 0/1/2/3
                            DAGLine.SetValue("OcrCode4", ls_Ocr4, li_JsId)
                            DAGLine.SetValue("OcrCode5", ls_Ocr5, li_JsId)
                            ' Only the last line of the C2040 entry gets U_C2_FT 'Y'. For three
                            ' rows, rows 0 and 1 get 'N' and row 2 gets 'Y'.
                            If (ioDtTemp.Rows.Count - 1) = i Then
                                DAGLine.SetValue("U_C2_FT", "Y", li_JsId)
                            Else
                                DAGLine.SetValue("U_C2_FT", "N", li_JsId)
                            End If

                            DAGLine.SetValue("U_B7_TransTypeEx", "C2040", li_JsId)
                            DAGLine.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), li_JsId)
                            DAGLine.SetValue("U_B7_TransRId", Convert.ToString(li_DetailLineId), li_JsId)
                            If String.IsNullOrEmpty(ls_BPLID) = False Then
                                DAGLine.SetValue("BPLId", ls_BPLID, li_JsId)
                            End If
                            li_LineNum = li_LineNum + 1
                        Next
                        If DAGLine.GetRecordsCount = 0 Then
                            BubbleEvent = False
                            Exit Sub
                        Else
                            ' A failed Add here throws, as in the W_MCTTL pass.
                            Ret = loJv.Add(True)
                            If (Ret <> 0) Then
                                Throw New ArgumentException("Je添加错误（不可结转）！")
                            End If
                            Dim li_TransID As Integer
                            Integer.TryParse(DAG.GetValue("TransID", 0), li_TransID)
                            ls_Values = ls_Values + "1" + "," + Convert.ToString(li_lineid) + "," + Convert.ToString(li_TransID) + ",,C2040,0" + vbCrLf
                            Me.MyBusinessObject.Message("T1270010", "正在创建日记账分录（不可结转）,请稍后...")
                        End If
                    End If

                    ' The B2050 pass builds its entry the same way, but every line gets U_C2_FT
                    ' 'Y' and it is tagged B2050.
                    ls_sql1 = "Select t10.LineId,t10.U_AcctCode,(CASE when t10.U_LocManT='Y' then t10.U_CardCode else t10.U_AcctCode end) U_CardCode" & vbCrLf &
                          ",t10.U_Credit,t10.U_Debit,t10.U_OcrCode1,t10.U_OcrCode2,t10.U_OcrCode3,t10.U_OcrCode4,t10.U_OcrCode5" & vbCrLf &
                          ",t10.U_Memo,t10.U_Ref1,t10.U_Ref2,t10.U_Ref3,t10.U_DocDate" & vbCrLf &
                          ",t11.LineId LineId1,t11.U_Memo U_Memo1,t11.U_Ref1 U_Ref11,t11.U_Ref2 U_Ref21" & vbCrLf &
                          ",t11.U_Ref3 U_Ref31,t10.U_BPLId From [@B2062] t10" & vbCrLf &
                          "inner join [@B2061] t11 on t10.DocEntry=t11.DocEntry and t11.U_LineType='2'" & vbCrLf &
                          "and t10.U_Code=t11.U_Code and t10.U_CostGrp = t11.U_CostGrp and t10.U_CostGrp = '" + Replace(ls_CostGrp, "'", "''") + "' " & vbCrLf &
                          "where t11.U_Object ='B2050'" & vbCrLf &
                          "and t10.DocEntry=" & Convert.ToString(liDocEntry) + ""
                    ioDtTemp.ExecuteQuery(ls_sql1)
                    Integer.TryParse(ioDtTemp.GetValue("LineId1", 0), li_lineid)
                    If ioDtTemp.Rows.Count > 0 AndAlso li_lineid > 0 Then
                        DAG.SetRecordsCount(0)
                        DAG.SetRecordsCount(1, True) '清空原有行,注：在没有任何行数的时候最好先将行数设置为0，然后再设置为1
                        ls_DocDate = ioDtTemp.GetValue("U_DocDate", 0)
                        dt_DocDate = FDate(ls_DocDate)
                        ls_DocDate = dt_DocDate.ToString("yyyyMMdd")
                        ls_LineMemo = ioDtTemp.GetValue("U_Memo1", 0)
                        ls_Ref1 = ioDtTemp.GetValue("U_Ref11", 0)
                        ls_Ref2 = ioDtTemp.GetValue("U_Ref21", 0)
                        ls_Ref3 = ioDtTemp.GetValue("U_Ref31", 0)
                        DAG.SetValue("RefDate", ls_DocDate, 0) '制单日期
                        DAG.SetValue("DueDate", ls_DocDate, 0)
                        DAG.SetValue("Memo", ls_LineMemo, 0)
                        DAG.SetValue("Ref1", ls_Ref1, 0)
                        DAG.SetValue("Ref2", ls_Ref2, 0)
                        DAG.SetValue("Ref3", ls_Ref3, 0)
                        DAG.SetValue("U_C2_Source", "1", 0)
                        DAG.SetValue("U_B7_TransTypeEx", "B2050", 0)
                        DAG.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), 0)
                        li_LineNum = 1
                        DAGLine.SetRecordsCount(0)
                        For i = 0 To ioDtTemp.Rows.Count - 1
                            Integer.TryParse(ioDtTemp.GetValue("LineId", i), li_DetailLineId)
                            ls_Account = ioDtTemp.GetValue("U_AcctCode", i)
                            ls_ShortName = ioDtTemp.GetValue("U_CardCode", i)
                            ls_LineMemo = ioDtTemp.GetValue("U_Memo", i)
                            ls_Ref1 = ioDtTemp.GetValue("U_Ref1", i)
                            ls_Ref2 = ioDtTemp.GetValue("U_Ref2", i)
                            ls_Ref3 = ioDtTemp.GetValue("U_Ref3", i)
                            ls_Ocr1 = ioDtTemp.GetValue("U_OcrCode1", i)
                            ls_Ocr2 = ioDtTemp.GetValue("U_OcrCode2", i)
                            ls_Ocr3 = ioDtTemp.GetValue("U_OcrCode3", i)
                            ls_Ocr4 = ioDtTemp.GetValue("U_OcrCode4", i)
                            ls_Ocr5 = ioDtTemp.GetValue("U_OcrCode5", i)
                            ls_BPLID = ioDtTemp.GetValue("U_BPLId", i)
                            If ls_BPLID = "0" Then
                                ls_BPLID = ""
                            End If
                            Decimal.TryParse(ioDtTemp.GetValue("U_Debit", i), ldc_Debit)
                            Decimal.TryParse(ioDtTemp.GetValue("U_Credit", i), ldc_Credit)
                            DAGLine.SetRecordsCount(DAGLine.GetRecordsCount + 1, True)
                            li_JsId = DAGLine.GetRecordsCount - 1
                            DAGLine.SetValue("Account", ls_Account, li_JsId)
                            DAGLine.SetValue("ShortName", ls_ShortName, li_JsId) '对方科目
                            DAGLine.SetValue("Debit", Convert.ToString(ldc_Debit), li_JsId)
                            DAGLine.SetValue("Credit", Convert.ToString(ldc_Credit), li_JsId)
                            DAGLine.SetValue("Line_ID", Convert.ToString(li_LineNum), li_JsId)
                            DAGLine.SetValue("LineMemo", ls_LineMemo, li_JsId)
                            DAGLine.SetValue("Ref1", ls_Ref1, li_JsId)
                            DAGLine.SetValue("Ref2", ls_Ref2, li_JsId)
                            DAGLine.SetValue("Ref3Line", ls_Ref3, li_JsId)
                            DAGLine.SetValue("ProfitCode", ls_Ocr1, li_JsId)
                            DAGLine.SetValue("OcrCode2", ls_Ocr2, li_JsId) '成本中心编码 I/D/M/Plant
                            DAGLine.SetValue("OcrCode3", ls_Ocr3, li_JsId) '成本中心编码 0/1/2/3
                            DAGLine.SetValue("OcrCode4", ls_Ocr4, li_JsId)
                            DAGLine.SetValue("OcrCode5", ls_Ocr5, li_JsId)
                            DAGLine.SetValue("U_C2_FT", "Y", li_JsId)
                            DAGLine.SetValue("U_B7_TransTypeEx", "B2050", li_JsId)
                            DAGLine.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), li_JsId)
                            DAGLine.SetValue("U_B7_TransRId", Convert.ToString(li_DetailLineId), li_JsId)
                            If String.IsNullOrEmpty(ls_BPLID) = False Then
                                DAGLine.SetValue("BPLId", ls_BPLID, li_JsId)
                            End If
                            li_LineNum = li_LineNum + 1
                        Next
                        If DAGLine.GetRecordsCount = 0 Then
                            Throw New ArgumentException("Je添加错误（零库存金额调整）！")
                        Else
                            Ret = loJv.Add(True)
                            If (Ret <> 0) Then
                                ' This Exit Sub runs the Finally block, which writes the link rows
                                ' of the entries posted so far and passes status '2'.
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Dim li_TransID As Integer
                                Integer.TryParse(DAG.GetValue("TransID", 0), li_TransID)
                                ls_Values = ls_Values + "1" + "," + Convert.ToString(li_lineid) + "," + Convert.ToString(li_TransID) + ",,B2050,0" + vbCrLf
                                Me.MyBusinessObject.Message("T1270010", "正在创建日记账分录（零库存金额调整）,请稍后...")
                            End If
                        End If
                    End If
                    ' The B2051 pass matches the B2050 pass except for its tag and its messages.
                    ls_sql1 = "Select t10.LineId,t10.U_AcctCode,(CASE when t10.U_LocManT='Y' then t10.U_CardCode else t10.U_AcctCode end) U_CardCode" & vbCrLf &
                          ",t10.U_Credit,t10.U_Debit,t10.U_OcrCode1,t10.U_OcrCode2,t10.U_OcrCode3,t10.U_OcrCode4,t10.U_OcrCode5" & vbCrLf &
                          ",t10.U_Memo,t10.U_Ref1,t10.U_Ref2,t10.U_Ref3,t10.U_DocDate" & vbCrLf &
                          ",t11.LineId LineId1,t11.U_Memo U_Memo1,t11.U_Ref1 U_Ref11,t11.U_Ref2 U_Ref21" & vbCrLf &
                          ",t11.U_Ref3 U_Ref31,t10.U_BPLId From [@B2062] t10" & vbCrLf &
                          "inner join [@B2061] t11 on t10.DocEntry=t11.DocEntry and t11.U_LineType='2'" & vbCrLf &
                          "and t10.U_Code=t11.U_Code and t10.U_CostGrp = t11.U_CostGrp and t10.U_CostGrp = '" + Replace(ls_CostGrp, "'", "''") + "' " & vbCrLf &
                          "where t11.U_Object ='B2051'" & vbCrLf &
                          "and t10.DocEntry=" & Convert.ToString(liDocEntry) + ""
                    ioDtTemp.ExecuteQuery(ls_sql1)
                    Integer.TryParse(ioDtTemp.GetValue("LineId1", 0), li_lineid)
                    If ioDtTemp.Rows.Count > 0 AndAlso li_lineid > 0 Then
                        DAG.SetRecordsCount(0)
                        DAG.SetRecordsCount(1, True) '清空原有行,注：在没有任何行数的时候最好先将行数设置为0，然后再设置为1
                        ls_DocDate = ioDtTemp.GetValue("U_DocDate", 0)
                        dt_DocDate = FDate(ls_DocDate)
                        ls_DocDate = dt_DocDate.ToString("yyyyMMdd")
                        ls_LineMemo = ioDtTemp.GetValue("U_Memo1", 0)
                        ls_Ref1 = ioDtTemp.GetValue("U_Ref11", 0)
                        ls_Ref2 = ioDtTemp.GetValue("U_Ref21", 0)
                        ls_Ref3 = ioDtTemp.GetValue("U_Ref31", 0)
                        DAG.SetValue("RefDate", ls_DocDate, 0) '制单日期
                        DAG.SetValue("DueDate", ls_DocDate, 0)
                        DAG.SetValue("Memo", ls_LineMemo, 0)
                        DAG.SetValue("Ref1", ls_Ref1, 0)
                        DAG.SetValue("Ref2", ls_Ref2, 0)
                        DAG.SetValue("Ref3", ls_Ref3, 0)
                        DAG.SetValue("U_C2_Source", "1", 0)
                        DAG.SetValue("U_B7_TransTypeEx", "B2051", 0)
                        DAG.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), 0)
                        li_LineNum = 1
                        DAGLine.SetRecordsCount(0)
                        For i = 0 To ioDtTemp.Rows.Count - 1
                            Integer.TryParse(ioDtTemp.GetValue("LineId", i), li_DetailLineId)
                            ls_Account = ioDtTemp.GetValue("U_AcctCode", i)
                            ls_ShortName = ioDtTemp.GetValue("U_CardCode", i)
                            ls_LineMemo = ioDtTemp.GetValue("U_Memo", i)
                            ls_Ref1 = ioDtTemp.GetValue("U_Ref1", i)
                            ls_Ref2 = ioDtTemp.GetValue("U_Ref2", i)
                            ls_Ref3 = ioDtTemp.GetValue("U_Ref3", i)
                            ls_Ocr1 = ioDtTemp.GetValue("U_OcrCode1", i)
                            ls_Ocr2 = ioDtTemp.GetValue("U_OcrCode2", i)
                            ls_Ocr3 = ioDtTemp.GetValue("U_OcrCode3", i)
                            ls_Ocr4 = ioDtTemp.GetValue("U_OcrCode4", i)
                            ls_Ocr5 = ioDtTemp.GetValue("U_OcrCode5", i)
                            ls_BPLID = ioDtTemp.GetValue("U_BPLId", i)
                            If ls_BPLID = "0" Then
                                ls_BPLID = ""
                            End If
                            Decimal.TryParse(ioDtTemp.GetValue("U_Debit", i), ldc_Debit)
                            Decimal.TryParse(ioDtTemp.GetValue("U_Credit", i), ldc_Credit)
                            DAGLine.SetRecordsCount(DAGLine.GetRecordsCount + 1, True)
                            li_JsId = DAGLine.GetRecordsCount - 1
                            DAGLine.SetValue("Account", ls_Account, li_JsId)
                            DAGLine.SetValue("ShortName", ls_ShortName, li_JsId) '对方科目
                            DAGLine.SetValue("Debit", Convert.ToString(ldc_Debit), li_JsId)
                            DAGLine.SetValue("Credit", Convert.ToString(ldc_Credit), li_JsId)
                            DAGLine.SetValue("Line_ID", Convert.ToString(li_LineNum), li_JsId)
                            DAGLine.SetValue("LineMemo", ls_LineMemo, li_JsId)
                            DAGLine.SetValue("Ref1", ls_Ref1, li_JsId)
                            DAGLine.SetValue("Ref2", ls_Ref2, li_JsId)
                            DAGLine.SetValue("Ref3Line", ls_Ref3, li_JsId)
                            DAGLine.SetValue("ProfitCode", ls_Ocr1, li_JsId)
                            DAGLine.SetValue("OcrCode2", ls_Ocr2, li_JsId) '成本中心编码 I/D/M/Plant
                            DAGLine.SetValue("OcrCode3", ls_Ocr3, li_JsId) '成本中心编码 0/1/2/3
                            DAGLine.SetValue("OcrCode4", ls_Ocr4, li_JsId)
                            DAGLine.SetValue("OcrCode5", ls_Ocr5, li_JsId)
                            DAGLine.SetValue("U_C2_FT", "Y", li_JsId)
                            DAGLine.SetValue("U_B7_TransTypeEx", "B2051", li_JsId)
                            DAGLine.SetValue("U_B7_TransId", Convert.ToString(liDocEntry), li_JsId)
                            DAGLine.SetValue("U_B7_TransRId", Convert.ToString(li_DetailLineId), li_JsId)
                            If String.IsNullOrEmpty(ls_BPLID) = False Then
                                DAGLine.SetValue("BPLId", ls_BPLID, li_JsId)
                            End If
                            li_LineNum = li_LineNum + 1
                        Next
                        If DAGLine.GetRecordsCount = 0 Then
                            Throw New ArgumentException("Je添加错误（仓库科目库存调整）！")
                        Else
                            Ret = loJv.Add(True)
                            If (Ret <> 0) Then
                                ' Same outcome as the B2050 pass: Finally writes the link rows
                                ' posted so far, and status is '2'.
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Dim li_TransID As Integer
                                Integer.TryParse(DAG.GetValue("TransID", 0), li_TransID)
                                ls_Values = ls_Values + "1" + "," + Convert.ToString(li_lineid) + "," + Convert.ToString(li_TransID) + ",,B2051,0" + vbCrLf
                                Me.MyBusinessObject.Message("T1270010", "正在创建日记账分录（仓库科目库存调整）,请稍后...")
                            End If
                        End If
                    End If
                Next
            End If
            ' Settlement pass: takes each [@B2065] header line that has at least one [@B2066] line
            ' with a nonzero debit or credit, joined to all of its lines through U_JsLine.
            ' Ordering by the header LineId keeps each header line's rows next to each other,
            ' which the grouping below depends on.
            ls_sql1 = "Select t11.LineId,t11.U_AcctCode,(CASE when t11.U_LocManT='Y' then t11.U_CardCode else t11.U_AcctCode end) U_CardCode " & vbCrLf &
                      ",t11.U_Credit,t11.U_Debit,t11.U_OcrCode1,t11.U_OcrCode2,t11.U_OcrCode3,t11.U_OcrCode4,t11.U_OcrCode5 " & vbCrLf &
                      ",t11.U_Memo,t11.U_Ref1,t11.U_Ref2,t11.U_Ref3" & vbCrLf &
                      ",t10.U_DocDate,t10.LineId LineId1,t10.U_Memo U_Memo1,t10.U_Ref1 U_Ref11" & vbCrLf &
                      ",t10.U_Ref2 U_Ref21,t10.U_Ref3 U_Ref31,t10.U_TrsType,t10.U_BsEntry,t11.U_BPLId From [@B2065] t10" & vbCrLf &
                      "inner join [@B2066] t11 on t10.DocEntry=t11.DocEntry and t10.LineId=t11.U_JsLine" & vbCrLf &
                      "where t10.DocEntry=" & Convert.ToString(liDocEntry) & vbCrLf &
                      "and  Exists(" & vbCrLf &
                      "Select 'A' from [@B2066] t120 where t120.U_JsLine=t10.LineId  " & vbCrLf &
                      "and t120.DocEntry =" & Convert.ToString(liDocEntry) & " and ((t120.U_Credit<>0 or t120.U_Debit<>0)))" & vbCrLf &
                      "order by t10.LineId"
            ioDtTemp.ExecuteQuery(ls_sql1)
            ' If row 0 has no positive LineId1, the whole settlement pass is skipped.
            Integer.TryParse(ioDtTemp.GetValue("LineId1", 0), li_lineid)
            li_TCurrent = 0
            li_Count1 = 1
            If li_lineid > 0 Then
                ' Counts all [@B2065] lines of the document in ioDtTempLine, leaving ioDtTemp's
                ' rows in place for the loop.
                ls_sql1 = "Select COUNT('A') liCount From [@B2065] t10 where t10.DocEntry=" & Convert.ToString(liDocEntry)
                ioDtTempLine.ExecuteQuery(ls_sql1)
                Integer.TryParse(ioDtTempLine.GetValue("liCount", 0), li_Count)
                ' Divides by ten for the progress total. CType rounds halves to even, so 25 lines
                ' give 2 and 35 give 4.
                li_Count = CType((li_Count / 10), Integer)
                Dim li_Tmax As Integer = ioDtTemp.Rows.Count - 1
                ' lb_Flag True means the current row opens a new entry. It starts True so that row
                ' 0 opens the first one.
                Dim lb_Flag As Boolean = True
                Dim ls_TrsType As String = ""

                For i = 0 To ioDtTemp.Rows.Count - 1
                    ' Opens a new entry: clears the header and the lines, then fills the header
                    ' from row i.
                    If lb_Flag = True Then
                        DAG.SetRecordsCount(0)
                        DAG.SetRecordsCount(1, True) '清空原有行,注：在没有任何行数的时候最好先将行数设置为0，然后再设置为1
                        ' Unlike the cost-group passes, the header memo and refs here come from
                        ' the first row's line-level columns, U_Memo and U_Ref1 to U_Ref3.
                        ls_DocDate = ioDtTemp.GetValue("U_DocDate", i)
                        dt_DocDate = FDate(ls_DocDate)
                        ls_DocDate = dt_DocDate.ToString("yyyyMMdd")
                        ls_LineMemo = ioDtTemp.GetValue("U_Memo", i)
                        ls_Ref1 = ioDtTemp.GetValue("U_Ref1", i)
                        ls_Ref2 = ioDtTemp.GetValue("U_Ref2", i)
                        ls_Ref3 = ioDtTemp.GetValue("U_Ref3", i)
                        ' U_TrsType and U_BsEntry are read once per group, so every line of the
                        ' entry carries the first row's values.
                        ls_TrsType = ioDtTemp.GetValue("U_TrsType", i)
                        Integer.TryParse(ioDtTemp.GetValue("U_BsEntry", i), li_DocEntry)
                        DAG.SetValue("RefDate", ls_DocDate, 0) '制单日期
                        DAG.SetValue("DueDate", ls_DocDate, 0)
                        DAG.SetValue("Memo", ls_LineMemo, 0)
                        DAG.SetValue("Ref1", ls_Ref1, 0)
                        DAG.SetValue("Ref2", ls_Ref2, 0)
                        DAG.SetValue("Ref3", ls_Ref3, 0)
                        DAG.SetValue("U_C2_Source", "1", 0)
                        DAG.SetValue("U_B7_TransTypeEx", ls_TrsType, 0)
                        ' Here U_B7_TransId is the source U_BsEntry, not the batch document entry
                        ' used in the cost-group passes.
                        DAG.SetValue("U_B7_TransId", Convert.ToString(li_DocEntry), 0)
                        li_LineNum = 1
                        DAGLine.SetRecordsCount(0)
                        lb_Flag = False
                    End If

                    Integer.TryParse(ioDtTemp.GetValue("LineId", i), li_DetailLineId)
                    ' li_lineid tracks the current row's header LineId. It is used for the
                    ' group-break test and for the link row.
                    Integer.TryParse(ioDtTemp.GetValue("LineId1", i), li_lineid)
                    ls_Account = ioDtTemp.GetValue("U_AcctCode", i)
                    ls_ShortName = ioDtTemp.GetValue("U_CardCode", i)
                    ls_LineMemo = ioDtTemp.GetValue("U_Memo", i)
                    ls_Ref1 = ioDtTemp.GetValue("U_Ref1", i)
                    ls_Ref2 = ioDtTemp.GetValue("U_Ref2", i)
                    ls_Ref3 = ioDtTemp.GetValue("U_Ref3", i)
                    ls_Ocr1 = ioDtTemp.GetValue("U_OcrCode1", i)
                    ls_Ocr2 = ioDtTemp.GetValue("U_OcrCode2", i)
                    ls_Ocr3 = ioDtTemp.GetValue("U_OcrCode3", i)
                    ls_Ocr4 = ioDtTemp.GetValue("U_OcrCode4", i)
                    ls_Ocr5 = ioDtTemp.GetValue("U_OcrCode5", i)
                    ls_BPLID = ioDtTemp.GetValue("U_BPLId", i)
                    If ls_BPLID = "0" Then
                        ls_BPLID = ""
                    End If
                    Decimal.TryParse(ioDtTemp.GetValue("U_Debit", i), ldc_Debit)
                    Decimal.TryParse(ioDtTemp.GetValue("U_Credit", i), ldc_Credit)
                    DAGLine.SetRecordsCount(DAGLine.GetRecordsCount + 1, True)
                    li_JsId = DAGLine.GetRecordsCount - 1
                    DAGLine.SetValue("Account", ls_Account, li_JsId)
                    DAGLine.SetValue("ShortName", ls_ShortName, li_JsId) '对方科目
                    DAGLine.SetValue("Debit", Convert.ToString(ldc_Debit), li_JsId)
                    DAGLine.SetValue("Credit", Convert.ToString(ldc_Credit), li_JsId)
                    DAGLine.SetValue("Line_ID", Convert.ToString(li_LineNum), li_JsId)
                    DAGLine.SetValue("LineMemo", ls_LineMemo, li_JsId)
                    DAGLine.SetValue("Ref1", ls_Ref1, li_JsId)
                    DAGLine.SetValue("Ref2", ls_Ref2, li_JsId)
                    DAGLine.SetValue("Ref3Line", ls_Ref3, li_JsId)
                    DAGLine.SetValue("ProfitCode", ls_Ocr1, li_JsId)
                    DAGLine.SetValue("OcrCode2", ls_Ocr2, li_JsId) '成本中心编码 I/D/M/Plant
                    DAGLine.SetValue("OcrCode3", ls_Ocr3, li_JsId) '成本中心编码 0/1/2/3
                    DAGLine.SetValue("OcrCode4", ls_Ocr4, li_JsId)
                    DAGLine.SetValue("OcrCode5", ls_Ocr5, li_JsId)
                    ' Settlement lines always get U_C2_FT 'N'.
                    DAGLine.SetValue("U_C2_FT", "N", li_JsId)
                    DAGLine.SetValue("U_B7_TransTypeEx", ls_TrsType, li_JsId)
                    DAGLine.SetValue("U_B7_TransId", Convert.ToString(li_DocEntry), li_JsId)
                    DAGLine.SetValue("U_B7_TransRId", Convert.ToString(li_DetailLineId), li_JsId)
                    If String.IsNullOrEmpty(ls_BPLID) = False Then
                        DAGLine.SetValue("BPLId", ls_BPLID, li_JsId)
                    End If
                    li_LineNum = li_LineNum + 1
                    ' The entry closes at the last row or when the next row's LineId1 differs.
                    ' Example: LineId1 values 1, 1, 2 give a two-line entry for 1 and a one-line
                    ' entry for 2.
                    If i = li_Tmax Then
                        lb_Flag = True
                    Else
                        Dim li_lineid2 As Integer
                        Integer.TryParse(ioDtTemp.GetValue("LineId1", i + 1), li_lineid2)
                        If li_lineid2 <> li_lineid Then
                            lb_Flag = True
                        Else
                            lb_Flag = False
                        End If

                    End If
                    If lb_Flag = True Then
                        If DAGLine.GetRecordsCount = 0 Then
                            BubbleEvent = False
                            Exit Sub
                        Else
                            ' Each group is posted at once, before the next group's header is
                            ' reset at the top of the loop.
                            Ret = loJv.Add(True)
                            If (Ret <> 0) Then
                                Throw New ArgumentException("Je生成错误！单据号：" & Convert.ToString(li_DocEntry))
                            End If
                            Dim li_TransID As Integer
                            Integer.TryParse(DAG.GetValue("TransID", 0), li_TransID)
                            Dim ls_Type As String
                            ' Maps the source transaction type to the table name stored in
                            ' U_TableName. A type not listed here still gets its entry posted but
                            ' writes no link row.
                            Select Case ls_TrsType
                                Case "13"
                                    ls_Type = "OINV"
                                Case "14"
                                    ls_Type = "ORIN"
                                Case "15"
                                    ls_Type = "ODLN"
                                Case "16"
                                    ls_Type = "ORDN"
                                Case "20"
                                    ls_Type = "OPDN"
                                Case "21"
                                    ls_Type = "ORPD"
                                Case "59"
                                    ls_Type = "OIGN"
                                Case "60"
                                    ls_Type = "OIGE"
                                Case "67"
                                    ls_Type = "OWTR"
                                Case "B2110"
                                    ls_Type = "B2110"
                                Case Else
                                    ls_Type = ""
                            End Select
                            If String.IsNullOrEmpty(ls_Type) = False Then
                                ' Example: TrsType 14, LineId1 5, TransID 2001 and BsEntry 88
                                ' append 2,5,2001,ORIN,14,88.
                                ls_Values = ls_Values + "2" + "," + Convert.ToString(li_lineid) + "," + Convert.ToString(li_TransID) + "," + ls_Type + "," + ls_TrsType + "," + Convert.ToString(li_DocEntry) + vbCrLf
                            End If
                            ' Progress is shown on the 1st, 11th, 21st posted entry and so on.
                            ' With li_Count 2, the messages read current 1, 2 and 3.
                            If li_TCurrent Mod 10 = 0 Then
                                Me.MyBusinessObject.Message("T1270010", "总计" + Convert.ToString(li_Count) + "行,当前行:" + Convert.ToString(li_Count1) + ",正在创建日记账分录,请稍后....")
                                li_Count1 = li_Count1 + 1
                            End If
                            ' Counts posted entries whether or not they got a link row.
                            li_TCurrent = li_TCurrent + 1
                        End If
                    End If
                Next
            End If

            ' Old entries are removed only after all new ones are posted. The Exit Sub paths above
            ' leave the previous batch in place.
            If BubbleEvent = True Then
                ' U_BatchNum of the [@B2060] document names the previous batch. A value of zero,
                ' or one that does not parse, skips the deletion.
                ls_Sql = "Select t10.U_BatchNum From [@B2060] t10 where t10.DocEntry =" & Convert.ToString(liDocEntry)
                ioDtTemp.ExecuteQuery(ls_Sql)
                Dim li_BatchNum As Integer
                Integer.TryParse(ioDtTemp.GetValue("U_BatchNum", 0), li_BatchNum)
                If li_BatchNum > 0 Then
                    ' DeleteJV reports failure only through BubbleEvent, and that failure is
                    ' turned into an exception here.
                    DeleteJV(BubbleEvent, liDocEntry, li_BatchNum)

                    If BubbleEvent = False Then
                        Throw New ArgumentException("删除凭单错误！")
                    End If

                End If
                If BubbleEvent = False Then
                    Exit Sub
                End If
            End If
            ' B2_UpdateARAP reports through its two output parameters, which are selected back as
            ' one row. A nonzero OutError sets the object's error and throws, which goes through
            ' Catch to Finally.
            If BubbleEvent = True Then
                '更新单据状态
                ls_Sql = "Declare @OutError as int" & vbCrLf &
                        "Declare @OutError_message as nvarchar(2000)" & vbCrLf &
                        "Exec B2_UpdateARAP " + Convert.ToString(liDocEntry) + ",@OutError OUTPUT,@OutError_message OUTPUT" & vbCrLf &
                        "Select @OutError OutError,@OutError_message OUTMess"
                ioDtTemp.ExecuteQuery(ls_Sql)
                ls_ErrMsg = ioDtTemp.GetValue("OUTMess", 0)
                Integer.TryParse(ioDtTemp.GetValue("OutError", 0), li_Ret)
                If li_Ret <> 0 Then
                    BubbleEvent = False
                    Me.MyBusinessObject.SetError("W191001", ls_ErrMsg, Nothing, Nothing)
                    Throw New ArgumentException(ls_ErrMsg)
                End If
            End If
            Me.MyBusinessObject.Message("T1270010", "创建日记账分录成功！")
        Catch
            ' The original exception is rethrown unchanged once Finally has run.
            BubbleEvent = False
            Throw
        Finally
            Dim ioWriter1 As System.IO.StreamWriter
            ' Appends to the file (the second argument is True) in the system default encoding. If
            ' ls_Values is empty, the file stays empty.
            ioWriter1 = New System.IO.StreamWriter(ls_FileName, True, System.Text.Encoding.Default)
            ioWriter1.Write(ls_Values)
            ioWriter1.Close()
            ioWriter1 = Nothing
            GC.Collect()
            Dim ls_BulkSql As String
            ' The file holds rows of six comma-separated fields in #TempJe column order: U_Type,
            ' U_LineId, U_TransId, U_TableName, U_TransType and U_BsEntry. Each row ends with
            ' vbCrLf. SQL Server treats the row terminator '\n' as carriage return plus line feed
            ' on bulk import, which matches those rows. No field may contain a comma.
            ls_BulkSql = ls_TempTable & vbCrLf &
                    "bulk insert #TempJe " & vbCrLf &
                    "from '" + Replace(ls_FileName, "'", "''") + "' with (fieldterminator=',', rowterminator='\n')"
            Dim ls_Status, ls_Sql2 As String
            ' The status follows BubbleEvent alone. It is '2' when an Exit Sub path, DeleteJV, a
            ' B2_UpdateARAP error or a thrown exception (the Catch above) cleared BubbleEvent.
            If BubbleEvent Then
                ls_Status = "1"
            Else
                ls_Status = "2"
            End If
            ' These messages appear on success and on failure alike, because Finally runs whenever
            ' the Try block was entered.
            Me.MyBusinessObject.Message("T1270010", "正在更新对应关系！")
            ' Creating, filling and the status call go in one batch, so #TempJe holds this call's
            ' rows when B2_UpdateTempJeSts runs with the document entry and the status.
            ls_Sql2 = ls_BulkSql & vbCrLf &
            "Exec B2_UpdateTempJeSts " + Convert.ToString(liDocEntry) + ",'" + ls_Status + "'"
            ' An exception raised here replaces any exception that is already leaving through
            ' Catch.
            ioDtTemp.ExecuteQuery(ls_Sql2)
            Me.MyBusinessObject.Message("T1270010", "正在更新对应关系成功！")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the previous batch's records that match liBatchNum, first through the object "29"
    ''' gate and then through three gates of object "28", in that order. A nonzero Delete result, or
    ''' any exception, sets BubbleEvent False and stops, and the later gates are left untouched.
    ''' liBatchNum is only read.
    ''' </summary>
    Private Sub DeleteJV(ByRef BubbleEvent As Boolean, ByVal liDocEntry As Integer, ByRef liBatchNum As Integer)
        Try
            Dim loDAG As boUDOExt.DataAccessGate
            Dim loJTDAG As boUDOExt.DataAccessGate
            Dim loDN1DAG As boUDOExt.DataAccessGate
            Dim loPNDAG As boUDOExt.DataAccessGate
            ' Each gate is a Clone(False) of the object's gate, and the BatchNum condition is
            ' added to the clone.
            loDAG = Me.MyBusinessObject.GetDAG("29", boUDOExt.et_ArrayOffset.eao_ArrayBase1).Clone(False)
            loJTDAG = Me.MyBusinessObject.GetDAG("28", boUDOExt.et_ArrayOffset.eao_ArrayBase1).Clone(False)
            loDN1DAG = Me.MyBusinessObject.GetDAG("28", boUDOExt.et_ArrayOffset.eao_ArrayBase12).Clone(False)
            loPNDAG = Me.MyBusinessObject.GetDAG("28", boUDOExt.et_ArrayOffset.eao_ArrayBase13).Clone(False)
            loDAG.AddStaticCondition("BatchNum", boUDOExt.et_QRYOpType.qot_EQUAL, Convert.ToString(liBatchNum))
            Dim li_Ret As Integer
            ' Only a DoQuery result of 0 leads to Delete. Any other value moves on to the next
            ' gate without marking a failure.
            li_Ret = loDAG.DoQuery()
            If (li_Ret = 0) Then
                li_Ret = loDAG.Delete()
                If (li_Ret <> 0) Then
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
            ' The remaining three gates repeat the same query-then-delete step, each filtered on
            ' the same BatchNum.
            loJTDAG.AddStaticCondition("BatchNum", boUDOExt.et_QRYOpType.qot_EQUAL, Convert.ToString(liBatchNum))
            li_Ret = loJTDAG.DoQuery()
            If (li_Ret = 0) Then
                li_Ret = loJTDAG.Delete()
                If (li_Ret <> 0) Then
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
            loDN1DAG.AddStaticCondition("BatchNum", boUDOExt.et_QRYOpType.qot_EQUAL, Convert.ToString(liBatchNum))
            li_Ret = loDN1DAG.DoQuery()
            If (li_Ret = 0) Then
                li_Ret = loDN1DAG.Delete()
                If (li_Ret <> 0) Then
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
            loPNDAG.AddStaticCondition("BatchNum", boUDOExt.et_QRYOpType.qot_EQUAL, Convert.ToString(liBatchNum))
            li_Ret = loPNDAG.DoQuery()
            If (li_Ret = 0) Then
                li_Ret = loPNDAG.Delete()
                If (li_Ret <> 0) Then
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' The exception is shown as a warning and is not rethrown. CreateJe sees only
            ' BubbleEvent False.
            Me.MyBusinessObject.Message("3000040", ex.ToString, Nothing, boUDOExt.et_WarningLevel.eWlWarning)
            BubbleEvent = False
        End Try
    End Sub

    ''' <summary>
    ''' Parses a date stored either in a form Date.TryParse accepts or as 8 digits. Example:
    ''' 20130725 fails TryParse, is split into 2013-07-25 and then parsed. Input that fails TryParse
    ''' and is not 8 characters long reaches Date.Parse in the Else branch, which throws
    ''' FormatException.
    ''' </summary>
    Private Function FDate(ByVal Str As String) As Date
        Dim fstr1, fstr2, fstr3 As String
        Dim tryDate As Date
        ' And evaluates both operands, so Str.Length is read even when TryParse succeeds.
        If Date.TryParse(Str, tryDate) = False And Str.Length = 8 Then '如果不是2013072 格式的时间
            fstr1 = Str.Substring(0, 4)
            fstr2 = Str.Substring(4, 2)
            fstr3 = Str.Substring(6, 2)
            Str = fstr1 + "-" + fstr2 + "-" + fstr3
            tryDate = Date.Parse(Str)
        Else
            ' When TryParse succeeded, this parses the same text again and gives the same date.
            tryDate = Date.Parse(Str)
        End If
        Return tryDate
    End Function

End Class
