' Pushes order-status updates for one order type to a remote HTTP endpoint, and pulls new orders
' of another type from a remote endpoint into the local order tables. Both routines first require
' a registration row in modulename and a working internet connection, and write failures to text
' files through CreateTextFile. They rely on form-level state that the request helpers share:
' PostRequest and methodRequestGet fill mStrResponse, CheckStatusErr reads the last result and
' mStatusCode, and mJsonStr and mJArr hold the payload in transit. The status routine sends its
' results in batches and marks each sent order in pordercount. The import routine inserts each
' order inside a transaction and then posts one confirmation list back.
Imports System.IO
Imports Newtonsoft
Imports System.Web
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads pending orders from pordercount, derives each order's status from its Porder lines,
    ''' and posts the statuses in batches of 50. After each batch that is not stopped by an error
    ''' status, the orders in that batch are marked UpdateStatus 'Y'.
    ''' </summary>
    Private Sub OrdStatusRetailio(ByVal lBaseUrl As String)
        Dim lUrl As String = lBaseUrl & "/api/integrations/distributor-integration/updateOrderStatus"
        Dim dt As New DataTable
        Dim dr As OleDb.OleDbDataReader
        Dim rowCount As Integer = 0
        Dim data As String = ""
        Dim OrdStatusRow As String = ""
        Dim lorderno As String = ""
        Dim mOrderType As String = "RETAILIO"
        Dim updateOrderNo As String = ""
        Dim lQ As String = ""
        ' mMaxLimit is the running batch boundary (50, 100, 150…), and mOrdCount is the 1-based
        ' position of the current row among all the selected rows.
        Dim mMaxLimit As Integer = 50
        Dim mOrdCount As Integer = 1
        Dim mNumOfRecs As Integer = 0
        Dim lTag As String
        Dim lRemarks As String = ""
        Dim mOrderDt As String = ""
        Dim lTable As String = ""
        Dim lDbName As String = ""
        Dim isInvoice As Boolean = False
        Dim isProcess As Boolean = False
        Dim isFail As Boolean = False
        TimerAPI.Interval = mInterval

        Dim lOrdList = New List(Of DataMember.OrdersRetailio)
        ' Without a modulename row for this caption the routine logs to its own file and returns
        ' before any order is read.
        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='RETLO'")
        If Not dr.HasRows Then
            CreateTextFile("ErrlogREGISRETLO.txt", "You are not Registered with DorreTra.")
            dr.Close()
            Exit Sub
        End If
        dr.Close()
        Try

            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_" & mOrderType & "Inv1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" & mOrderType & "Inv2.txt", ex.Message)
            Exit Sub
        End Try

        Try
            ' With an admin database name, the {0} placeholders become "[name].dbo." and the query
            ' also keeps only accounts whose AlterCode starts with mCentralSaleUnit. With no name,
            ' lDbName stays empty and the tables resolve in the current database.
            If mAdminDbName <> "" Then
                lDbName = String.Format("[{0}].dbo.", mAdminDbName)
            End If
            If lDbName = "" Then
                ' Selects orders whose updatestatus is 'P', or whose status is anything but 'Y'
                ' while tag is 'P'.
                dt = gda.GetDataTable("select OrdNo,CustOrdNo,acno from pordercount  with(nolock)  where OrdType = '" & mOrderType & "' and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P'))")
            Else
                dt = gda.GetDataTable(String.Format("select p.OrdNo,p.CustOrdNo,p.acno from {0}pordercount P  with(nolock) inner join {0}acm a with(nolock) on p.acno=a.code   where p.OrdType = '" & mOrderType & "' and (p.updatestatus = 'P' or (p.updatestatus <> 'Y' and p.tag='P')) and LEFT(isnull(a.AlterCode,''),3)='" & mCentralSaleUnit & "'", lDbName))
            End If

            ' The total row count lets the last, partial batch be detected and sent.
            mNumOfRecs = dt.Rows.Count

            If mNumOfRecs = 0 Then
                Exit Sub
            End If

            For Each row As DataRow In dt.Rows
                Dim lInvlst As New List(Of DataMember.InvalidItemRetailio)
                Dim lOrd = New DataMember.OrdersRetailio()
                ' A CustOrdNo that CInt cannot convert throws into the outer Catch, and the
                ' remaining rows are not processed.
                lOrd.uniqueId = CInt(row("CustOrdNo"))
                lOrd.erpReferenceId = row("ordno")
                ' Every order number is collected here, including orders with no Porder lines, so
                ' those are also marked 'Y' with their batch.
                updateOrderNo = updateOrderNo & row("ordno").ToString().Trim & ","
                ' diff is the ordered quantity not received (qty - qtyrecd). It drives the bounced
                ' quantity for invoiced lines.
                dr = gda.ExecuteDataReader(String.Format("select isnull(PurVno,0) as invoiceNumber,tag,qtyrecd,qty,(qty-qtyrecd) as diff,itemc,isnull(remarks,'') as [remarks] from {0}Porder with(nolock)  where uid='" & mOrderType & "' and  OrdNo=" & row("ordno"), lDbName))
                If dr.HasRows Then
                    ' The flags are reset only for orders that have lines; orders without lines
                    ' never reach the status list.
                    isFail = False
                    isInvoice = False
                    isProcess = False
                    While dr.Read
                        Dim linvalid As New DataMember.InvalidItemRetailio
                        lTag = dr("tag").ToString.ToUpper
                        ' A 'D' line with negative qtyrecd bounces the full ordered qty. The
                        ' reason is the line's remarks, or "Qty Short" when the remarks are empty.
                        If lTag = "D" And CInt(dr("qtyrecd")) < 0 Then
                            lOrd.reason = IIf(dr("remarks").ToString() <> "", dr("remarks"), "Qty Short")
                            linvalid.distributorItemCode = dr("itemc")
                            linvalid.bouncedQuantity = dr("qty")
                            lInvlst.Add(linvalid)
                            ' The same list object is reassigned on each bounce, so all bounced
                            ' lines of the order end up in bouncedItems.
                            lOrd.bouncedItems = lInvlst
                            isFail = True
                        ElseIf lTag = "Y" Then
                            isInvoice = True
                            If CInt(dr("diff")) > 0 Then
                                linvalid.distributorItemCode = dr("itemc")
                                linvalid.bouncedQuantity = CInt(dr("diff"))
                                lInvlst.Add(linvalid)
                                lOrd.bouncedItems = lInvlst
                            End If

                            isFail = False
                        Else
                            ' Any other tag counts as not processed. qtyrecd of zero or less flags
                            ' failure, and each such line overwrites reason, so the last one read
                            ' wins.
                            isProcess = True
                            If CInt(dr("qtyrecd")) <= 0 Then
                                isFail = True
                            End If
                            lOrd.reason = "DO NOT PROCESSED " & IIf(dr("remarks") <> "", "[ " & dr("remarks").ToString() & " ]", "")
                        End If
                    End While

                    ' Precedence: any invoiced line gives "Invoiced"; otherwise an unprocessed
                    ' line plus a failure flag gives "Failed"; otherwise "Processed". Example: a
                    ' 'D' line with qtyrecd -1 and an 'N' line with qtyrecd 5 set isFail then
                    ' isProcess, so the order is "Failed".
                    lOrd.orderStatus = IIf(isInvoice, "Invoiced", IIf(isProcess And isFail, "Failed", "Processed"))
                    lOrdList.Add(lOrd)
                End If
                dr.Close()

                ' Posts when the count reaches the batch boundary or the last row, and only if the
                ' batch holds at least one order. The boundary moves on either way.
                If mOrdCount = mMaxLimit Or mOrdCount = mNumOfRecs Then
                    If lOrdList.Count > 0 Then
                        ' Null members are left out of the JSON, and the array is wrapped as
                        ' {"data": [...]}.
                        data = JsonConvert.SerializeObject(lOrdList, Formatting.None, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
                        mJsonStr = "{  ""data"" :" & data & "}"
                        mStrResponse = PostRequest(lUrl, mJsonStr, mOrderType)
                        ' When isErrRetailio is set, the response and the request are dumped to a
                        ' file named after the current row count.
                        If isErrRetailio Then
                            CreateTextFile("OrdStatus_RETAILIO_" & mOrdCount.ToString & ".json", mStrResponse & vbCrLf & mJsonStr)
                        End If
                        data = ""
                        ' An error status ends the run before this batch is marked 'Y', so these
                        ' orders are selected again next time. Earlier batches stay marked.
                        If CheckStatusErr() Then
                            CreateTextFile("Errlog_" & mOrderType & "Inv_" & mStatusCode.ToString & ".txt", mStrResponse)
                            Exit Sub
                        End If
                    End If

                    If updateOrderNo <> "" Then
                        ' The Substring drops the trailing comma left by the accumulation of order
                        ' numbers.
                        lQ = "update {0}pordercount set UpdateStatus = 'Y' where OrdType = '" & mOrderType & "' and Ordno in (" & updateOrderNo.Substring(0, Len(updateOrderNo) - 1) & ")"
                        gda.InsertUpdateDeleteRecord(String.Format(lQ, lDbName))
                    End If

                    lOrdList.Clear()
                    updateOrderNo = ""
                    mMaxLimit = mMaxLimit + 50
                End If
                mOrdCount += 1
            Next


        Catch ex As Exception
            CreateTextFile("Errlog_" & mOrderType & "Inv3.txt", ex.Message)
        Finally
            ' Finally also runs on the early Exit Sub paths inside this Try, such as no rows or an
            ' error status.
            dt.Dispose()
            GC.Collect()
            GC.WaitForFullGCComplete()
            GC.Collect()
            GC.WaitForFullGCComplete()
        End Try
    End Sub

    ''' <summary>
    ''' Fetches orders for mStkID, validates the chemist and each item, and inserts each order under
    ''' a transaction with a newly allocated order number. Each transaction gets a status of 1
    ''' (imported, with RefOrderID) or 3 (unknown chemist or duplicate). The statuses are posted to
    ''' the confirm URL, and the count of pending orders is then shown.
    ''' </summary>
    Private Sub OrderImportOG(ByVal lUrl As String)
        Dim dr As OleDb.OleDbDataReader
        Dim tran As OleDb.OleDbTransaction
        Dim dt As New DataTable
        Dim lcode, lItem, lCustOrdNo, lOrdRemarks, lRemarks As String
        Dim lQty As Integer
        Dim lFQty As Double
        Dim lRate, lSrate, lMrp As String
        Dim newOrdNo As Integer = 0
        Dim lDesc, lMobile, lEmailid As String
        Dim lErrStr As Integer = 0
        Dim ltttlamt As String
        Dim newRecord As Integer = 0
        Dim mBillDiscount As Integer = 0
        Dim exstOrdNo As Integer = 0
        Dim mFreeDiscAmtOrder As Double = 0
        Dim lDivcCustSame As String = "N"
        Dim mOrderDate As String = ""
        Dim mDayEndDate As Date
        Dim mType As String = "OG"
        Dim mOSchemeWise As String = ""
        Dim lOrdDate As String = ""
        Dim lOrderDetailupd As String = ""
        Dim mChainName As String = ""
        Dim url As String = ""
        Dim mOsQty As Integer = 0
        Dim mSchemeWise As String = ""
        Dim lOrderDetail As String = ""
        Dim lcomment As String = ""
        Dim lItemRemarks As String
        Dim mSchemeCd As String = ""
        Dim lSMCode As Integer = 0
        Dim mOrdpending As Integer = 0
        Dim lOrderValues As String = ""
        Dim lConfirmUrl As String = ""
        Dim lInsertSql As String

        Dim mStatus As Integer = 0
        lOrdRemarks = 0
        lRate = 0
        ltttlamt = ""
        lcode = ""
        lItem = ""
        lCustOrdNo = ""
        lQty = 0
        lFQty = 0
        lOrdRemarks = ""
        lRemarks = ""
        lMobile = ""
        lEmailid = ""
        lDesc = ""
        lItemRemarks = ""
        lcomment = ""
        Dim OrdStatus = New List(Of DataMember.OrdStatusOG)
        TimerAPI.Interval = mInterval
        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='OG-PO'")
        If Not dr.HasRows Then
            CreateTextFile("ErrlogREGISOG.txt", "You are not Registered with DorreTra.")
            dr.Close()
            Exit Sub
        End If
        dr.Close()

        url = lUrl & "/api/ERP_Services/GetOrders/" & mStkID
        lConfirmUrl = lUrl & "/api/ERP_Services/UpdateOGOrderStatusAfterImport"
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_Ord_" & mType & "1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & mType & "2.txt", ex.Message)
            Exit Sub
        End Try

        Try

            If Directory.Exists(Application.StartupPath & "\ErrLog\OrdDetails") = False Then
                Directory.CreateDirectory(Application.StartupPath & "\ErrLog\OrdDetails")
            End If

            ' On an error status the import is skipped and logged, but the pending-order count at
            ' the end still runs.
            mStrResponse = methodRequestGet(url, "", mType, "GET")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Ord_" & mType & "3_" & mStatusCode.ToString & ".txt", mStrResponse)
            Else
                mJArr = Newtonsoft.Json.Linq.JArray.Parse(mStrResponse)
                If mJArr.Count > 0 Then
                    If isErrOG Then CreateTextFile("Ord_OG_" & StringExt.Truncate(mJArr(0)("Transaction_No").ToString(), 20) & mJArr.Count.ToString & ".json", mStrResponse)
                    ' The day-end date is the day after info.Dayenddate, and a null value becomes
                    ' 01-01-2000. Values before 1 Jan 2015, including that default, fall back to
                    ' today's date.
                    dr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
                    If dr.HasRows Then
                        dr.Read()
                        If dr("dt") < "01-Jan-2015" Then
                            mDayEndDate = Format(Now, "dd-MMM-yy")
                        Else
                            mDayEndDate = dr("dt")
                        End If
                    End If
                    dr.Close()

                    For i As Integer = 0 To mJArr.Count - 1
                        Dim mOrderList As New DataMember.OrdStatusOG()
                        lOrderValues = ""
                        ' The transaction number is cut to 20 characters. That value is the
                        ' CustOrdNo used for duplicate detection and in the status report.
                        lCustOrdNo = StringExt.Truncate(mJArr(i)("Transaction_No").ToString(), 20)
                        lcode = mJArr(i)("ERPChemistID")
                        lOrdRemarks = mJArr(i)("Remarks").ToString

                        Dim lChemistOk As Boolean = False
                        ' The chemist ID must parse as an integer and exist in acm with slcd 'CL'.
                        ' Otherwise the order is reported with status 3 and skipped. newRecord
                        ' only receives the TryParse output.
                        If Integer.TryParse(lcode, newRecord) Then
                            mStrsql = "select * from acm with(nolock) where slcd='CL' and code='" & lcode & "'"
                            dr = gda.ExecuteDataReader(mStrsql)
                            lChemistOk = dr.HasRows
                        End If
                        If Not lChemistOk Then
                            mOrderList.Transaction_No = lCustOrdNo
                            mOrderList.Stockist_Client_id = mStkID
                            mOrderList.Status = 3
                            OrdStatus.Add(mOrderList)
                            dr.Close()
                            Continue For
                        End If
                        dr.Close()

                        Dim docDate As Date = mJArr(i)("Doc_Date")
                        mOrderDate = docDate.ToString(DateFormat)

                        ' A missing OrderDetails is treated as an empty array. That order then
                        ' builds no values and gets no status entry.
                        Dim jordd As JToken = If(mJArr(i)("OrderDetails"), New JArray)

                        For j As Integer = 0 To jordd.Count() - 1

                            lItem = jordd(j)("Stk_Prod_code")
                            lQty = jordd(j)("Qty")

                            lItemRemarks = jordd(j)("Remakrs").ToString()

                            Dim lItemOk As Boolean = False
                            ' Items that are not numeric, or not found in the item table, are
                            ' dropped from the order without any status being reported.
                            If Integer.TryParse(lItem, newRecord) Then
                                mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where code=" & lItem
                                dr = gda.ExecuteDataReader(mStrsql)
                                lItemOk = dr.HasRows
                            End If
                            If Not lItemOk Then
                                dr.Close()
                                Continue For
                            End If

                            dr.Read()
                            lSrate = dr("Srate").ToString()
                            lMrp = dr("Mrp").ToString()
                            dr.Close()

                            ' "$$$$" stands in for the order number, which is only allocated later
                            ' inside the transaction. Each tuple starts with a comma, rate takes
                            ' the item's Srate, and the free quantity stays 0.
                            lOrderValues = lOrderValues & ",(" & "$$$$" & ",'" & lCustOrdNo.Replace("'", "''") & "','" & mOrderDate & "','CL'," & lcode & "," & lItem & " ," & lQty & "," & lFQty &
                            "," & lMrp & "," & lSrate & ",'" & mType & "','N','" & mOrderDate & "','" & Format(Now(), "hh:mm tt") & "','" & lItemRemarks.Replace("'", "''") & "')"
                        Next

                        ' Only orders with at least one valid item are inserted.
                        If lOrderValues <> "" Then
                            Try
                                If db.State = ConnectionState.Closed Then
                                    Connect()
                                End If
                                tran = db.BeginTransaction

                                ' TABLOCKX on control serialises number allocation. The number is
                                ' max+1 and is written back in the same transaction; for example,
                                ' maxordno 41 gives order 42.
                                newOrdNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", tran)
                                gda.InsertUpdateDeleteRecord("update control set maxordno=" & newOrdNo, tran)
                                lOrderValues = lOrderValues.Replace("$$$$", newOrdNo)

                                ' The duplicate check runs after allocation and covers both
                                ' PorderCount and PorderCountUPD. On a duplicate, the rollback
                                ' also undoes the maxordno update.
                                mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & mType & "' and CustOrdNo='" & lCustOrdNo.Replace("'", "''") & "'" &
                              " Union " &
                              " select ordno from PorderCountUPD with(nolock) where OrdType='" & mType & "' and CustOrdNo='" & lCustOrdNo.Replace("'", "''") & "' "
                                dr = gda.ExecuteDataReader(mStrsql, tran)

                                If dr.HasRows Then
                                    mOrderList.Transaction_No = lCustOrdNo
                                    mOrderList.Stockist_Client_id = mStkID
                                    mOrderList.Status = 3
                                    OrdStatus.Add(mOrderList)
                                    dr.Close()
                                    lOrderValues = ""
                                    tran.Rollback()
                                    Continue For
                                End If

                                dr.Close()

                                ' Substring(1) removes the leading comma of the first tuple.
                                lInsertSql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & lOrderValues.Substring(1)

                                gda.InsertUpdateDeleteRecord(lInsertSql, tran)

                                mStrsql = "insert into pordercount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks)  values(" & newOrdNo & ",'" & mOrderDate & "'," & lcode & "," & lSMCode & ",'N','" & mType & "','" & Format(Now(), "hh:mm tt") & "','" & lCustOrdNo.Replace("'", "''") & "','" & Format(mDayEndDate, "dd-MMM-yy") & "','" & Format(Now(), "dd-MMM-yy") & "','" & lOrdRemarks.Replace("'", "''") & "')"
                                gda.InsertUpdateDeleteRecord(mStrsql, tran)

                                ' The order amount is the sum of qty*rate over the inserted lines.
                                ' For example, lines of 3×10 and 1×5 give 35.
                                gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & newOrdNo & " and po.odt='" & mOrderDate & "' and po.Ordtype='" & mType & "'", tran)

                                tran.Commit()

                                ' Status 1 with the new order number is recorded only after a
                                ' successful commit.
                                mOrderList.Transaction_No = lCustOrdNo
                                mOrderList.Stockist_Client_id = mStkID
                                mOrderList.Status = 1
                                mOrderList.RefOrderID = newOrdNo
                                OrdStatus.Add(mOrderList)

                            Catch ex As Exception
                                ' On failure the SQL and the transaction number are logged, and
                                ' the transaction is rolled back while it still has a connection.
                                ' The order gets no status entry.
                                If Not IsDBNull(tran) Then
                                    CreateTextFile("Errlog_Ord_" & mType & "4_Err.txt", mStrsql & vbCrLf & lCustOrdNo & vbCrLf & ex.Message)
                                    If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                                End If
                            End Try
                        End If
                    Next
                    ' All statuses go out in one POST. A failed response is only logged, and the
                    ' inserted orders remain.
                    If OrdStatus.Count > 0 Then
                        mJsonStr = JsonConvert.SerializeObject(OrdStatus)
                        If isErrOG Then CreateTextFile("Ord_OG_" & OrdStatus.Count() & ".json", mStrResponse & vbCrLf & mJsonStr)
                        mStrResponse = PostRequest(lConfirmUrl, mJsonStr, mType)
                        mJsonStr = ""
                        If CheckStatusErr() Then
                            CreateTextFile("Errlog_Ord_" & mType & "6_" & mStatusCode.ToString & ".txt", mStrResponse)
                        End If
                    End If
                End If

            End If
            ' Counts orders of this type that still have tag 'N' and are not updated. If any
            ' exist, a notification is shown and the calling thread sleeps for 20 seconds.
            mOrdpending = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & mType & "' and updatestatus <> 'Y' and tag='N'")
            If mOrdpending > 0 Then
                ShowNotify("Total " & mOrdpending & " Order Pending from " & mType, 25000)
                Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & mType & "7.txt", ex.Message)
        End Try
    End Sub
End Class
