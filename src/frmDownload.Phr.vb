#Region "Imports"

Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

#End Region

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

#Region "PHR Order"
    Public Sub OrderImportPHR(Optional ByVal lUrl As String = "")
        Dim mInsStr As String = ""
        Dim mCustCode As Integer = 0
        Dim odt As Date
        Dim i As Integer = 1
        Dim newOrdNo As Integer = 0
        Dim mItemCode As Long = 0
        Dim mTrans As OleDb.OleDbTransaction
        Dim mitemp As Long = 0
        Dim dr As OleDbDataReader
        Dim CustOrdNo As String = ""
        Dim lQty As Double = 0
        Dim lFreeQty As Double = 0
        Dim mSmanCode As Integer = 0
        Dim mPendingOrders As Integer = 0
        Dim pAmt As String = ""
        Dim pMrp As String = ""
        Dim mTag As String = "PHR"
        Dim OrdDt As String
        Dim lRemarks As String
        Dim lItemRemarks As String
        Dim mFirmFound As Boolean = False
        Dim lsORD As New List(Of DataMember.OrdStatusPHR)
        Dim orStatus As DataMember.OrdStatusPHR
        ' Sets the API timer interval to mInterval first, so the reset applies even when the
        ' registration check below ends the run early.
        TimerAPI.Interval = mInterval
        ' The import runs only when modulename has a row whose upper-cased caption is PHRCK;
        ' without it an error log is written and nothing else happens.
        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='PHRCK'")
        If Not dr.HasRows Then
            CreateTextFile("ErrlogREGISPHR.txt", "You are not Registered with DorreTra.")
            dr.Close()
            Return
        End If
        dr.Close()
        Try
            ' The PO folder holds the downloaded JSON and any order files placed there for import
            ' without a URL, so it has to exist before it is written to or listed.
            If Not Directory.Exists(Application.StartupPath + "\\PO") Then
                Directory.CreateDirectory(Application.StartupPath + "\\PO")
            End If
            Dim mResponseStr As String = ""
            If lUrl <> "" Then
                Try
                    ' Connectivity is checked only when a URL is given; a failed check or an
                    ' exception logs and exits before any file in PO is processed.
                    If Not CheckForInternetConnection() Then
                        CreateTextFile("Errlog_" + mTag + "ORD_1.txt", "No Internet Connectivity !!! Try later !")
                        Exit Sub
                    End If
                Catch ex As Exception
                    CreateTextFile("Errlog_" + mTag + "ORD_2.txt", ex.Message)
                    Exit Sub
                End Try
                mResponseStr = PostRequest(lUrl, "", "PHR")
                ' CheckStatusErr reads the shared state left by PostRequest; on error the status
                ' code becomes part of the log name, so a status of 500 gives
                ' Errlog_PHRORD_500.txt.
                If CheckStatusErr() Then
                    CreateTextFile("Errlog_" + mTag + "ORD_" + mStatusCode.ToString + ".txt", mStrResponse)
                    Exit Sub
                End If
                ' An empty response writes no file, but .json files already in PO are still
                ' processed below.
                If mResponseStr <> "" Then
                    File.WriteAllText(Application.StartupPath & "\\PO\\" & "PHROrdJson.json", mResponseStr)
                End If
            End If

            ' Every .json file in PO is processed, not only the one just saved, so a file that
            ' failed to parse on an earlier run is tried again.
            Dim allfiles As String() = Directory.GetFiles(Application.StartupPath & "\\PO" & "", "*.json")
            ' odt is the day after the last day-end date, falling back to 2000-01-01 when
            ' Dayenddate is null, and is later stored as DayEndDate on each new PorderCount row.
            dr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
            If dr.HasRows Then
                dr.Read()
                ' Any value before 2015, including the 2000 fallback, is replaced with today's
                ' date.
                If dr("dt") < "01-Jan-2015" Then
                    'for ignore older date issue in old application
                    odt = Format(Now, "dd-MMM-yy")
                Else
                    odt = CDate(dr("dt"))
                End If
            End If
            dr.Close()

            For Each subfile As String In allfiles
                Try
                    mResponseStr = File.ReadAllText(subfile)
                    ' mJArr is a shared field; each element is one order whose OrderDetails array
                    ' holds its item lines.
                    mJArr = JArray.Parse(mResponseStr)
                    If mJArr.Count > 0 Then
                        mInsStr = ""
                        For i = 0 To mJArr.Count - 1
                            orStatus = New DataMember.OrdStatusPHR
                            mFirmFound = False
                            ' The order number is cut to 20 characters, and this truncated value
                            ' is the key for the duplicate check and for PorderCount.CustOrdNo.
                            CustOrdNo = StringExt.Truncate(mJArr(i)("OrderNo").ToString, 20)
                            mInsStr = ""
                            ' In URL mode the account comes from PartyCode and item codes from
                            ' ItemDetailId; in file mode from VendorCode and Itemcode.
                            mCustCode = IIf(lUrl <> "", mJArr(i)("PartyCode"), mJArr(i)("VendorCode"))
                            ' In file mode the order is dated today, not with its OrderDate.
                            OrdDt = IIf(lUrl <> "", Convert.ToDateTime(mJArr(i)("OrderDate")).ToString(DateFormat), Now.ToString(DateFormat))
                            lRemarks = mJArr(i)("Remarks").ToString()
                            ' An empty SalesmanCode is stored as salesman 0.
                            mSmanCode = If(mJArr(i)("SalesmanCode").ToString() = "", 0, mJArr(i)("SalesmanCode"))
                            ' A missing OrderDetails is treated as an empty array, so the order
                            ' builds no item rows.
                            Dim mitems As JToken = If(mJArr(i)("OrderDetails"), New JArray)
                            ' Builds one VALUES tuple per known item; the $$$$ placeholder stands
                            ' for the order number, which is only allocated inside the
                            ' transaction.
                            For mD = 0 To mitems.Count - 1
                                mItemCode = IIf(lUrl <> "", mitems(mD)("ItemDetailId"), mitems(mD)("Itemcode"))
                                lQty = mitems(mD)("Qty")
                                lFreeQty = mitems(mD)("Free")
                                lItemRemarks = mitems(mD)("ItemWiseRemarks")
                                ' Item codes that do not fit a 32-bit integer are skipped without
                                ' affecting the rest of the order.
                                If Not Int32.TryParse(mItemCode, mitemp) Then
                                    dr.Close()
                                    Continue For
                                End If
                                mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where code=" & mItemCode
                                dr = gda.ExecuteDataReader(mStrsql)
                                ' One unknown item code marks the whole order as handled: it is
                                ' not inserted, and in URL mode it is reported as Failed unless it
                                ' already exists.
                                If Not dr.HasRows Then
                                    mFirmFound = True
                                    dr.Close()
                                Else
                                    dr.Read()
                                    pAmt = dr("Srate").ToString()
                                    pMrp = dr("Mrp").ToString()
                                    dr.Close()
                                    ' Rate and MRP come from the item master, not from the JSON;
                                    ' the tuple's column order matches the porder insert below,
                                    ' with Slcd 'CL', Uid PHR and Tag 'N'.
                                    mInsStr = mInsStr & "($$$$,'" & Replace(StringExt.Truncate(CustOrdNo, 20), "'", "''") & "','" & OrdDt & "','CL'," & mCustCode & "," & mItemCode & " ," & lQty & "," & lFreeQty & "," & pMrp & "," & pAmt & ",'" & mTag & "','N','" & OrdDt & "','" & Format(Now, "hh:mm tt") & "','" & Replace(lItemRemarks, "'", "''") & "'),"
                                End If
                            Next
                            ' Looks for the order number in both PorderCount and PorderCountUPD; a
                            ' match marks the order as already imported and keeps its stored order
                            ' date for the status report.
                            mStrsql = "select ordno,Odt from PorderCount with(nolock) where OrdType='" + mTag + "' and CustOrdNo='" + Replace(CustOrdNo, "'", "''") + "' Union  select ordno,Odt from PorderCountUPD with(nolock) where OrdType='" + mTag + "' and CustOrdNo='" + Replace(CustOrdNo, "'", "''") + "' "
                            dr = gda.ExecuteDataReader(mStrsql)
                            Dim OrdDt1 As String = ""
                            If dr.HasRows Then
                                dr.Read()
                                OrdDt1 = (Convert.ToDateTime(dr("Odt")).ToString(DateFormat))
                                mFirmFound = True
                                dr.Close()
                            End If
                            dr.Close()
                            ' In file mode, duplicates and orders with unknown items are skipped
                            ' silently, with no status entry.
                            If mFirmFound And lUrl = "" Then Continue For
                            ' An order that already exists is reported Uploaded with its stored
                            ' Odt; an order with an unknown item and no existing record is
                            ' reported Failed with the current time.
                            If mFirmFound Then
                                orStatus.FirmId = gBranchCode
                                orStatus.OrderNo = CustOrdNo
                                orStatus.Status = IIf(OrdDt1 <> "", "Uploaded", "Failed")
                                orStatus.UploadDate = IIf(OrdDt1 <> "", OrdDt1, Now.ToString("yyyy-MM-dd HH:mm:ss"))
                                lsORD.Add(orStatus)
                            Else
                                ' An order with no usable item lines produces no SQL and no status
                                ' entry.
                                If mInsStr <> "" Then
                                    Try
                                        If db.State = ConnectionState.Closed Then
                                            Connect()
                                        End If
                                        ' Number allocation, both inserts and the amount update
                                        ' share one transaction, so a failure also undoes the
                                        ' maxordno increment.
                                        mTrans = db.BeginTransaction
                                        ' TabLockx keeps control exclusively locked until commit,
                                        ' so two imports cannot get the same number; a maxordno of
                                        ' 41 gives order 42.
                                        newOrdNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", mTrans)
                                        gda.InsertUpdateDeleteRecord("update control set maxordno=" & newOrdNo, mTrans)
                                        mInsStr = mInsStr.Replace("$$$$", newOrdNo)
                                        ' The substring drops the trailing comma left by the last
                                        ' tuple.
                                        mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " + mInsStr.Substring(0, Len(mInsStr) - 1)
                                        gda.InsertUpdateDeleteRecord(mStrsql, mTrans)
                                        mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks)  values(" & newOrdNo & ",'" + OrdDt + "'," & mCustCode & "," & mSmanCode & ",'N','" + mTag + "','" + Format(Now, "hh:mm tt") + "','" & Replace(StringExt.Truncate(CustOrdNo, 20), "'", "''") & "','" & Format(odt, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "','" & Replace(lRemarks, "'", "''") & "')"
                                        gda.InsertUpdateDeleteRecord(mStrsql, mTrans)
                                        ' Sets PorderCount.amt to the sum of qty*rate over the
                                        ' porder lines with the same ordno and odt, so it must run
                                        ' after the line insert.
                                        gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & newOrdNo & " and po.odt='" & OrdDt & "' and po.Ordtype='" & mTag & "'", mTrans)
                                        mTrans.Commit()

                                        ' The Uploaded status is added only after a successful
                                        ' commit.
                                        orStatus.FirmId = gBranchCode
                                        orStatus.OrderNo = CustOrdNo
                                        orStatus.Status = "Uploaded"
                                        orStatus.UploadDate = Now.ToString("yyyy-MM-dd HH:mm:ss")
                                        lsORD.Add(orStatus)

                                    Catch ex1 As Exception
                                        If Not IsDBNull(mTrans) Then
                                            CreateTextFile("Errlog_" + mTag + "Err.txt", mStrsql + vbCrLf + CustOrdNo + vbCrLf + ex1.Message)
                                            If mTrans IsNot Nothing AndAlso mTrans.Connection IsNot Nothing Then mTrans.Rollback()
                                        End If
                                        CreateTextFile("Errlog_" + mTag + "1.txt", ex1.Message)
                                    End Try
                                End If
                                mInsStr = ""
                            End If
                        Next
                        ' Statuses are posted once per file, after all of its orders, and the list
                        ' is cleared so the next file starts empty.
                        If lsORD.Count > 0 And lUrl <> "" Then
                            'Submit API
                            mJsonStr = JsonConvert.SerializeObject(lsORD, Formatting.None, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
                            ' After the loop i equals the order count, so a three-order file dumps
                            ' Ord_PHR_3.json; the dump holds the previous response text and the
                            ' payload.
                            If isErrPHR Then CreateTextFile("Ord_PHR_" & i & ".json", mStrResponse + vbCrLf + mJsonStr)
                            mStrResponse = PostRequest(mUrlPHR & "/UpdateOrderStatus", mJsonStr, mTag)
                            mJsonStr = ""
                            lsORD.Clear()
                            ' A posting error is only logged; the file is still deleted below.
                            If CheckStatusErr() Then
                                CreateTextFile("Errlog_Ord_" + mTag + "6_" + mStatusCode.ToString + ".txt", mStrResponse)
                            End If
                        End If
                    End If
                    ' The file is deleted even if some of its orders failed to insert; only an
                    ' exception earlier in the loop body, caught below, leaves it in place.
                    Try
                        File.Delete(subfile)
                    Catch ex As Exception
                        CreateTextFile("Errlog_" + mTag + "2.txt", ex.Message)
                    End Try
                Catch ex As Exception
                    CreateTextFile("Errlog_" + mTag + "3.txt", CustOrdNo + vbCrLf + ex.Message)
                End Try
            Next
            ' Counts PHR orders still at tag 'N' with updatestatus other than 'Y' and shows a
            ' notice for them.
            mPendingOrders = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" + mTag + "' and updatestatus <> 'Y' and tag='N'")
            If mPendingOrders > 0 Then
                ShowNotify("Total " & mPendingOrders & " Order Pending from " & mTag, 25000)
                ' Blocks the calling thread for 20 seconds while the 25-second notice is shown.
                Threading.Thread.Sleep(20000)
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" + mTag + "3.txt", ex.Message)
        Finally
            ' Clears the shared JSON string on every exit path from the try block.
            mJsonStr = ""
        End Try
    End Sub

    ''' <summary>
    ''' Reports processing status for PHR orders: each qualifying PorderCount row becomes one status
    ''' entry built from its porder lines, the whole list is posted to lUrl, and on success those
    ''' orders are marked as updated.
    ''' </summary>
    Private Sub OrdStatusPHR(lUrl As String)
        Dim dt As New DataTable
        Dim dr As OleDb.OleDbDataReader
        Dim mJsonStr2 As String = ""
        Dim mTag As String = "PHR"
        Dim mStatus As String = ""
        Dim mTotRecd As Integer = 0
        Dim mOrdStr As String = ""
        Dim mOrdStr1 As String = ""
        Dim mIsPartial As Boolean = False
        Dim mIsPending As Boolean = False
        TimerAPI.Interval = mInterval
        Dim lsInv As New List(Of DataMember.OrdStatusPHR)

        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='PHRCK'")
        If Not dr.HasRows Then
            CreateTextFile("Errlog" + mTag + ".txt", "You are not Registered with DorreTra.")
            dr.Close()
            Exit Sub
        End If
        dr.Close()
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_" + mTag + "Inv1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" + mTag + "Inv2.txt", ex.Message)
            Exit Sub
        End Try
        Try
            ' Selects PHR orders flagged 'P', or not yet 'Y' with tag P or D.
            dt = gda.GetDataTable("select Acno,OrdNo,CustOrdNo,Odt,mTime,Amt,PurVno,PurVdt from pordercount  with(nolock)  where OrdType = '" + mTag + "' and (updatestatus = 'P' or (updatestatus <> 'Y' and tag in('P','D')))")
            mTotRecd = dt.Rows.Count
            If mTotRecd = 0 Then Exit Sub
            For Each dw As DataRow In dt.Rows
                Dim orderStatus As New DataMember.OrdStatusPHR
                Dim lsItm As New List(Of DataMember.OrdDetailsPHR)
                orderStatus.FirmId = gBranchCode
                orderStatus.OrderNo = dw("CustOrdNo")
                orderStatus.PartyCode = dw("Acno")
                ' The order date is the Odt date joined with the stored mTime text.
                orderStatus.OrderDate = CDate(dw("Odt")).ToString("yyyy-MM-dd") & " " & dw("mTime").ToString
                mOrdStr = mOrdStr & dw("ordno").ToString.Trim & ","
                ' The left join keeps lines whose item is missing; their null name becomes an
                ' empty string.
                dr = gda.ExecuteDataReader("select i.name as [ItemName], p.tag,p.qtyrecd,p.qty,(p.qty-p.qtyrecd) as diff ,p.itemc,convert(decimal(18,2),p.Srate) as [Rate],convert(decimal(18,2),p.MRP) as [Mrp],isnull(p.remarks,'') as [remarks] from Porder p  with(nolock) left join Item i with(nolock) on i.code=p.itemc  where p.uid='" + mTag + "' and  p.OrdNo=" & dw("ordno"))
                If dr.HasRows Then
                    ' The flags are reset for each order and decide the order-level status below.
                    mIsPartial = False
                    mIsPending = False
                    Do While dr.Read()
                        Dim orDetailsPHR As New DataMember.OrdDetailsPHR
                        orDetailsPHR.Item = dr("ItemName").ToString()
                        orDetailsPHR.ItemDetailId = dr("itemc").ToString()
                        orDetailsPHR.OrderedQty = dr("qty").ToString
                        mStatus = dr("tag").ToString().ToUpper
                        ' A line tagged D with a negative received quantity is reported with zero
                        ' quantity and prices; a D line with a quantity of zero or more falls to
                        ' the final branch and counts as pending.
                        If mStatus = "D" And CInt(dr("qtyrecd")) < 0 Then
                            'Full or Partial Delete
                            orDetailsPHR.ProcessedQty = "0"
                            orDetailsPHR.ProcessedMRP = "0.00"
                            orDetailsPHR.ProcessedPTR = "0.00"
                            lsItm.Add(orDetailsPHR)
                            orderStatus.OrderDetails = lsItm
                        ElseIf mStatus = "Y" Then
                            'For partial Invoice
                            mIsPartial = True
                            'If qty is mismatched then upload as partial invoice
                            If CInt(dr("diff")) > 0 Then
                                orDetailsPHR.ProcessedQty = dr("qtyrecd").ToString
                                orDetailsPHR.ProcessedMRP = dr("Mrp").ToString
                                orDetailsPHR.ProcessedPTR = dr("Rate").ToString
                                lsItm.Add(orDetailsPHR)
                                orderStatus.OrderDetails = lsItm
                            Else
                                orDetailsPHR.ProcessedQty = dr("qtyrecd").ToString
                                orDetailsPHR.ProcessedMRP = dr("Mrp").ToString
                                orDetailsPHR.ProcessedPTR = dr("Rate").ToString
                                lsItm.Add(orDetailsPHR)
                                orderStatus.OrderDetails = lsItm
                            End If
                        Else
                            ' Lines with any other tag are reported as unprocessed and make the
                            ' order Pending unless another line is invoiced.
                            mIsPending = True
                            orDetailsPHR.ProcessedQty = "0"
                            orDetailsPHR.ProcessedMRP = "0.00"
                            orDetailsPHR.ProcessedPTR = "0.00"
                            lsItm.Add(orDetailsPHR)
                            orderStatus.OrderDetails = lsItm
                        End If
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                    Continue For
                End If
                ' Invoiced wins over Pending, which wins over Deleted; an order with lines tagged
                ' Y and N is Invoiced.
                orderStatus.Status = IIf(mIsPartial, "Invoiced", IIf(mIsPending, "Pending", "Deleted"))
                If mIsPartial Then
                    ' The purchase voucher number and date are sent only for invoiced orders.
                    orderStatus.InvoiceNo = dw("PurVno").ToString
                    orderStatus.InvoiceDate = CDate(dw("PurVdt")).ToString("yyyy-MM-dd")
                Else
                    orderStatus.InvoiceNo = ""
                    orderStatus.InvoiceDate = ""
                End If
                lsInv.Add(orderStatus)
            Next
            If lsInv.Count > 0 Then
                mJsonStr2 = JsonConvert.SerializeObject(lsInv, Formatting.None, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
                mStrResponse = PostRequest(lUrl, mJsonStr2, mTag)
                ' The debug dump is named after the number of orders, so five orders give
                ' OrdStatus_PHR_5.json.
                If isErrPHR Then CreateTextFile("OrdStatus_" + mTag + "_" & lsInv.Count & ".json", mStrResponse + vbCrLf + mJsonStr)
                mJsonStr2 = ""
                ' On an HTTP error the method exits before marking, so the same orders are
                ' selected and sent again on the next call.
                If CheckStatusErr() Then
                    CreateTextFile("Errlog_" + mTag + "Inv_" + mStatusCode.ToString + ".txt", mStrResponse)
                    Exit Sub
                End If
            End If
            If mOrdStr <> "" Then
                ' Drops the trailing comma, so "12,15," becomes "12,15"; this update runs outside
                ' any transaction.
                mOrdStr1 = "update pordercount set UpdateStatus = 'Y' where OrdType = '" + mTag + "' and Ordno in (" + mOrdStr.Substring(0, Len(mOrdStr) - 1) + ")"
                gda.InsertUpdateDeleteRecord(mOrdStr1)
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" + mTag + "Inv3.txt", ex.Message)
        End Try
    End Sub

#End Region

End Class
