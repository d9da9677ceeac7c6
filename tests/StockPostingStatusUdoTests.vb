''' <summary>
''' Drives StockPostingStatusUdo through C2055 records. Add and Update must reset U_UpType to "0",
''' and a successful update copies the trimmed Status and U_UpType onto C2050 posting 1. The
''' theories list the inputs that leave that posting at "O,0".
''' </summary>
Public Class StockPostingStatusUdoTests
    ' C2055 is the code chosen for the object that StockPostingStatusUdo extends.
    Private ReadOnly company As Company = Host.NewCompany()
    Private ReadOnly record As BusinessObject = company.CreateBusinessObject("C2055", New StockPostingStatusUdo())

    <Fact>
    Public Sub AddResetsUpType()
        record.SetValue("U_UpType", "3")
        Assert.Equal(0, record.Add(True))
        Assert.Equal("0", record.GetValue("U_UpType"))
    End Sub

    <Fact>
    Public Sub UpdateCopiesTrimmedStatusOntoThePosting()
        ' "  C  " is saved on the posting as "C", and the posting keeps U_UpType "2" even though
        ' the record itself reads "0".
        Assert.Equal(0, LoadAndUpdate(record, "DocEntry", "1", "U_UpType", "2", "U_ToEntry", "1", "U_ToEntry1", "1", "Status", "  C  "))
        Assert.Equal("C,2", Text(company.Query("SELECT Status, U_UpType FROM [@C2050] WHERE DocEntry = 1")))
        Assert.Equal("0", record.GetValue("U_UpType"))
    End Sub

    ''' <summary>
    ''' In the two -10 cases the posting is missing: DocEntry 9 does not exist, or B2061 has been
    ''' emptied. These cases keep U_UpType and set U_Confirm "Y". The other cases return 0, with
    ''' U_Confirm depending on the inputs.
    ''' </summary>
    <Theory>
    <InlineData("", "2", "9", "1", -10, "W191001 没有查询到库存分录过账！", "2", "Y")>
    <InlineData("DELETE FROM [@B2061]", "4", "1", "1", -10, "W191001 没有查询到库存分录过账(明细表1)！", "4", "Y")>
    <InlineData("", "5", "0", "1", 0, Nothing, "0", "N")>
    <InlineData("", "3", "1", "0", 0, Nothing, "0", "N")>
    <InlineData("", "1", "1", "1", 0, Nothing, "0", "Y")>
    Public Sub PostingIsLeftUnchanged(fault As String, upType As String, toEntry As String, toEntry1 As String,
                                      expected As Integer, expectedError As String, upTypeAfter As String, confirm As String)
        If fault <> "" Then company.RunScript(fault)
        Assert.Equal(expected, LoadAndUpdate(record, "DocEntry", "1", "U_UpType", upType, "U_ToEntry", toEntry, "U_ToEntry1", toEntry1, "Status", "C"))
        If expectedError Is Nothing Then Assert.Empty(record.Errors) Else Assert.Equal({expectedError}, record.Errors)
        Assert.Equal("O,0", Text(company.Query("SELECT Status, U_UpType FROM [@C2050] WHERE DocEntry = 1")))
        Assert.Equal(upTypeAfter, record.GetValue("U_UpType"))
        Assert.Equal(confirm, record.GetValue("U_Confirm"))
    End Sub

    ''' <summary>
    ''' Each handler type is created through Activator and added as a C2050 record. Reloading it by
    ''' key must give back DocEntry 2 with the Status and U_UpType that were set.
    ''' </summary>
    <Theory>
    <InlineData(GetType(DataInitHandlerOne))>
    <InlineData(GetType(DataInitHandlerTwo))>
    <InlineData(GetType(DataInitHandlerThree))>
    Public Sub DataInitHandlerLeavesTheRecordUnchanged(handler As Type)
        Dim posting = company.CreateBusinessObject("C2050", CType(Activator.CreateInstance(handler), UDOExt))
        posting.SetValue("Status", "O")
        posting.SetValue("U_UpType", "1")
        Assert.Equal(0, posting.Add(True))
        Dim saved = company.CreateBusinessObject("C2050")
        Assert.Equal(0, saved.GetByKey(posting.GetValue("DocEntry"), 1))
        Assert.Equal("2,O,1", saved.GetValue("DocEntry") & "," & saved.GetValue("Status") & "," & saved.GetValue("U_UpType"))
    End Sub
End Class
