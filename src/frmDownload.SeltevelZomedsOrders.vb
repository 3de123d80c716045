' Imports orders from two remote order services into the local order tables, one method per
' service, and reports each order's outcome back. Each method checks that the service's module is
' registered, checks internet access, downloads a JSON list of orders, and validates each order's
' customer and items against the acm and item tables. It builds one multi-row porder insert per
' order and writes it, with a pordercount header, inside a transaction that also reserves the next
' order number from control. It then posts the collected statuses and shows a notice if imported
' orders are still pending. Both methods share form-level state (mStrResponse, mJArr, mJObj,
' mStrsql, mJsonStr, mStatusCode) with the request helpers.
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Downloads SELTEVEL orders from lUrl and posts the per-order status list back to the same
    ''' lUrl. Every exit before the main Try leaves the shared fields untouched, while the main Try
    ''' clears them in its Finally block.
    ''' </summary>
    Public Sub OrderImportSELTEVEL(Optional lUrl As String = "")

        Dim dtbl As DataTable = New DataTable
        Dim dr As OleDbDataReader
        Dim vCode, itemCd As String
        Dim j As Integer = 0
        Dim tday As Date
        Dim vsql As String = ""
        Dim itemcode As Integer = 0
        Dim amt As Double = 0.0
        Dim pname, srate, mrp As String
        Dim ordno As Integer = 0
        Dim dono, ordr, xsup, cssup, mcode, cstate As String
        Dim OrdQty As Integer = 0
        Dim cdiscount, custItemId, subId, Subject, Body As String
        Dim cgstType, sgstType, igstType As String
        Dim cgstrate, sgstrate, igstrate As String
        Dim mDtlDisc As String = ""
        Dim Remark As String = ""
        Dim SManId As Integer = 0
        Dim ManName As String = ""
        Dim odt As String = ""
        Dim tran As OleDbTransaction = Nothing
        ManName = ""
        cgstrate = ""
        sgstrate = ""
        igstrate = ""
        custItemId = ""
        cgstType = ""
        sgstType = ""
        igstType = ""
        vCode = "0"
        itemCd = "0"
        xsup = ""
        ordr = ""
        subId = ""
        Subject = ""
        Body = ""
        pname = "SELTEVEL"
        dono = ""
        cstate = ""
        cssup = ""
        mcode = ""
        mrp = ""
        srate = ""
        cdiscount = ""
        Dim Message As String = ""

        ' Holds one status entry per order that got a final outcome. Orders whose transaction
        ' throws get no entry, so they are not reported back.
        Dim lstSeltevelOrder As New List(Of DataMember.OrdStatusSELTEVEL)
        Dim vBillNo As String = ""

        ' Resets the polling timer to mInterval on every run, even when the method exits early.
        TimerAPI.Interval = mInterval

        Dim CommandTimeout As Integer = 0

        ' A missing SELTEVEL row in modulename stops the import before any network call, with only
        ' a log file as the trace.
        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='SELTEVEL'")
        If Not dr.HasRows Then
            CreateTextFile("ErrlogREGISMEDIB.txt", "You are not Registered with DorreTra.")
            dr.Close()
            Exit Sub
        End If
        dr.Close()

        Try
            ' A failed connectivity check or an exception from it both end the run, each writing
            ' its own numbered log file.
            If CheckForInternetConnection() = False Then
                CreateTextFile("ErrlogSELTEVEL_Ord_" & pname & "1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("ErrlogSELTEVEL_Ord_" & pname & "2.txt", ex.Message)
            Exit Sub
        End Try

        Try

            ' The GET response body lands in the shared mStrResponse, and CheckStatusErr is read
            ' straight after it, so nothing may run between the two calls.
            mStrResponse = methodRequestGet(lUrl, "", pname, "GET")

            If CheckStatusErr() Then
                CreateTextFile("ErrlogSELTEVEL_Ord_" & pname & "3_" & mStatusCode.ToString & ".txt", mStrResponse)
            Else

                ' A body that is not a JSON array is ignored silently: mJArr stays Nothing, so no
                ' orders are imported, but the pending-order count at the end still runs.
                Try
                    mJArr = Nothing
                    mJArr = JArray.Parse(mStrResponse)
                Catch ex As Exception

                End Try

                If Not mJArr Is Nothing Then
                    ' Works out the day-end date stored on each order header. A null Dayenddate
                    ' becomes the fallback literal, which is earlier than the cut-off, so today's
                    ' date is used instead. Otherwise the day after the last day end is used.
                    dr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
                    If dr.HasRows Then
                        dr.Read()
                        If dr("dt") < "01-Jan-2015" Then
                            ' Formatting Now and assigning the text back to a Date drops the time
                            ' of day.
                            tday = Format(Now, "dd-MMM-yy")
                        Else
                            tday = dr("dt")
                        End If
                    End If
                    dr.Close()

                    ' Each order is handled on its own: a failure only skips that order, and the
                    ' loop continues with the next one.
                    For j = 0 To mJArr.Count - 1

                        Dim OrdStatus As New DataMember.OrdStatusSELTEVEL

                        vsql = ""
                        dono = ""
                        vCode = ""
                        ordr = ""
                        ' The order number is cut to 20 characters by Truncate. The raw text goes
                        ' into the status entry, and sqlOrdr, with single quotes doubled, is the
                        ' form embedded in SQL literals.
                        ordr = Truncate(mJArr(j)("OrderNo").ToString, 20)
                        Dim sqlOrdr As String = ordr.Replace("'", "''")
                        vCode = mJArr(j)("VendorCode")
                        ' Integer.TryParse is only a numeric check; the parsed value is discarded,
                        ' and vCode is embedded in the SQL as the original text.
                        If Integer.TryParse(vCode, 0) = False Then
                            OrdStatus.orderId = ordr
                            OrdStatus.status = "FAILED"
                            OrdStatus.message = String.Format("Customer Code {0} does not Exist.", vCode)
                            lstSeltevelOrder.Add(OrdStatus)
                            dr.Close()
                            Continue For
                        Else
                            ' The customer must exist in acm with slcd 'CL'. Otherwise the order
                            ' is reported FAILED and no transaction is opened.
                            mStrsql = "select * from acm with(nolock) where slcd='CL' and code='" & vCode & "'"
                            dr = gda.ExecuteDataReader(mStrsql)
                            If dr.HasRows Then
                                dr.Close()
                            Else
                                OrdStatus.orderId = ordr
                                OrdStatus.status = "FAILED"
                                OrdStatus.message = String.Format("Customer Code {0} does not Exist.", vCode)
                                lstSeltevelOrder.Add(OrdStatus)
                                dr.Close()
                                Continue For
                            End If
                        End If

                        ' odt is formatted once per order with DateFormat. The same text is
                        ' written to porder.odt, porder.Orderdt and pordercount.Odt and reused in
                        ' the amount update filter, so those rows match each other exactly.
                        odt = Now.ToString(DateFormat)

                        ' A missing OrderDetails token becomes an empty array, which leaves vsql
                        ' empty and leads to the "Items not found" status below.
                        Dim dtItems = If(mJArr(j)("OrderDetails"), New JArray)

                        For k = 0 To dtItems.Count - 1
                            itemcode = 0
                            OrdQty = 0
                            amt = 0.0

                            itemCd = dtItems(k)("Itemcode")
                            OrdQty = dtItems(k)("Qty")

                            ' Lines with a non-numeric item code, or with a code absent from the
                            ' item table, are skipped silently. The order keeps only the lines
                            ' that matched.
                            If Integer.TryParse(itemCd, 0) = False Then
                                dr.Close()
                                Continue For
                            Else
                                ' Srate and Mrp come back as 0 when null, so the values spliced
                                ' into the insert are never empty.
                                mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where code=" & itemCd
                                dr = gda.ExecuteDataReader(mStrsql)
                            End If

                            If Not dr.HasRows Then
                                dr.Close()
                                Continue For
                            End If

                            dr.Read()
                            srate = dr("Srate").ToString
                            mrp = dr("Mrp").ToString
                            dr.Close()
                            ' Each row is prefixed with a comma, and $$$$ stands for the order
                            ' number that is not reserved yet. Values map to Ordno, PorderNo, odt,
                            ' Slcd, Acno, Itemc, Qty, FQty (amt, always 0), Mrp, rate (srate), Uid
                            ' (pname), Tag 'N', Orderdt, mTime and Remarks. For two lines vsql
                            ' reads ",(...),(...)", and Substring(1) later drops the leading
                            ' comma.
                            vsql = vsql & ",($$$$,'" & sqlOrdr & "','" & odt & "','CL'," & vCode & "," & itemCd & " ," & OrdQty & "," & amt & "," & mrp & "," & srate & "," & "'" & pname & "','N','" & odt & "','" & Format(Now, "hh:mm tt") & "','" & mDtlDisc & "')"
                        Next

                        If Not vsql = "" Then

                            Try

                                ' Reopens the shared connection when it is closed, because
                                ' BeginTransaction needs an open one.
                                If db.State = ConnectionState.Closed Then Connect()

                                ''///////////////// INSERTING DATA INTO ORDERS
                                tran = db.BeginTransaction

                                ' Reads and increments maxordno under an exclusive table lock
                                ' inside the transaction. Concurrent importers wait until commit,
                                ' and a rollback also undoes the increment. For example, maxordno
                                ' 41 gives ordno 42.
                                ordno = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", tran)
                                gda.InsertUpdateDeleteRecord("update control set maxordno=" & ordno, tran)

                                ' Puts the reserved number into every row at once. With ordno 42,
                                ' each ($$$$,...) becomes (42,...).
                                vsql = vsql.Replace("$$$$", ordno)

                                ''/////////////// Check Duplicate Order
                                mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & pname & "' and CustOrdNo='" & sqlOrdr & "'" & _
                                 " Union  select ordno from PorderCountUPD with(nolock) where OrdType='" & pname & "' and CustOrdNo='" & sqlOrdr & "' "
                                ' Runs inside the transaction after the number is reserved. An
                                ' order number already present for this source in PorderCount or
                                ' PorderCountUPD rolls everything back, so maxordno returns to its
                                ' old value.
                                dr = gda.ExecuteDataReader(mStrsql, tran)
                                If dr.HasRows Then
                                    OrdStatus.orderId = ordr
                                    OrdStatus.status = "FAILED"
                                    OrdStatus.message = String.Format("Duplicate Order {0} ", ordr)
                                    lstSeltevelOrder.Add(OrdStatus)
                                    dr.Close()
                                    vsql = ""
                                    tran.Rollback()
                                    Continue For
                                End If
                                dr.Close()

                                ''////////////// INSERTING DATA
                                Dim insSql As String = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate" & _
                                        ",Uid,Tag,Orderdt,mTime,Remarks) values " & vsql.Substring(1)
                                ' All item lines of one order go in as one multi-row insert, so
                                ' either all of them are written or none are.
                                gda.InsertUpdateDeleteRecord(insSql, tran)

                                mStrsql = "insert into pordercount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks) " & _
                                            " values(" & ordno & ",'" & odt & "'," & vCode & "," & SManId & ",'N','" & pname & "','" & Format(Now, "hh:mm tt") & "','" & _
                                            sqlOrdr & "','" & Format(tday, "dd-MMM-yy") & "','" & Format(Now(), "dd-MMM-yy") & "','" & mDtlDisc & "')"
                                gda.InsertUpdateDeleteRecord(mStrsql, tran)

                                gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) " & _
                                              "from pordercount po where po.OrdNo=" & ordno & " and po.odt='" & odt & "' and po.Ordtype='" & pname & "'", tran)

                                ' Only after the commit is the order reported RECEIVED. An
                                ' exception before this point rolls back the transaction and adds
                                ' no status.
                                tran.Commit()

                                OrdStatus.orderId = ordr
                                OrdStatus.status = "RECEIVED"
                                lstSeltevelOrder.Add(OrdStatus)

                            Catch ex As Exception
                                If Not IsDBNull(tran) Then
                                    CreateTextFile("ErrlogSELTEVEL_Ord_" & pname & "4_Err.txt", mStrsql & vbNewLine & ordr & vbNewLine & ex.Message)
                                    ' Rolls back only while the transaction still has a
                                    ' connection, which is the case until it has been committed or
                                    ' rolled back.
                                    If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                                End If
                            End Try

                        Else
                            OrdStatus.orderId = ordr
                            OrdStatus.status = "FAILED"
                            OrdStatus.message = String.Format("Items not found. Order No.: {0}", ordr)
                            lstSeltevelOrder.Add(OrdStatus)
                        End If
                    Next j

                    ' Posts back only when at least one status was collected, wrapped as
                    ' {"result": [...]}.
                    If lstSeltevelOrder.Count > 0 Then
                        mJsonStr = "{""result"":" & JsonConvert.SerializeObject(lstSeltevelOrder) & "}"
                        ' When isErrSeltevel is set, the raw download and the outgoing payload are
                        ' kept together in one file.
                        If isErrSeltevel Then
                            CreateTextFile("Ord_Seltevel.json", mStrResponse & vbNewLine & mJsonStr)
                        End If
                        ' The post response overwrites the downloaded body in mStrResponse, which
                        ' is why the debug file above is written first.
                        mStrResponse = PostRequest(lUrl, mJsonStr, pname)
                        mJsonStr = ""

                        If CheckStatusErr() Then
                            CreateTextFile("ErrlogSELTEVEL_Ord_" & pname & "6_" & mStatusCode.ToString & ".txt", mStrResponse)
                        End If
                    End If

                End If
            End If

            ' Counts this source's imported orders that are still tag 'N' and whose updatestatus
            ' is not 'Y'. If any exist, the user is notified, and the calling thread is then
            ' blocked for 20 seconds.
            Dim mCnt As Integer = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & pname & "' and updatestatus <> 'Y' and tag='N'")
            If mCnt > 0 Then
                ShowNotify("Total " & mCnt & " Order Pending from " & pname, 25000)
                System.Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            CreateTextFile("ErrlogSELTEVEL_Ord_" & pname & "7.txt", ex.Message)
        Finally
            ' Clears the shared request and parse fields so the next import, of either source,
            ' starts without stale data.
            mStrResponse = ""
            mJArr = Nothing
            mJObj = Nothing
            mStrsql = ""
        End Try

    End Sub


    ''' <summary>
    ''' Downloads ZOMEDS orders from lUrl and posts statuses to lStatusUrl. Unlike the SELTEVEL
    ''' import, this one checks for duplicates before opening the transaction and reports each
    ''' missing item separately.
    ''' </summary>
    Public Sub OrderImportZOMEDS(ByVal lUrl As String, ByVal lStatusUrl As String)

        Dim dtbl As DataTable = New DataTable
        Dim dr As OleDbDataReader
        Dim vCode As Long
        Dim itemCd As Long
        Dim j As Integer = 0
        Dim tday As Date
        Dim vsql As String = ""
        Dim itemcode As Long = 0
        Dim amt As Double = 0.0
        Dim pname, srate, mrp As String
        Dim ordno As Integer = 0
        Dim dono, ordr, xsup, cssup, mcode, cstate As String
        Dim OrdQty As Double = 0.0
        Dim ordQ As Double = 0.0
        Dim cdiscount, custItemId, subId, Subject, Body As String
        Dim cgstType, sgstType, igstType As String
        Dim cgstrate, sgstrate, igstrate As String
        Dim mDtlDisc As String = ""
        Dim Remark As String = ""
        Dim SManId As Integer = 0
        Dim ManName As String = ""
        Dim odt As String = ""
        Dim tran As OleDbTransaction = Nothing

        Dim vBillNo As String = ""

        pname = "ZOMEDS"
        dono = ""
        cstate = ""
        cssup = ""
        mcode = ""
        mrp = ""
        srate = ""
        cdiscount = ""
        ManName = ""
        cgstrate = ""
        sgstrate = ""
        igstrate = ""
        custItemId = ""
        cgstType = ""
        sgstType = ""
        igstType = ""
        vCode = 0
        itemCd = 0
        xsup = ""
        ordr = ""
        subId = ""
        Subject = ""
        Body = ""

        Dim mBillNo As String = ""
        Dim mCustRefNo As String = ""

        SManId = 0

        Dim lstZomedOrder As New List(Of DataMember.OrdersZOMEDS)

        TimerAPI.Interval = mInterval

        Dim CommandTimeout As Integer = 0

        ' The registration check looks for the caption ZOMED, not the pname value ZOMEDS.
        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='ZOMED'")
        If Not dr.HasRows Then
            CreateTextFile("ErrlogREGISZOMED.txt", "You are not Registered with DorreTra.")
            dr.Close()

            Exit Sub
        End If
        dr.Close()

        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_ZOMEDS1.txt", "No Internet Connectivity !!! Try later !")

                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ZOMEDS2.txt", ex.Message)

            Exit Sub
        End Try

        Try
            ' Loads the stored token into the shared mToken for the requests that follow. With no
            ' settings row, mToken keeps whatever value it already had.
            dr = gda.ExecuteDataReader("select * from tpsettings where TPName ='ZOMEDSOrder' ")
            If dr.HasRows Then
                dr.Read()
                mToken = dr("Token").ToString()
                dr.Close()
            End If
        Catch ex As Exception
            CreateTextFile("ErrlogOrderZOMEDS.txt", ex.Message)
            Exit Sub
        End Try

        Try

            ' After an HTTP error this returns at once, so the pending-order notice below is
            ' skipped for this run.
            mStrResponse = methodRequestGet(lUrl, "", "", "GET")

            If CheckStatusErr() Then
                CreateTextFile("Errlog_ZOMEDS3_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            ' A body that is not a JSON object throws here and is logged by the outer handler,
            ' which also skips the pending count.
            mJObj = JObject.Parse(mStrResponse)

            ' Only a non-empty "data" array is processed. Anything else falls through to the
            ' pending count.
            If mJObj.GetValue("data").HasValues Then
                mJArr = mJObj.GetValue("data")

                If mJArr.Count > 0 Then

                    dr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
                    If dr.HasRows Then
                        dr.Read()
                        If dr("dt") < "01-Jan-2015" Then
                            tday = Format(Now, "dd-MMM-yy")
                        Else
                            tday = dr("dt")
                        End If
                    End If
                    dr.Close()

                    For j = 0 To mJArr.Count - 1
                        Dim OrdStatus As New DataMember.OrdersZOMEDS
                        vsql = ""
                        dono = ""
                        ordr = ""
                        xsup = ""

                        ordr = Truncate(mJArr(j)("OrderNo").ToString, 20)
                        Dim sqlOrdr As String = ordr.Replace("'", "''")
                        ' Long.TryParse sets vCode to 0 on failure, so a non-numeric vendor code
                        ' is looked up as code 0 and normally reported as not existing.
                        Long.TryParse(mJArr(j)("VendorCode"), vCode)

                        mStrsql = "select * from acm with(nolock) where slcd='CL' and code=" & vCode
                        dr = gda.ExecuteDataReader(mStrsql)
                        If Not dr.HasRows Then
                            OrdStatus.Id = ordr
                            OrdStatus.Status = False
                            OrdStatus.Reason = "Vendor (" & vCode & ") does not exists."
                            lstZomedOrder.Add(OrdStatus)
                            dr.Close()
                            Continue For
                        End If
                        dr.Close()

                        vsql = ""
                        odt = Now.ToString(DateFormat)

                        ' A missing OrderDetails token gives zero lines. The order then adds no
                        ' status at all unless the duplicate check below catches it.
                        Dim dtItems = If(mJArr(j)("OrderDetails"), New JArray)


                        For k = 0 To dtItems.Count - 1
                            itemcode = 0
                            OrdQty = 0
                            amt = 0.0

                            ' A non-numeric item code becomes 0 here and is looked up as item 0.
                            Long.TryParse(dtItems(k)("Itemcode"), itemCd)
                            OrdQty = dtItems(k)("Qty")
                            mStrsql = "select * from item with(nolock) where code=" & itemCd

                            dr = gda.ExecuteDataReader(mStrsql)
                            If Not dr.HasRows Then
                                OrdStatus.Id = ordr
                                OrdStatus.Status = False
                                OrdStatus.Reason = "Item (" & itemCd & ") does not exists."
                                lstZomedOrder.Add(OrdStatus)
                                ' The failed-item entry stays in the list, and a fresh status
                                ' object is started, so a later outcome for the same order does
                                ' not overwrite it. One order can therefore report several item
                                ' failures plus one final result.
                                OrdStatus = New DataMember.OrdersZOMEDS
                                dr.Close()
                                Continue For
                            End If
                            dr.Read()
                            srate = dr("Srate").ToString
                            mrp = dr("Mrp").ToString
                            dr.Close()
                            ' Rows end with a trailing comma here, and the insert below drops the
                            ' last character of vsql instead of the first.
                            vsql = vsql & "($$$$,'" & sqlOrdr & "','" & odt & "','CL'," & vCode & "," & itemCd & " ," & OrdQty & "," & amt & "," & mrp & "," & srate & "," & "'" & pname & "','N','" & odt & "','" & Format(Now, "hh:mm tt") & "','" & mDtlDisc & "'),"
                        Next

                        ''////////////////// Check Duplicate Order
                        mStrsql = "select ordno from PorderCount where OrdType='" & pname & "' and CustOrdNo='" & sqlOrdr & "'" & _
                            " Union  select ordno from PorderCountUPD where OrdType='" & pname & "' and CustOrdNo='" & sqlOrdr & "' "
                        ' This duplicate check runs outside the transaction and before any number
                        ' is reserved. A duplicate order is therefore rejected without touching
                        ' control.
                        dr = gda.ExecuteDataReader(mStrsql)
                        If dr.HasRows Then
                            OrdStatus.Id = ordr
                            OrdStatus.Status = False
                            OrdStatus.Reason = "Duplicate Order."
                            lstZomedOrder.Add(OrdStatus)
                            dr.Close()
                            Continue For
                        End If
                        dr.Close()

                        If Not vsql = "" Then

                            Try


                                If db.State = ConnectionState.Closed Then Connect()

                                ''////////////// INSERTING DATA INTO ORDERS
                                tran = db.BeginTransaction

                                ' Same reservation as in the SELTEVEL import: control is locked
                                ' exclusively until commit or rollback, and the increment is
                                ' undone on rollback.
                                ordno = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", tran)
                                gda.InsertUpdateDeleteRecord("update control set maxordno=" & ordno, tran)

                                vsql = vsql.Replace("$$$$", ordno)

                                mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate" & _
                                    ",Uid,Tag,Orderdt,mTime,Remarks) values " & vsql.Substring(0, Len(vsql) - 1)

                                gda.InsertUpdateDeleteRecord(mStrsql, tran)

                                mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks) " & _
                                            " values(" & ordno & ",'" & odt & "'," & vCode & "," & SManId & ",'N','" & pname & "','" & Format(Now, "hh:mm tt") & "','" & _
                                            sqlOrdr & "','" & Format(tday, "dd-MMM-yy") & "','" & Format(Now(), "dd-MMM-yy") & "','" & mCustRefNo & "')"

                                gda.InsertUpdateDeleteRecord(mStrsql, tran)

                                ' Recomputes the header amount from the order's lines, as
                                ' sum(qty*rate) over matching OrdNo and odt.
                                gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) " & _
                                              "from pordercount po where po.OrdNo=" & ordno & " and po.odt='" & odt & "' and po.Ordtype='" & pname & "'", tran)

                                tran.Commit()

                                OrdStatus.Id = ordr
                                OrdStatus.Status = True
                                OrdStatus.Reason = "Orders Inserted Successfully."
                                lstZomedOrder.Add(OrdStatus)

                            Catch ex As Exception
                                If Not IsDBNull(tran) Then
                                    CreateTextFile("ErrlogZOMEDS4_Err.txt", mStrsql & vbNewLine & ordr & vbNewLine & ex.Message)
                                    If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                                End If
                                ' Every failure here is also logged to a second file, whether or
                                ' not the transaction was rolled back.
                                CreateTextFile("Errlog_ZOMEDS5.txt", ex.Message)
                            End Try

                        End If
                    Next j

                    If lstZomedOrder.Count > 0 Then
                        mJsonStr = JsonConvert.SerializeObject(lstZomedOrder)
                        ' The payload is a form-style body: a did field plus an orders field whose
                        ' value is a JSON object with an "Orders" array.
                        mJsonStr = "did=" & mDeveloperID & "&orders= {  ""Orders"" :" & mJsonStr & "}"

                        mStrResponse = methodRequest(lStatusUrl, mJsonStr, "POST", "")

                        mJsonStr = ""
                        If CheckStatusErr() Then
                            CreateTextFile("ErrlogZOMEDS6_" & mStatusCode.ToString & ".txt", mStrResponse)
                            ' An error from the status post ends the run before the pending-order
                            ' count.
                            Exit Sub
                        End If

                    End If

                End If
            End If

            ' Same pending check as the SELTEVEL import, filtered by pname ZOMEDS. It blocks the
            ' calling thread for 20 seconds whenever any order is pending.
            Dim mCnt As Integer = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & pname & "' and updatestatus <> 'Y' and tag='N'")
            If mCnt > 0 Then
                ShowNotify("Total " & mCnt & " Order Pending from " & pname, 25000)
                System.Threading.Thread.Sleep(20000)
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ZOMEDS7.txt", ex.Message)
        End Try
    End Sub

End Class
