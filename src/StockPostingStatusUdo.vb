' After a record is added, U_UpType is reset to "0". After an update with U_UpType 2 to 5 and
' positive U_ToEntry and U_ToEntry1, the handler loads a C2050 object by U_ToEntry. It then runs
' three B2060 queries on DocEntry U_ToEntry1, copies this record's Status and U_UpType onto the
' loaded object, and saves it. Any failure sets ErrorID to -10, sets BubbleEvent to False and
' returns early, so the final reset is skipped.
Imports A0020.ut_Com
Imports boUDOExt

Public NotInheritable Class StockPostingStatusUdo
    Inherits boUDOExt.UDOExt

    Private Sub StockPostingStatusUdo_OnAdd(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnAdd
        If BeforeAction = True Then
        Else
            ' Runs only in the after-add phase, so a newly added record ends with U_UpType "0".
            MyBusinessObject.SetValue("U_UpType", "0")
        End If
    End Sub

    Private Sub StockPostingStatusUdo_OnUpdate(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        If BeforeAction = True Then
        Else
            ' Only codes "2" through "5" push values onto the linked posting; any other code goes
            ' straight to the final reset.
            Dim upType As String = MyBusinessObject.GetValue("U_UpType")
            Dim toEntry As Integer
            ' A missing or non-numeric value leaves toEntry at 0.
            Int32.TryParse(MyBusinessObject.GetValue("U_ToEntry"), toEntry)
            Dim toEntry1 As Integer
            ' Parsed the same way as U_ToEntry: a blank or non-numeric value gives 0, which routes
            ' to the U_Confirm branch.
            Int32.TryParse(MyBusinessObject.GetValue("U_ToEntry1"), toEntry1)
            If upType = "2" Or upType = "3" Or upType = "4" Or upType = "5" Then
                ' For example, U_ToEntry 15 with U_ToEntry1 0 fails this test, so U_Confirm
                ' becomes "N" and nothing is pushed.
                If toEntry > 0 And toEntry1 > 0 Then
                    Dim ret As Integer
                    Dim dagPosting As DataAccessGate
                    ' Released in Finally, so every exit from the Try block frees it, including
                    ' the early Returns.
                    Dim boPosting As BusinessObject = MyBusinessObject.CreateBusinessObject("C2050")
                    Try
                        ret = boPosting.GetByKey(CStr(toEntry), 1)
                        ' A GetByKey result of 0 or -1025 counts as found; any other result fails
                        ' the update with ErrorID -10.
                        If ret = 0 Or ret = -1025 Then
                            Dim strState As String = MyBusinessObject.GetValue("Status")
                            ' Status is trimmed only when present, so a null or empty value is
                            ' written through unchanged.
                            If Not String.IsNullOrEmpty(strState) Then
                                strState = strState.Trim()
                            End If
                            dagPosting = boPosting.GetDAG(et_ArrayOffset.eao_ArrayBase1)
                            ' All three B2060 views are filtered on U_ToEntry1, and each query
                            ' must return 0 before anything is written.
                            Dim dagDoc = boPosting.GetDAG("B2060", et_ArrayOffset.eao_ArrayBase1)
                            Dim dagDocDetail1 = boPosting.GetDAG("B2060", et_ArrayOffset.eao_ArrayBase12)
                            Dim dagDocDetail2 = boPosting.GetDAG("B2060", et_ArrayOffset.eao_ArrayBase13)
                            dagDoc.AddStaticCondition("DocEntry", et_QRYOpType.qot_EQUAL, Convert.ToString(toEntry1))
                            ret = dagDoc.DoQuery()
                            If ret <> 0 Then
                                ErrorID = -10
                                BubbleEvent = False
                                MyBusinessObject.SetError("W191001", "没有查询到库存分录过账！")
                                Return
                            End If
                            dagDocDetail1.AddStaticCondition("DocEntry", et_QRYOpType.qot_EQUAL, Convert.ToString(toEntry1))
                            ret = dagDocDetail1.DoQuery()
                            If ret <> 0 Then
                                ErrorID = -10
                                BubbleEvent = False
                                MyBusinessObject.SetError("W191001", "没有查询到库存分录过账(明细表1)！")
                                Return
                            End If
                            dagDocDetail2.AddStaticCondition("DocEntry", et_QRYOpType.qot_EQUAL, Convert.ToString(toEntry1))
                            ret = dagDocDetail2.DoQuery()
                            If ret <> 0 Then
                                ErrorID = -10
                                BubbleEvent = False
                                MyBusinessObject.SetError("W191001", "没有查询到库存分录过账(明细表2)！")
                                Return
                            End If

                            '更新数据
                            dagPosting.SetValue("Status", strState)
                            dagPosting.SetValue("U_UpType", upType)
                            ' Saves the loaded object; a nonzero result cancels this update with
                            ' ErrorID -10 but records no message.
                            ret = boPosting.Update(True)
                            If ret <> 0 Then
                                ErrorID = -10
                                BubbleEvent = False
                                Return
                            End If
                        Else
                            ErrorID = -10
                            BubbleEvent = False
                            MyBusinessObject.SetError("W191001", "没有查询到库存分录过账！")
                            Return
                        End If
                    Catch ex As Exception
                        ' An exception from loading, querying or saving becomes a -10 error that
                        ' carries the full exception text.
                        ErrorID = -10
                        BubbleEvent = False
                        MyBusinessObject.SetError("W191001", ex.ToString)
                        Return
                    Finally
                        boPosting.ReleaseObject()
                    End Try
                Else
                    MyBusinessObject.SetValue("U_Confirm", "N")
                End If
            End If

            ' Reached only on paths that do not return early, so a failed push leaves U_UpType as
            ' it was submitted.
            MyBusinessObject.SetValue("U_UpType", "0")
        End If
    End Sub

End Class
