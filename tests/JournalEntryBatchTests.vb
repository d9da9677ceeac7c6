''' <summary>
''' Runs the JournalEntryBatch extension through a C2060 business object, each test on a fresh
''' company database and its own temporary folder. Tests set the upload settings of record C2 and
''' then read the tables the update leaves behind. The constructor creates the upload folder and
''' Dispose removes the whole root. Checks cover the posted entries and lines, the TempJeSts link
''' rows, where an error stops the run, and that U_UpType reads "0" afterwards.
''' </summary>
Public Class JournalEntryBatchTests
    Implements IDisposable

    ' CreateJe writes its file beside the upload folder, so each test has a root folder of its own.
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "InventoryPostingUdos-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly company As Company = Host.NewCompany()
    Private ReadOnly record As BusinessObject = company.CreateBusinessObject("C2060", New JournalEntryBatch())

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(root, "upload"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete is needed because after a posting run the root holds more than the
        ' empty upload folder.
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' An empty upFile stays empty so that the missing-path check fires. Any other value becomes a
    ''' path under root, so "missing" names a folder that was never created.
    ''' </summary>
    Private Function UpdateSettings(upFile As String, upType As String, upEntry As String) As Integer
        Return LoadAndUpdate(record, "Code", "C2", "U_UpFile", If(upFile = "", "", Path.Combine(root, upFile)), "U_UpType", upType, "U_UpEntry", upEntry)
    End Function

    ''' <summary>
    ''' Tables reads the table names from sqlite_master so a test can tell whether TempJeSts or
    ''' OBJ30 exists at all, since a run that stops early may never create them.
    ''' </summary>
    Private Function Tables() As List(Of String)
        Return company.Query("SELECT name FROM sqlite_master").Rows.Select(Function(row) row(0)).ToList()
    End Function

    <Fact>
    Public Sub InitTwiceThenAddResetsUpType()
        ' Although U_UpType was set to "1" before Add, both the in-memory record and the saved C2
        ' row must read "0".
        Assert.Equal(0, record.InitData())
        record.SetValue("Code", "C3")
        record.SetValue("U_UpType", "1")
        Assert.Equal(0, record.Add(True))
        Assert.Equal("0", record.GetValue("U_UpType"))
        Assert.Equal("0", company.Query("SELECT U_UpType FROM [@C2060] WHERE Code = 'C3'").GetValue(0, 0))
    End Sub

    <Fact>
    Public Sub UpdateWithUpTypeOnePostsTheDocument()
        Assert.Equal(0, UpdateSettings("upload", "1", "1"))
        ' Seven entries are expected: five carry the object types and line numbers of their source
        ' lines, and entries 6 and 7 carry types 13 and 59 with ids 11 and 12.
        Assert.Equal("1,C2050,1|2,C2040,1|3,B2050,1|4,C2050,1|5,B2051,1|6,13,11|7,59,12",
                     Text(company.Query("SELECT TransId, U_B7_TransTypeEx, U_B7_TransId FROM OBJ30 ORDER BY TransId")))
        Assert.Equal("1,5001,V01,100,0,N,1,1|1,1401,1401,0,100,N,2,|2,5002,5002,30,0,N,5,|2,1402,1402,0,30,Y,6,|" &
                     "3,5003,5003,20,0,Y,7,|3,1403,1403,0,20,Y,8,|4,5001,5001,50,0,N,3,|4,1401,1401,0,50,N,4,|" &
                     "5,5004,5004,10,0,Y,9,|5,1404,1404,0,10,Y,10,|6,1122,C01,200,0,N,1,|6,6001,6001,0,200,N,2,|" &
                     "7,1405,1405,80,0,N,3,|7,2202,2202,0,80,N,4,",
                     Text(company.Query("SELECT TransId, Account, ShortName, Debit, Credit, U_C2_FT, U_B7_TransRId, BPLId FROM OBJ30_12 ORDER BY TransId, Line_ID")))
        ' Every line must repeat its header's two link fields, so the count of mismatches is zero.
        Assert.Equal(0, CInt(company.Query("SELECT count(*) FROM OBJ30 h JOIN OBJ30_12 l ON l.TransId = h.TransId " &
                                           "WHERE l.U_B7_TransTypeEx <> h.U_B7_TransTypeEx OR l.U_B7_TransId <> h.U_B7_TransId").GetValue(0, 0)))
        ' One link row an entry, naming the B2061 line (B2065 for a settlement) and the TransId.
        Assert.Equal("1,1,1,1,1,,C2050,0|1,1,1,3,2,,C2040,0|1,1,1,4,3,,B2050,0|1,1,1,2,4,,C2050,0|1,1,1,5,5,,B2051,0|" &
                     "1,1,2,1,6,OINV,13,11|1,1,2,2,7,OIGN,59,12",
                     Text(company.Query("SELECT * FROM TempJeSts ORDER BY U_TransId")))
        Assert.Equal("0,1", Text(company.Query("SELECT (SELECT count(*) FROM OBJ28) + (SELECT count(*) FROM OBJ28_12) + " &
                                          "(SELECT count(*) FROM OBJ28_13) + (SELECT count(*) FROM OBJ29 WHERE BatchNum = 7), " &
                                          "(SELECT count(*) FROM OBJ29 WHERE BatchNum = 8)")))
        Assert.Equal("0", record.GetValue("U_UpType"))
        Assert.Equal("0", company.Query("SELECT U_UpType FROM [@C2060] WHERE Code = 'C2'").GetValue(0, 0))
    End Sub

    <Theory>
    <InlineData("", "", "1", "批量更新路径不能为空，请在基础设置中设置！", "", 0)>
    <InlineData("", "missing", "1", "上传文件夹不存在或者没有权限（本机）！", "", 0)>
    <InlineData("UPDATE [@B2062] SET U_Debit = 31 WHERE LineId = 5", "upload", "1", "Je添加错误（不可结转）！", "2,1", 1)>
    <InlineData("UPDATE [@B2062] SET U_Debit = 21 WHERE LineId = 7", "upload", "1", Nothing, "2,1|2,2", 2)>
    <InlineData("", "upload", "9", "W191001 No B2060 document has DocEntry 9", "2,", 0)>
    Public Sub ErrorStopsTheRunWhereItArises(fault As String, upFile As String, upEntry As String, expectedError As String, statusAndTransIds As String, entries As Integer)
        If fault <> "" Then company.RunScript(fault)
        Assert.NotEqual(0, UpdateSettings(upFile, "1", upEntry))
        If expectedError Is Nothing Then Assert.Empty(record.Errors) Else Assert.Contains(expectedError, record.Errors)
        ' When the run stops before TempJeSts exists, the expected text is "".
        Assert.Equal(statusAndTransIds, If(Tables().Contains("TempJeSts"), Text(company.Query("SELECT Status, U_TransId FROM TempJeSts")), ""))
        Assert.Equal(entries, If(Tables().Contains("OBJ30"), CInt(company.Query("SELECT count(*) FROM OBJ30").GetValue(0, 0)), 0))
    End Sub

    ''' <summary>
    ''' A U_UpType other than "1", or an entry of "0", makes the update succeed without creating
    ''' OBJ30, and U_UpType is still reset.
    ''' </summary>
    <Theory>
    <InlineData("2", "1")>
    <InlineData("1", "0")>
    Public Sub UpdateWithoutUpTypeOneAndAnEntryPostsNothing(upType As String, upEntry As String)
        Assert.Equal(0, UpdateSettings("upload", upType, upEntry))
        Assert.DoesNotContain("OBJ30", Tables())
        Assert.Equal("0", record.GetValue("U_UpType"))
        Assert.Equal("0", company.Query("SELECT U_UpType FROM [@C2060] WHERE Code = 'C2'").GetValue(0, 0))
    End Sub
End Class
