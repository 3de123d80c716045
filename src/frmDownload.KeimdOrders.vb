' Imports orders for the KEIMD partner from a web service into the local purchase-order tables and
' reports each order's outcome back; a second routine later pushes status changes of those stored
' orders. Both routines first require a KEIMD row in modulename and a working internet connection.
' They share form-level fields such as gda, mStrResponse, mStrsql and mStatusCode with the request
' helpers, so a response must be checked before the next request overwrites it. Imported orders
' become porder lines plus one pordercount header, and OrdStatus_DORSARIO reads those same rows
' back by OrdType, uid and OrdNo to build its status list.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Threading
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO.StringWriter
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fetches the GetOrders JSON array, checks each order's customer and items against acm and
    ''' item, writes each valid order in its own transaction, and posts per-order and
    ''' per-missing-item results to UpdateOrders. Failures are only written to log files through
    ''' CreateTextFile; nothing is thrown to the caller.
    ''' </summary>
    Private Sub OrderImport_DORSARIO(lUrl As String)
        Dim DayendDate As Date
        Dim dbTrans As OleDbTransaction = Nothing
        Dim dR As OleDbDataReader
        Dim tDt As New DataTable
        Dim custcode, orderNo As String
        Dim FQty As Double
        Dim itc, mrp, SAC, orderdt As String
        Dim maxordNo As Integer = 0
        Dim customerdetails, ordersUrl As String
        Dim Qty As Integer
        Dim mPack, ErrMsg As String
        Dim smanCd As Integer = 0
        Dim rate, CustcodeBill, updateUrl, ordValues, tmpsql As String
        Dim ToProcessCnt As Integer = 0
        Dim partnerName As String
        Dim ordstatusList As List(Of DataMember.OrdStatusDORSARIO)
        Dim rcd As Integer = 0
        Dim Orddate As Date
        Dim sqlOrderNo As String

        Qty = 0
        FQty = 0
        orderdt = ""
        ErrMsg = ""
        custcode = "0"
        itc = "0"
        customerdetails = ""
        mPack = ""
        ordValues = ""
        CustcodeBill = ""
        partnerName = "KEIMD"
        orderNo = ""
        SAC = ""
        updateUrl = ""
        ordersUrl = ""
        rate = ""
        mrp = ""
        ordstatusList = New List(Of DataMember.OrdStatusDORSARIO)
        TimerAPI.Interval = mInterval
        ' Without a KEIMD entry in modulename the import stops here after logging, before any
        ' network call.
        dR = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='KEIMD'")
        If Not dR.HasRows Then
            CreateTextFile(String.Format("ErrlogREGIS{0}.txt", partnerName), "You are not Registered with DorreTra.")
            dR.Close() : Exit Sub
        End If
        dR.Close()

        ' Only the key is URL-escaped; mPartnerCode is appended as it stands.
        ordersUrl = lUrl & "/GetOrders?partnercode=" & mPartnerCode & "&key=" & Uri.EscapeDataString(mAuth)
        updateUrl = lUrl & "/UpdateOrders?key=" & Uri.EscapeDataString(mAuth)
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_Ord_" & partnerName & "1.txt", "No Internet Connectivity !!! Try later !") : Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & partnerName & "2.txt", ex.Message) : Exit Sub
        End Try
        Try
            If Not Directory.Exists(Application.StartupPath & "\ErrLog\OrdDetails") Then
                Directory.CreateDirectory(Application.StartupPath & "\ErrLog\OrdDetails")
            End If
            ' A failed status is logged with the status code in the file name and the response is
            ' not parsed, but the pending-order count below still runs.
            mStrResponse = methodRequestGet(ordersUrl, "", partnerName, "GET")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Ord_" & partnerName & "3_" & mStatusCode.ToString & ".txt", mStrResponse)
            Else
                mJArr = JArray.Parse(mStrResponse)

                If mJArr.Count > 0 Then
                    ' The day-end date stored in each header is the day after info.Dayenddate; a
                    ' null value becomes the year-2000 default, which is below the 2015 cutoff, so
                    ' today's date is used instead.
                    dR = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
                    If dR.HasRows Then
                        dR.Read() : If dR("dt") < "01-Jan-2015" Then DayendDate = Format(Now(), "dd-MMM-yy") Else DayendDate = dR("dt")
                    End If
                    dR.Close()

                    For i = 0 To mJArr.Count - 1
                        Dim ordStatus As DataMember.OrdStatusDORSARIO = New DataMember.OrdStatusDORSARIO
                        ordValues = ""
                        ' The order id is cut to 20 characters before it is stored and reported,
                        ' and single quotes are doubled in the copy spliced into SQL text.
                        orderNo = Truncate(mJArr(i)("order_id").ToString, 20)
                        sqlOrderNo = orderNo.Replace("'", "''")
                        custcode = CStr(mJArr(i)("customer_id"))
                        Orddate = CDate(mJArr(i)("order_date"))
                        orderdt = Orddate.ToString(DateFormat) : customerdetails = ""
                        ' Only a numeric customer id is looked up, and it must be a 'CL' account
                        ' in acm; anything else yields one 'F' status for the whole order and
                        ' skips to the next order.
                        If Integer.TryParse(custcode, rcd) Then
                            mStrsql = "select * from acm with(nolock) where slcd='CL' and code='" & custcode & "'"
                            dR = gda.ExecuteDataReader(mStrsql)
                            If dR.HasRows Then GoTo CustFound
                        End If
                        ordStatus.order_id = orderNo
                        ordStatus.order_status = String.Format("Customer [{0}] Does Not Exists.", custcode)
                        ordStatus.UpdateStatus = "F" : ordStatus.delivery_date = CDate(orderdt).ToString("yyyy-dd-MM HH:mm:ss.ffff")
                        ordstatusList.Add(ordStatus) : dR.Close() : GoTo NextOrder
CustFound:
                        dR.Close()
                        ' An order without orderItemList has no lines and is reported as all
                        ' items not found.
                        Dim mList As JToken = If(mJArr(i)("orderItemList"), New JArray)
                        ' A missing item does not reject the order: it adds its own 'F' entry and
                        ' starts a fresh ordStatus, so the order's final result is a separate
                        ' entry. For example, items 101, 999 and 102 with 999 unknown send "Item
                        ' [999] Does Not Exists." plus "Order Processed."
                        For k = 0 To mList.Count - 1
                            itc = CStr(mList(k)("itemcode"))
                            Qty = CInt(mList(k)("orderqty"))
                            mPack = ""
                            If Integer.TryParse(itc, rcd) Then
                                mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where code=" & itc
                                dR = gda.ExecuteDataReader(mStrsql)
                                If dR.HasRows Then GoTo ItemFound
                            End If
                            dR.Close() : ordStatus.order_id = orderNo
                            ordStatus.order_status = String.Format("Item [{0}] Does Not Exists.", itc)
                            ordStatus.UpdateStatus = "F" : ordStatus.delivery_date = CDate(orderdt).ToString("yyyy-dd-MM HH:mm:ss.ffff")
                            ordstatusList.Add(ordStatus) : ordStatus = New DataMember.OrdStatusDORSARIO : GoTo NextItem
ItemFound:
                            dR.Read() : rate = dR("Srate").ToString
                            mrp = dR("Mrp").ToString : dR.Close()
                            ' Each found item becomes one VALUES tuple with a leading comma and
                            ' $$$$ where the order number goes; sale rate and MRP come from the
                            ' item table, while free quantity is 0 and remarks are empty.
                            ordValues = ordValues & ",($$$$,'" & sqlOrderNo & "','" & orderdt & "','CL'," & custcode & "," & itc & " ," & Qty & "," & FQty & "," & mrp & "," & rate & ",'" & partnerName & "','N','" & orderdt & "','" & Format(Now, "hh:mm tt") & "','" & mPack & "')"
NextItem:
                        Next
                        If ordValues <> "" Then
                            Try
                                ' The placeholder takes the current maxordNo, which is the
                                ' previous order's number or 0 for the first; the real number is
                                ' only used when copying into porder below.
                                ordValues = ordValues.Replace("$$$$", maxordNo)
                                DropTable("zzTmpPOrderDORSARIO")
                                ' SELECT INTO with a condition no row meets (ordno=-999999)
                                ' creates an empty staging table with Porder's column types.
                                tmpsql = "select Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks into zzTmpPOrderDORSARIO from Porder with(nolock) where UID='KK' and ordno=-999999 "
                                gda.InsertUpdateDeleteRecord(tmpsql)

                                ' Substring(1) drops the leading comma, so ",(a),(b)" becomes
                                ' "(a),(b)".
                                tmpsql = "Insert into zzTmpPOrderDORSARIO (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & ordValues.Substring(1)
                                gda.InsertUpdateDeleteRecord(tmpsql)
                                If db.State = ConnectionState.Closed Then Connect()
                                dbTrans = db.BeginTransaction
                                ' TABLOCKX holds the control table exclusively until commit or
                                ' rollback, so two concurrent imports cannot take the same next
                                ' order number.
                                maxordNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", dbTrans)
                                gda.InsertUpdateDeleteRecord("update control set maxordno=" & maxordNo, dbTrans)
                                ' An order id already stored for KEIMD in pordercount or
                                ' pordercountupd is rejected as a duplicate, and the rollback
                                ' gives back the number just taken from control.
                                mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & partnerName & "' and CustOrdNo='" & sqlOrderNo & "' Union  select ordno from PorderCountUPD with(nolock) where OrdType='" & partnerName & "' and CustOrdNo='" & sqlOrderNo & "' "
                                dR = gda.ExecuteDataReader(mStrsql, dbTrans)
                                If dR.HasRows Then
                                    ordStatus.order_id = orderNo : ordStatus.UpdateStatus = "F" : ordStatus.order_status = "Duplicate Order."
                                    ordStatus.delivery_date = CDate(orderdt).ToString("yyyy-dd-MM HH:mm:ss.ffff") : ordstatusList.Add(ordStatus)
                                    dR.Close() : ordValues = "" : dbTrans.Rollback() : GoTo NextOrder
                                Else
                                    dR.Close()

                                End If
                                'INSERT INTO PORDER FROM ZZTMPPORDER
                                tmpsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) " &
                                    " select " & maxordNo & ",PorderNo,odt,'CL',Acno,Itemc,sum(Qty),sum(FQty),Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks from  zzTmpPOrderDORSARIO " &
                                    " group by Ordno,PorderNo,odt,Acno,Itemc,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks "
                                ' Grouping merges repeated lines for the same item and rate into
                                ' one porder row with summed quantities; for example, two lines of
                                ' item 101 with qty 2 and 3 become one row with qty 5.
                                gda.InsertUpdateDeleteRecord(tmpsql, dbTrans)

                                ' The header keeps the partner's order id in CustOrdNo, which the
                                ' duplicate check above and OrdStatus_DORSARIO both depend on;
                                ' salesman is 0 and tag 'N' marks the order as new.
                                mStrsql = "insert into pordercount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks) " &
                                " values(" & maxordNo & ",'" & orderdt & "'," & custcode & "," & smanCd & ",'N','" & partnerName & "','" & Format(Now, "hh:mm tt") & "','" & sqlOrderNo & "','" & Format(DayendDate, "dd-MMM-yy") & "','" & Format(Now(), "dd-MMM-yy") & "','" & customerdetails & "')"
                                gda.InsertUpdateDeleteRecord(mStrsql, dbTrans)
                                ' The header amount is recomputed from the lines just inserted, as
                                ' the sum of qty*rate for this order number and date.
                                gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & maxordNo & " and po.odt='" & orderdt & "' and po.Ordtype='" & partnerName & "'", dbTrans)

                                ' The order is reported as processed with status 'P' only after
                                ' the commit succeeds.
                                dbTrans.Commit()
                                ordStatus.order_id = orderNo : ordStatus.UpdateStatus = "P" : ordStatus.order_status = "Order Processed."
                                ordStatus.delivery_date = CDate(orderdt).ToString("yyyy-dd-MM HH:mm:ss.ffff") : ordstatusList.Add(ordStatus)
                            Catch ex As Exception
                                ' On failure, the last SQL text in mStrsql, the order id and the
                                ' message are logged, and the transaction is rolled back only
                                ' while it still has a connection; no final status is added for
                                ' this order.
                                If Not IsDBNull(dbTrans) Then
                                    CreateTextFile("Errlog_Ord_" & partnerName & "4_Err.txt", mStrsql & vbNewLine & orderNo & vbNewLine & ex.Message)
                                    If dbTrans IsNot Nothing AndAlso dbTrans.Connection IsNot Nothing Then dbTrans.Rollback()
                                End If
                            End Try
                        Else
                            ' Reached when every item was missing or the order had no items.
                            ordStatus.order_id = orderNo : ordStatus.UpdateStatus = "F" : ordStatus.order_status = "All Items Not Found."
                            ordStatus.delivery_date = CDate(orderdt).ToString("yyyy-dd-MM HH:mm:ss.ffff") : ordstatusList.Add(ordStatus)
                        End If
NextOrder:
                    Next
                End If

                ' All collected results go back in one POST; with isErrDORSARIO set, the raw
                ' orders and the posted JSON are also saved to a file first.
                If ordstatusList.Count > 0 Then
                    mJsonStr = JsonConvert.SerializeObject(ordstatusList)
                    If isErrDORSARIO Then CreateTextFile("Ord_KEIMD_" & ordstatusList.Count & ".json", mStrResponse & vbNewLine & mJsonStr)
                    mStrResponse = PostRequest(updateUrl, mJsonStr, partnerName) : mJsonStr = ""
                    If CheckStatusErr() Then CreateTextFile("Errlog_Ord_" & partnerName & "6_" & mStatusCode.ToString & ".txt", mStrResponse)
                End If
            End If

            ' Counts headers still new (tag 'N') and not yet confirmed ('Y'), including ones from
            ' earlier runs; a non-zero count shows a notification and blocks this thread for 20
            ' seconds.
            ToProcessCnt = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & partnerName & "' and updatestatus <> 'Y' and tag='N'")
            If ToProcessCnt > 0 Then
                ShowNotify("Total " & ToProcessCnt & " Order Pending from " & partnerName, 25000) : Thread.Sleep(20000)
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & partnerName & "7.txt", ex.Message)
        Finally
            ' The staging table is dropped and the shared response fields are cleared on every
            ' exit from this block, including after exceptions.
            DropTable("zzTmpPOrderDORSARIO") : mJsonStr = "" : mStrResponse = "" : mStatusCode = 0 : mJArr = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Picks stored KEIMD headers that still need reporting, derives one status per order from the
    ''' tags on its porder lines, and posts the whole list to lUrl exactly as passed, with no path
    ''' or key appended.
    ''' </summary>
    Private Sub OrdStatus_DORSARIO(lUrl As String)
        Dim tDt As New DataTable
        Dim cstOrdNo As String = ""
        Dim JsonStr As String = ""
        Dim tag As String = ""
        Dim ordCnt As Integer
        Dim rcordNo As String = ""
        Dim sname As String = ""
        Dim partnerName As String : partnerName = "KEIMD"
        Dim ordstatusList As List(Of DataMember.OrdStatusDORSARIO)
        Dim cmpOrdNo As String = ""
        Dim JsonErrStr As String = ""
        Dim WOInvoiced, WODelFound As Boolean
        WOInvoiced = False : WODelFound = False
        ordCnt = 0
        TimerAPI.Interval = mInterval
        ordstatusList = New List(Of DataMember.OrdStatusDORSARIO)
        Dim dR As OleDbDataReader : dR = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='KEIMD'")
        If Not dR.HasRows Then
            CreateTextFile("ErrlogREGISKEI.txt", "You are not Registered with DorreTra.") : dR.Close() : Exit Sub
        End If
        dR.Close()
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_" & partnerName & "Status1.txt", "No Internet Connectivity !!! Try later !") : Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" & partnerName & "Status2.txt", ex.Message) : Exit Sub
        End Try
        Try
            ' Selected are headers with updatestatus 'P', plus any not yet 'Y' whose tag is 'P' or
            ' 'D'.
            tDt = gda.GetDataTable("select OrdNo,Odt,CustOrdNo from pordercount  with(nolock)  where OrdType = '" & partnerName & "' and (updatestatus = 'P' or (updatestatus <> 'Y' and tag in('P','D'))) ")
            ordCnt = tDt.Rows.Count()
            If ordCnt = 0 Then Exit Sub
            For Each tRow As DataRow In tDt.Rows
                Dim ordStatus As DataMember.OrdStatusDORSARIO = New DataMember.OrdStatusDORSARIO
                ordStatus.order_id = tRow("CustOrdNo") : cstOrdNo = tRow("CustOrdNo")
                ordStatus.delivery_date = CDate(tRow("Odt")).ToString("yyyy-dd-MM HH:mm:ss.ffff")
                rcordNo = rcordNo & tRow("ordno").ToString.Trim & ","
                ' Lines are matched by uid KEIMD and the local OrdNo; an order with no lines still
                ' gets an entry carrying only its id and date.
                dR = gda.ExecuteDataReader("select isnull(PurVno,0) as invoiceNumber,tag,qtyrecd,qty,(qty-qtyrecd) as diff,itemc,isnull(remarks,'') as [Remarks] from Porder with(nolock)  where uid='" & partnerName & "' and  OrdNo=" & tRow("ordno"))
                If dR.HasRows Then
                    WOInvoiced = False : WODelFound = False
                    ' For tags 'N' and 'P', the last line read decides UpdateStatus, while
                    ' invoiced ('Y') and deleted ('D' with negative qtyrecd) lines only set flags
                    ' that are combined after the loop.
                    While dR.Read
                        tag = dR("tag").ToString.ToUpper()
                        If tag = "N" Then
                            ordStatus.UpdateStatus = "P"
                        ElseIf tag = "P" Then 'Do Not Process.
                            ordStatus.order_status = IIf(dR("remarks").ToString <> "", dR("remarks").ToString, "Do Not Process.")
                            ordStatus.UpdateStatus = "F"
                        ElseIf tag = "D" And CInt(dR("qtyrecd")) < 0 Then 'Delete Order. By default -1 for Delete.
                            WODelFound = True
                        ElseIf tag = "Y" Then 'WOInvoiced
                            WOInvoiced = True
                        End If
                    End While
                    ' Invoiced lines take priority: lines tagged Y, D with qtyrecd -1 and N give
                    ' 'G' "Partial Order is Generated."; D lines alone give 'D'; with neither flag
                    ' the text is "Order is Processed." unless a 'P' line set 'F'.
                    If WOInvoiced And WODelFound Then
                        ordStatus.UpdateStatus = "G" : ordStatus.order_status = "Partial Order is Generated."
                    ElseIf WOInvoiced Then
                        ordStatus.UpdateStatus = "G" : ordStatus.order_status = "Invoice is Generated."
                    ElseIf WODelFound Then
                        ordStatus.UpdateStatus = "D" : ordStatus.order_status = "Entire Order is Deleted."
                    ElseIf ordStatus.UpdateStatus <> "F" Then
                        ordStatus.order_status = "Order is Processed."
                    End If
                End If
                dR.Close()
                ordstatusList.Add(ordStatus)
            Next
            If ordstatusList.Count > 0 Then
                JsonStr = JsonConvert.SerializeObject(ordstatusList)
                ' The debug file is written before the status check, so it holds the reply even
                ' when the check then logs an error and exits.
                mStrResponse = PostRequest(lUrl, JsonStr, partnerName)
                If isErrDORSARIO Then CreateTextFile("OrdStatus_DORSARIO_" & ordstatusList.Count & ".json", mStrResponse & vbNewLine & JsonStr)
                JsonStr = ""
                If CheckStatusErr() Then CreateTextFile("Errlog_" & partnerName & "Status_" & mStatusCode.ToString & ".txt", mStrResponse) : Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" & partnerName & "Status3.txt", ex.Message)
        Finally
            ' tDt is disposed on every path, including the early exit when no orders are pending.
            tDt.Dispose()
        End Try
    End Sub
End Class
