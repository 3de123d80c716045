' Two background routines exchange order data with remote web APIs, using the shared data-access
' object gda and form-level fields such as dr, mStrResponse, mJsonStr, mStatusCode and mJObj.
' InvoiceZOMEDS reads locally pending orders, gathers the sale-voucher lines billed against them,
' posts them in batches and marks the posted orders as updated. OrderImportRETAILIO fetches
' pending remote orders, checks their party and item codes, stores new orders under a locked
' order-number counter and posts one status per order back to the service. Both routines first
' require a matching modulename row and a working internet connection, and they write failures to
' text log files instead of throwing.
Imports System
Imports System.Data
Imports System.Data.OleDb

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports System.Web
Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

#Region "Zomed"

    ''' <summary>
    ''' Sends invoice lines for pending orders of type mOrdType to lUrl. An order is flagged 'Y'
    ''' only after the POST carrying its lines returns without a status error, so orders that fail
    ''' or are never sent remain selectable on the next run.
    ''' </summary>
    Private Sub InvoiceZOMEDS(ByVal lUrl As String)

        Dim dt As New DataTable
        Dim dtPI As New DataTable
        Dim mOrdno As Integer = 0
        Dim mCustOrdNo As String = ""
        Dim mOrdDt As String
        Dim mOrdType As String = "ZOMEDS"
        Dim mStrsql As String = ""
        Dim mCount As Integer = 0
        Dim mSONOIN As String = ""
        Dim mOrdNOIN As String = "", mJsonStrFIN As String = ""
        Dim IncCountSO As Integer
        ' A POST is attempted when the row counter i equals IncCountSO or reaches the last row.
        ' The threshold advances by 10 only after a POST, so if no lines had accumulated at row
        ' 10, it stays at 10 and later rows keep collecting until the last row.
        IncCountSO = 10
        Dim i As Integer = 0
        TimerAPI.Interval = mInterval

        ' Nothing is sent unless modulename has a row whose upper-cased caption matches. The
        ' shared reader dr is closed on both paths.
        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='ZOMED'")
        If dr.HasRows = False Then
            CreateTextFile("ErrlogREGISZOMED.txt", "You are not Registered with DorreTra.")
            dr.Close()
            Return
        End If
        dr.Close()
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_ZOMEDSInv1.txt", "No Internet Connectivity !!! Try later !")
                Return
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ZOMEDSInv2.txt", ex.Message)
            Return
        End Try
        Try
            ' If tpsettings has no matching row, the form-level mToken keeps whatever value it
            ' already had.
            dr = gda.ExecuteDataReader("select * from tpsettings where TPName ='ZOMEDSInvoice' ")
            If dr.HasRows = True Then
                dr.Read()
                mToken = dr("Token").ToString()
            End If
            dr.Close()

        Catch ex As Exception
            CreateTextFile("ErrlogInvZOMEDS.txt", ex.Message)
            Return
        End Try


        Try
            ' Orders qualify when updatestatus is 'P', or when updatestatus is not 'Y' and tag is
            ' 'P'. An empty result returns before any progress is reported.
            dt = gda.GetDataTable("select ordno,custordno,odt from pordercount with(nolock) where OrdType = '" & mOrdType & "'  and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P')) order by ordno ")
            mCount = dt.Rows.Count
            If mCount = 0 Then
                Return
            End If
            ' The first report passes the raw order count and later reports pass a percentage. For
            ' example, with 4 orders the second order reports 100/4*2 = 50.
            BackgroundWorker1.ReportProgress(mCount)
            For Each dRow As DataRow In dt.Rows
                i = i + 1
                BackgroundWorker1.ReportProgress((100 / mCount) * i)
                mOrdno = dRow("ordno")
                mCustOrdNo = dRow("custordno")
                mOrdDt = Convert.ToDateTime(dRow("odt")).ToString(DateFormat)
                ' One order can have several vouchers. Each voucher that yields lines appends the
                ' order number again, so mOrdNOIN can repeat a number, which the IN list accepts.
                mStrsql = "select Vno,Vdt,Vtyp from salepurchase1 with(nolock) where ordno='" & mOrdno & "'"
                dr = gda.ExecuteDataReader(mStrsql)
                If dr.HasRows = True Then
                    While dr.Read()
                        Dim mVno, mVdt, mVtype As String
                        mVno = dr("Vno").ToString()
                        mVdt = CDate(dr("Vdt")).ToString(DateFormat)
                        mVtype = dr("Vtyp").ToString()

                        ' Returns one row per voucher line for the voucher just read. The customer
                        ' order number is a constant OrderNo column with quotes doubled, Billno
                        ' joins type and number, Scheme is 'scm1,scm2' only when scm1 is non-zero,
                        ' and the left join leaves item columns null when no item matches.
                        mStrsql = "select '" & Replace(mCustOrdNo, "'", "''") & "' [OrderNo],convert(nvarchar,s2.acno) as [Custcode],(s2.vtype +'/'+ convert(nvarchar,s2.vno)) as [Billno],convert(nvarchar,s2.Itemc) as [Code]  ,convert(decimal(18,2),isnull(s2.Mrp,0)) as [Mrp],convert(decimal(18,2),s2.Ntrate) as [Srate] ,convert(int,s2.Qty) as [Qty]  ,convert(decimal(18,2),isnull(s2.CGSTAmt,0)) as [Cgst] ,convert(decimal(18,2),isnull(s2.SGSTAmt,0)) as [Sgst]  ,convert(decimal(18,2),isnull(s2.DisAmt,0)) as [Discount] ,convert(decimal(18,2),s2.NetAmt) as [Total]  ,case when i.scm1<>0 then convert(nvarchar,i.scm1) + ',' + convert(nvarchar,i.scm2) else '' End as [Scheme]  ,i.pack as [Pack], s2.Batch as [BatchNo],s2.Expiry,isnull(i.HSNCode,'') as [Hsncode]  from salepurchase2 s2  with(nolock) left join item i with(nolock) on i.code=s2.itemc  where s2.vtype='" & Replace(mVtype, "'", "''") & "' and s2.vno=" & mVno & " and s2.Vdt='" & mVdt & "'"
                        dtPI = gda.GetDataTable(mStrsql)
                        If dtPI.Rows.Count > 0 Then
                            ' SerializeObject renders the table as a JSON array. Trimming the
                            ' brackets leaves comma-separated objects, so rows from successive
                            ' vouchers join into one array; '[{a},{b}]' becomes '{a},{b}'.
                            mJsonStrFIN = mJsonStrFIN & If(mJsonStrFIN = "", "", ",") & JsonConvert.SerializeObject(dtPI).Trim("["c, "]"c)

                            mOrdNOIN = mOrdNOIN & dRow("ordno") & ","
                        End If
                        dtPI.Dispose()
                    End While
                End If
                dr.Close()

                If (i = IncCountSO Or i >= mCount) And mJsonStrFIN <> "" And mOrdNOIN <> "" Then
                    ' The body is form-encoded: did carries mDeveloperID, and
                    ' outstandingItemsDetail carries an object whose OutstandingItems array wraps
                    ' every accumulated row.
                    mJsonStr = "did=" & mDeveloperID & "&outstandingItemsDetail= {  ""OutstandingItems"" :[" & mJsonStrFIN & "]}"
                    mStrResponse = methodRequest(lUrl, mJsonStr, "POST", "")
                    ' The accumulated rows are discarded whether or not the POST succeeds.
                    mJsonStrFIN = ""
                    mJsonStr = ""
                    ' On an error status, the response is logged under the status code and the
                    ' batch's order numbers are dropped, so those orders stay pending for a later
                    ' run.
                    If CheckStatusErr() = True Then 'status code here ---
                        CreateTextFile("Errlog_ZOMEDSInv_" & mStatusCode.ToString() & ".txt", mStrResponse)
                        mOrdNOIN = ""
                        mStrResponse = ""
                        IncCountSO = IncCountSO + 10
                    Else
                        ' Substring drops the trailing comma; '12,15,' becomes '12,15'.
                        mStrsql = "update pordercount set UpdateStatus = 'Y' where OrdType = '" & mOrdType & "' and Ordno in (" & mOrdNOIN.Substring(0, Len(mOrdNOIN) - 1) & ")"
                        gda.InsertUpdateDeleteRecord(mStrsql, 0)
                        mOrdNOIN = ""
                        mStrResponse = ""
                        IncCountSO = IncCountSO + 10
                    End If

                End If
            Next

            dt.Dispose()

        Catch ex As Exception
            ' An exception stops the remaining orders. Orders already flagged 'Y' keep that
            ' status.
            CreateTextFile("Errlog_ZOMEDSInv3.txt", ex.Message)
            Return
        End Try

    End Sub


#End Region

#Region "RETAILIO"


    ''' <summary>
    ''' Imports pending remote orders into porder and PorderCount, writing to the admin database
    ''' when mAdminDbName is set. Each order ends as Failed (bad party or item), as an existing
    ''' record's status, or as a newly saved Processed order, and all of these are reported in one
    ''' update call.
    ''' </summary>
    Public Sub OrderImportRETAILIO(lBaseUrl As String)

        Dim mOrdDt, mDayEndDate As DateTime
        Dim mAdminAcno As String = ""
        Dim dtRead As OleDbDataReader
        Dim dt As New DataTable
        Dim mOrdno As Integer = 0
        Dim mAcno As String = "0"
        Dim mItemc As String = "0"
        Dim mQty, mFreeQty As Double
        mQty = 0
        mFreeQty = 0
        Dim mItemCode As String = ""
        Dim mOrdType As String = "RETAILIO"
        Dim mSONOIN As String = ""
        Dim mPordNo As String = ""
        Dim mAlterCode, mPorderdt, mSrate, mMrp As String
        Dim lSOUrl As String = ""
        Dim lUrl As String = lBaseUrl

        Dim mOrderValues As String = ""
        Dim mRemarks As String = ""
        Dim mTransportCode As Integer = 0
        Dim mOrdTag As String = ""
        Dim mUrgentMark As String = ""
        Dim mDbPrefix As String = ""
        Dim TRAN As OleDbTransaction = Nothing
        Dim tempList As New List(Of DataMember.OrdersRetailio)
        TimerAPI.Interval = mInterval

        If mAdminDbName <> "" Then
            ' With an admin database, every table reached through mDbPrefix becomes
            ' '[name].dbo.table'; acm and the modulename check still use the current database.
            mDbPrefix = String.Format("[{0}].dbo.", mAdminDbName)
        End If

        dtRead = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='RETLO'")
        If dtRead.HasRows = False Then
            CreateTextFile("ErrlogREGISRETLO.txt", "You are not Registered with DorreTra.")
            dtRead.Close()
            Return
        End If
        dtRead.Close()

        ' Offset stays 0, so each run requests at most the first 200 pending orders.
        lSOUrl = lBaseUrl & "/api/integrations/distributor-integration/fetchOrders?status=Pending&limit=200&offset=0"
        lUrl = lBaseUrl & "/api/integrations/distributor-integration/updateOrderStatus"

        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_" & mOrdType & "1.txt", "No Internet Connectivity !!! Try later !")
                Return
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" & mOrdType & "2.txt", ex.Message)
            Return
        End Try

        Try
            ' If the fetch returns an error status, the response is logged and the import is
            ' skipped, but the pending-order notice at the end still runs.
            mStrResponse = methodRequestGet(lSOUrl, "", mOrdType, "GET")
            If CheckStatusErr() = True Then 'status code here ---
                CreateTextFile("Errlog_" & mOrdType & "3_" & mStatusCode.ToString() & ".txt", mStrResponse)
            Else

                mJObj = JObject.Parse(mStrResponse)
                ' Orders are processed only when success is true and the orders value is
                ' non-empty.
                If CBool(mJObj.GetValue("success")) = True AndAlso mJObj.GetValue("orders").HasValues = True Then
                    mJArr = mJObj.GetValue("orders")
                    If mJArr.Count > 0 Then
                        ' New orders store the day after info.Dayenddate. A null becomes
                        ' 01-01-2000, which, like any date before 2015, is replaced by today's
                        ' date; if info has no row, mDayEndDate keeps its default.
                        dtRead = gda.ExecuteDataReader(String.Format("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from {0}info", mDbPrefix))
                        If dtRead.HasRows = True Then
                            dtRead.Read()
                            If dtRead("dt") < "01-Jan-2015" Then
                                mDayEndDate = Format(Now, "dd-MMM-yy")
                            Else
                                mDayEndDate = dtRead("dt")
                            End If
                        End If
                        dtRead.Close()
                        For i As Integer = 0 To mJArr.Count - 1


                            Dim ord As New DataMember.OrdersRetailio
                            mOrderValues = ""
                            ' The truncated 20-character uniqueId is the key for the duplicate
                            ' check and for every status sent back.
                            mPordNo = StringExt.Truncate(mJArr.Item(i)("uniqueId").ToString(), 20)
                            mAcno = mJArr.Item(i)("distributorRetailerCode")
                            ' orderPriority 1 marks the order urgent ('Y'); any other value gives
                            ' 'N'.
                            mUrgentMark = IIf(CInt(mJArr.Item(i)("orderPriority")) = 1, "Y", "N") 'Order is Urgent (Y/N)
                            ' A retailer code that is not an integer skips the lookup and is
                            ' reported as an invalid party.
                            If Integer.TryParse(mAcno, 0) = False Then
                                GoTo InvalidParty
                            End If
                            ' The party must exist in acm with slcd 'CL'.
                            mStrsql = "select * from acm with(nolock) where slcd='CL' and code='" & mAcno & "'"
                            dtRead = gda.ExecuteDataReader(mStrsql)
                            If dtRead.HasRows = False Then
InvalidParty:
                                ' A Failed status is queued and the order is skipped without being
                                ' saved.
                                ord.uniqueId = mPordNo
                                ord.erpReferenceId = Nothing
                                ord.orderStatus = "Failed"
                                ord.reason = "Invalid Party Code !"
                                tempList.Add(ord)

                                dtRead.Close()
                                Continue For
                            Else
                                ' With an admin database, the local party's AlterCode is looked up
                                ' in the admin Acm and that code replaces mAcno. An empty result
                                ' is treated as an invalid party.
                                If mDbPrefix <> "" Then
                                    dtRead.Read()
                                    mAlterCode = dtRead("AlterCode").ToString()
                                    dtRead.Close()
                                    mAdminAcno = gda.GetRecordsCount(String.Format("select Code from {0}Acm where slcd='CL' and Altercode='{1}'", mDbPrefix, Replace(mAlterCode, "'", "''")))
                                    If mAdminAcno <> "" Then
                                        mAcno = mAdminAcno
                                    Else
                                        GoTo InvalidParty
                                    End If
                                End If

                            End If
                            dtRead.Close()

                            mOrderValues = ""
                            mOrdDt = CDate(mJArr.Item(i)("orderDate"))
                            mPorderdt = mOrdDt.ToString(DateFormat)


                            ' A missing orderItems value counts as an empty array. Such an order
                            ' builds no lines; if it has no existing record, it is neither stored
                            ' nor reported.
                            For k As Integer = 0 To If(mJArr.Item(i)("orderItems"), New JArray).Count - 1
                                mItemc = mJArr.Item(i)("orderItems")(k)("distributorItemCode")
                                mQty = mJArr.Item(i)("orderItems")(k)("orderedQuantity")

                                ' Item codes must be integers and must exist in the (possibly
                                ' prefixed) item table; the tuple takes its Mrp and rate from that
                                ' row.
                                If Integer.TryParse(mItemc, 0) = False Then
                                    GoTo ItemNotFound
                                End If
                                mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from {0}item with(nolock) where code=" & mItemc
                                dtRead = gda.ExecuteDataReader(String.Format(mStrsql, mDbPrefix))

                                If dtRead.HasRows = False Then
' The item is reported back as bounced with its ordered quantity, and the order is not saved.
ItemNotFound:
                                    ord.uniqueId = mPordNo
                                    ord.erpReferenceId = Nothing
                                    ord.orderStatus = "Failed"
                                    ord.reason = "Item not found."
                                    Dim templistBouncedItems As New List(Of DataMember.InvalidItemRetailio)
                                    Dim tempBouncedItem As New DataMember.InvalidItemRetailio
                                    tempBouncedItem.distributorItemCode = mItemc
                                    ' CInt rounds a fractional ordered quantity to the nearest
                                    ' integer.
                                    tempBouncedItem.bouncedQuantity = CInt(mQty)
                                    templistBouncedItems.Add(tempBouncedItem)
                                    ord.bouncedItems = templistBouncedItems.ToList()
                                    tempList.Add(ord)
                                    dtRead.Close()
                                    ' Jumping to NextSO also skips the order's remaining items and
                                    ' its duplicate check, so one unknown item fails the whole
                                    ' order.
                                    GoTo NextSO
                                End If
                                dtRead.Read()

                                mSrate = dtRead("Srate").ToString()
                                mMrp = dtRead("Mrp").ToString()
                                dtRead.Close()

                                ' Column order in the tuple: FQty gets mFreeQty (always 0
                                ' here), Mrp gets the item Mrp, rate gets the item Srate, and Uid
                                ' gets the source name.
                                mOrderValues = mOrderValues & "($$$$,'" & Replace(mPordNo, "'", "''") & "','" & mPorderdt & "','CL'," & mAcno & "," & mItemc & " ," & mQty & "," & mFreeQty & "," & mMrp & "," & mSrate & ",'" & mOrdType & "','N','" & mPorderdt & "','" & Format(Now, "hh:mm tt") & "','" & mRemarks & "'),"
                            Next

                            ' An order already in PorderCount or PorderCountUPD with the same
                            ' customer order number is not inserted again. With an admin database,
                            ' the match also requires the same party.
                            If mDbPrefix = "" Then
                                mStrsql = "select OrdNo,CustOrdNo,Tag from PorderCount with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & Replace(mPordNo, "'", "''") & _
                                 "' Union  select OrdNo,CustOrdNo,Tag from PorderCountUPD with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & Replace(mPordNo, "'", "''") & "' "
                            Else
                                mStrsql = "select OrdNo,CustOrdNo,Tag from " & mDbPrefix & "PorderCount with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & Replace(mPordNo, "'", "''") & "' and acno=" & mAcno & _
                                " Union  select OrdNo,CustOrdNo,Tag from " & mDbPrefix & "PorderCountUPD with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & Replace(mPordNo, "'", "''") & "' and acno=" & mAcno
                            End If

                            dtRead = gda.ExecuteDataReader(mStrsql)
                            If dtRead.HasRows = True Then
                                dtRead.Read()
                                ord.uniqueId = mPordNo
                                ord.erpReferenceId = dtRead("OrdNo").ToString()
                                mOrdTag = dtRead("Tag").ToString().ToUpper()


                                ' Tag 'Y' reports Invoiced and 'D' reports Failed; any other tag
                                ' reports Processed. The reason is 'Failed' for D, 'Processed' for
                                ' P and empty otherwise.
                                ord.orderStatus = IIf(mOrdTag = "Y", "Invoiced", IIf(mOrdTag = "D", "Failed", "Processed"))
                                ord.reason = IIf(mOrdTag = "D", "Failed", IIf(mOrdTag = "P", "Processed", ""))
                                tempList.Add(ord)
                                dtRead.Close()
                                ' Clearing the built lines keeps a known order from being
                                ' inserted.
                                mOrderValues = ""
                            Else
                                dtRead.Close()

                                If mOrderValues <> "" Then
                                    Try
                                        If db.State = ConnectionState.Closed Then Connect()
                                        TRAN = db.BeginTransaction
                                        ' TabLockx holds an exclusive lock on control until
                                        ' commit, so concurrent imports cannot take the same
                                        ' number. The new number is maxordno+1, or 1 when maxordno
                                        ' is null.
                                        mOrdno = gda.GetRecordsCount(String.Format("select isnull(maxordno,0) + 1 from {0}control with (TabLockx)", mDbPrefix), TRAN)
                                        gda.InsertUpdateDeleteRecord(String.Format("update {0}control set maxordno=" & mOrdno, mDbPrefix), TRAN, 0)

                                        ' Every tuple begins with the $$$$ placeholder because the
                                        ' number is known only now; with mOrdno 501, each tuple
                                        ' starts '(501,'.
                                        mOrderValues = mOrderValues.Replace("$$$$", mOrdno)
                                        '------------Insert Details (PORDER Table)------------------------
                                        mStrsql = "Insert into {0}porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & mOrderValues.Substring(0, Len(mOrderValues) - 1)
                                        ' The trailing comma of the tuple list is dropped before
                                        ' the insert.
                                        gda.InsertUpdateDeleteRecord(String.Format(mStrsql, mDbPrefix), TRAN, 0)

                                        '-------------Insert Common (POrderCount)------------------------
                                        mStrsql = "insert into {0}PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks,UrgentMark)  values(" &
                                              mOrdno & ",'" & mPorderdt & "'," & mAcno & "," & mTransportCode & ",'N','" & mOrdType & "','" & Format(Now, "hh:mm tt") & "','" & Replace(mPordNo, "'", "''") & "','" &
                                              Format(mDayEndDate, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "','" & mRemarks & "','" & mUrgentMark & "')"
                                        ' The header row starts with Tag 'N'. SMan receives
                                        ' mTransportCode, which stays 0 here, and Remarks is
                                        ' empty.
                                        gda.InsertUpdateDeleteRecord(String.Format(mStrsql, mDbPrefix), TRAN, 0)

                                        '-------------Update Common (POrdercount)------------------------
                                        mStrsql = "update po set po.amt = isnull((select sum(qty*rate) from {0}porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from {0}pordercount po where po.OrdNo=" & mOrdno & " and po.odt='" & mPorderdt & "' and po.Ordtype='" & mOrdType & "'"
                                        ' The header amount is the sum of qty*rate over the
                                        ' inserted lines; for example, 2 at 10.50 plus 1 at 4
                                        ' gives 25.
                                        gda.InsertUpdateDeleteRecord(String.Format(mStrsql, mDbPrefix), TRAN, 0)

                                        ' Only after the commit is the order queued as Processed,
                                        ' with its new number as erpReferenceId.
                                        TRAN.Commit()
                                        ord.uniqueId = mPordNo
                                        ord.erpReferenceId = mOrdno
                                        ord.orderStatus = "Processed"
                                        tempList.Add(ord)
                                    Catch ex As Exception

                                        ' On failure, the order id, the last statement and the
                                        ' error are logged and the transaction is rolled back. No
                                        ' status is queued, so this order is not reported in this
                                        ' run.
                                        If Not IsDBNull(TRAN) Then
                                            CreateTextFile("Errlog" & mOrdType & "4_Err.txt", mPordNo & vbCrLf & mStrsql & vbCrLf & ex.Message)
                                            If TRAN IsNot Nothing AndAlso TRAN.Connection IsNot Nothing Then TRAN.Rollback()
                                        End If
                                        CreateTextFile("Errlog_" & mOrdType & "5.txt", ex.Message)
                                    End Try
                                End If
                            End If
NextSO:
                        Next


                        ' All queued statuses go out in one call, wrapped as {"data": [...]}.
                        If tempList.Count > 0 Then
                            mJsonStr = JsonConvert.SerializeObject(tempList)
                            mJsonStr = "{ ""data"" :" & mJsonStr & "}"
                            ' When isErrRetailio is set, the raw fetch response and the outgoing
                            ' payload are saved together in a file.
                            If isErrRetailio = True Then
                                CreateTextFile("Ord_RETAILIO_" & tempList.Count & ".json", mStrResponse & vbCrLf & mJsonStr)
                            End If
                            mStrResponse = PostRequest(lUrl, mJsonStr, mOrdType)
                            mJsonStr = ""

                            If CheckStatusErr() = True Then
                                CreateTextFile("Errlog" & mOrdType & "6_" & mStatusCode.ToString() & ".txt", mStrResponse)
                            End If
                        End If

                    End If
                End If

            End If
            ' Counts stored orders of this type that still have tag 'N' and are not yet updated.
            ' When any exist, a notice is shown and the calling thread then blocks for 20 seconds.
            Dim tPendOrd As Integer = gda.GetRecordsCount(String.Format("select count(*) from {0}pordercount  with(nolock)  where OrdType = '" & mOrdType & "' and updatestatus <> 'Y' and tag='N'", mDbPrefix))
            If tPendOrd > 0 Then
                ShowNotify("Total " & tPendOrd & " Order Pending from " & mOrdType, 25000)
                System.Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            ' The last response is logged with the error to help trace which payload failed.
            CreateTextFile("Errlog_" & mOrdType & "7.txt", ex.Message & vbCrLf & mStrResponse)
        End Try

    End Sub

#End Region

End Class
