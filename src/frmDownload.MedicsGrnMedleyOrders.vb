' Two form routines exchange order data with remote services over HTTP JSON, through PostRequest,
' and with the local database through gda. InvoiceUploadMEDICS reads pending MEDICS orders that
' have invoices and builds a header-plus-items JSON body for each. It posts each body, then marks
' the orders that were accepted. OrderImportMEDLEY first checks registration and connectivity,
' then pulls MEDLEY orders and checks each customer and item against the masters. It inserts each
' order under a new order number inside a transaction and posts a per-order status list back. Both
' routines share form-level fields (mJsonStr, mStrResponse, mStatusCode, mJArr, mStrsql) and call
' CheckStatusErr right after each PostRequest.
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''''''''''''''''''' INVOICE POSTING ''''''''''''''''''''''''''''
    Private Sub InvoiceUploadMEDICS(lUrl As String)
        ' Each pending order gets its own POST to lUrl, with the auth token appended as a query
        ' string. The order numbers of accepted posts are gathered so that one update at the end
        ' can flag them all.
        Dim mTable As New DataTable
        Dim mTable2 As New DataTable
        Dim mPoNumber, oDate2 As String
        Dim Oamount2 As Integer
        Dim mCustOrdno, oOdt As String
        Dim oOrdNo As Integer = 0
        mPoNumber = ""
        Dim oPackColumn, aParam, oRemarks, msql2, OdtStr As String
        Dim mRndNo As Integer
        Dim mCustomer As String = "MEDICS"
        msql2 = ""
        OdtStr = ""
        mRndNo = 0
        Dim jsonResponse As String = ""
        Dim ordList As String = ""
        mCustOrdno = ""
        aParam = String.Format("?authToken={0}", mAuth)
        oRemarks = ""
        oDate2 = ""
        oPackColumn = ""
        Oamount2 = 0
        TimerAPI.Interval = mInterval
        lUrl = lUrl & aParam
        Dim oVdt, oVno, oVType As String

        '***************************
        Try
            ' The connectivity check runs before any database work. A failure or an exception only
            ' writes a log and exits, so no order status changes and the same orders are picked up
            ' on a later run.
            If Not Me.CheckForInternetConnection() Then
                Me.CreateTextFile("Errlog_" & mCustomer & "Inv1.txt", "No Internet Connectivity !!! Try later !")

                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" & mCustomer & "Inv1.txt", ex.Message)

            Exit Sub
        End Try
        '***************************

        Try
            ' Trade names whose first seven characters are CYNODEX, and the names CYNOREX and
            ' ELNOREL, report i.Pic as purchaseUOM. All other names use i.Pack. This expression is
            ' spliced into the line query below.
            If Strings.Left(mTradename, 7) = "CYNODEX" Or mTradename = "CYNOREX" Or mTradename = "ELNOREL" Then
                oPackColumn = "isnull(i.Pic,'') "
            Else
                oPackColumn = "isnull(i.Pack,'') "
            End If
            ' An order is pending when updatestatus is 'P', or when it is not 'Y' and tag is 'P'.
            ' The inner join on ordno text and account keeps only orders that already have a
            ' Salepurchase1 invoice, and distinct collapses repeated join rows. Style 106 dates
            ' have their spaces replaced by hyphens so they can be reused as literals in the next
            ' queries.
            mTable = gda.GetDataTable("select distinct po.OrdNo,po.CustOrdNo,Replace(convert(nvarchar,po.Odt,106),' ','-') as [Odt],po.PurVtype as [Vtype],po.PurVno as [Vno],replace(convert(nvarchar,po.PurVdt,106),' ','-') as [Vdt],po.Acno,po.SMan,isnull(po.Remarks,'') as [Remarks] from pordercount Po with(nolock) inner join Salepurchase1 s on s.ordno = convert(nvarchar,po.OrdNo) and po.acno=s.acno  where OrdType = '" & mCustomer & "' and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P'))")

            For Each MRow As DataRow In mTable.Rows
                oOrdNo = MRow("OrdNo")
                mPoNumber = MRow("Custordno")
                oOdt = MRow("Odt").ToString
                oRemarks = MRow("Remarks").ToString
                oVno = MRow("Vno").ToString
                oVdt = MRow("Vdt").ToString
                oVType = MRow("Vtype").ToString

                ' The header query is keyed by the invoice's Vno, Vdt and type. The PO number and
                ' remarks are injected as literals with single quotes doubled. customerCode
                ' prefers Altercode and falls back to Code. The address appends address1 and
                ' address2 with commas, and PIN with a hyphen, only when each is non-empty.
                msql2 = "select '" & Replace(mPoNumber, "'", "''") & "' as [poNumber],s1.Vno as [grnId], s1.GstVno as [invoiceNumber],convert(nvarchar,s1.Vdt,101) as [invoiceDate],case when isnull(a.Altercode,'')<>'' then a.Altercode else convert(varchar,a.Code) end as [customerCode],a.Name as [customerName],isnull(ae.City,'') as [customerLocation],isnull(a.address,'') + (case when isnull(a.address1,'')<>'' then ','+a.address1 else '' End + case when isnull(a.address2,'')<>'' then ','+a.address2 else '' End + case when isnull(ae.PIN,'')<>'' then '-' + convert(nvarchar(20),ae.PIN) else '' end) as [customerAddress],'Pharmacy' as [deliverToStore],convert(varchar,m.code) as [supplierCode],m.name as [supplierName],'' as [supplierGSTIN],'" & Replace(oRemarks, "'", "''") & "' as [remarks],'INR' as [baseCurrencyCode],'INR' as [purchaseCurrencyCode],1.0 as [exchangeRate],convert(decimal(18,2),isnull(s1.Amt,0) + isnull(s1.disamtit,0))  as [totalGrossAmount],convert(decimal(18,2),isnull(s1.disamtit,0)) as [totalDiscountAmount],isnull(s1.Taxamt,0) as [totalTaxAmount],0.00 as [totalFreightAmt],isnull(s1.Rndamt,0) as [totalroundOffAmt],convert(decimal(18,2),isnull(s1.Amt,0)) as [totalNetAmount] from Salepurchase1 s1 with(nolock) inner join Acm a with(nolock) on a.code=s1.Acno and a.slcd='CL' left join AcmExtra ae with(nolock) on ae.code=a.Code  and ae.slcd='CL' left join Master m with(nolock) on m.code=s1.SMan and m.slcd='SM'  where s1.vno=" & oVno & " and s1.vdt='" & oVdt & "' and vtyp='" & oVType & "' "

                mTable2 = gda.GetDataTable(msql2)

                If mTable2.Rows.Count > 0 Then
                    ' SerializeObject turns the DataTable into an array, and Substring(1, len-3)
                    ' strips the leading "[" and the closing "}]". For example, [{"a":1}] (9
                    ' characters) becomes {"a":1, and the comma added then lets "items" be
                    ' appended before the object is closed.
                    mJsonStr = JsonConvert.SerializeObject(mTable2)
                    mJsonStr = mJsonStr.Substring(1, Len(mJsonStr) - 3) & ","

                    ' expiryDate is built from the first two and last two characters of s2.expiry,
                    ' so "05/26" becomes 01/05/2026. conversionFactor uses Pack when it is numeric
                    ' and Unit otherwise. grossAmount is Qty × NtRate, for example 10 × 12.50 =
                    ' 125.00.
                    msql2 = "select s2.srlno as [poLineId],s2.Itemc as [itemCode],i.Name as [itemName]," & oPackColumn & " as [purchaseUOM],case when isnumeric(i.Pack)=1 then i.Pack else convert(nvarchar,i.Unit) End as [conversionFactor],convert(int,s2.Qty) as [purchaseQuantity],convert(int,s2.fqty) as [freeQuantity],s2.NtRate as [rate],convert(decimal(18,2),isnull(s2.Mrp,0)) as [mrp],isnull(s2.Batch,'') as [batchNumber],'01/'+left(s2.expiry,2) + '/20' + right(s2.expiry,2) as [expiryDate],convert(decimal(18,2),s2.Qty * s2.NtRate) as[grossAmount],convert(decimal(18,2),s2.Dis) as [discountAmount],(s2.CGST+s2.SGST+s2.IGST+s2.GSTCess) as [taxPercentage],convert(decimal(18,2),(s2.CGSTAmt+s2.SGSTAmt+s2.IGSTAmt+GSTCessAmt)) as [taxAmount],convert(decimal(18,2),(s2.NetAmt+s2.Taxamt)) as [netAmount]  from salepurchase2 s2  with(nolock) left join item i with(nolock) on i.code=s2.itemc  where s2.vtype='" & oVType & "' and s2.vno=" & oVno & " and s2.Vdt='" & oVdt & "' order by poLineId "
                    mTable2.Dispose()
                    mTable2 = gda.GetDataTable(msql2)

                    ' The finished body is one object of the form {header fields,"items":[line
                    ' objects]}.
                    mJsonStr = mJsonStr & """items"":" & JsonConvert.SerializeObject(mTable2) & "}"

                    mStrResponse = PostRequest(lUrl, mJsonStr, mCustomer)

                    ' When isErrMedic is set, the response and the request body are kept in a file
                    ' for inspection.
                    If Me.isErrMedic Then Me.CreateTextFile("InvStatus_" & mCustomer & ".json", mStrResponse & vbCrLf & mJsonStr)

                    ' The first rejected post stops the loop, and its status code goes into the
                    ' log file name. Orders accepted before it are still in ordList and are still
                    ' flagged below, while the rejected order and any later ones stay pending.
                    If Me.CheckStatusErr Then
                        Me.CreateTextFile("Errlog_" & mCustomer & "Inv_" & mStatusCode.ToString & ".txt", mStrResponse)
                        Exit For
                    Else
                        ' ordList grows as ",12,15", and Substring(1) in the update removes the
                        ' leading comma to give "12,15".
                        ordList = ordList & "," & oOrdNo

                        mCustOrdno = ""
                        mJsonStr = ""
                        mStrResponse = ""
                    End If
                End If
            Next
            mTable.Dispose()
            If ordList <> "" Then
                msql2 = "update pordercount set UpdateStatus='Y'  where OrdType = '" & mCustomer & "' and  Ordno in (" & ordList.Substring(1) & ")"
                gda.GetDataTable(msql2)
            End If

        Catch ex As Exception
            ' An exception skips the status update above, so orders already posted in this run
            ' stay pending and are posted again on the next run.
            CreateTextFile("Errlog_" & mCustomer & "Inv3.txt", ex.Message)

        Finally
            mTable.Dispose()
            mJsonStr = ""
            mStrResponse = ""

        End Try
    End Sub
    ''' <summary>
    ''' This routine asks the service for orders using mToken, creates local porder/pordercount rows
    ''' for each valid order, and then posts an acknowledgement that lists the outcome of every
    ''' order. Processing only starts when a registration row exists in modulename.
    ''' </summary>
    Public Sub OrderImportMEDLEY(Optional lUrl As String = "")
        Dim regDt As Date
        Dim mTrans As OleDbTransaction
        Dim Sdr As OleDbDataReader

        Dim mTable As New DataTable
        Dim mjson As JObject

        Dim ocode, mCustOrdNo As String
        Dim oFreeQty As Double
        Dim itemc, mMrp, orno, odate As String
        Dim newOrdNo As Integer = 0
        Dim ordRemarks, omsg As String
        Dim oQty As Integer
        Dim ordtime, ordt As String
        Dim delvti As Integer = 0
        Dim oRate, mgs2, ackUrl, ordValues, msql2 As String
        Dim lCount As Integer = 0
        Dim mCustomer As String
        Dim medleyOrders As List(Of DataMember.OrdStatusMEDLEY)
        Dim nDelvtp As Integer = 0
        Dim sqlCustOrdNo As String
        Dim custFound, itemFound As Boolean
        Dim oDetails As JToken
        oQty = 0
        oFreeQty = 0
        odate = ""
        ordt = ""
        ocode = "0"
        itemc = "0"
        ordRemarks = ""
        ordtime = ""
        ordValues = ""
        mgs2 = ""
        mCustomer = "MEDLEY"
        mCustOrdNo = ""
        orno = ""
        ackUrl = ""
        omsg = ""
        oRate = ""
        mMrp = ""
        ' Each incoming order adds at most one entry here: unknown customer, duplicate, no usable
        ' items, or success. An order whose transaction throws adds no entry.
        medleyOrders = New List(Of DataMember.OrdStatusMEDLEY)()
        Dim ms As String = ""

        TimerAPI.Interval = mInterval
        mjson = New JObject()

        ackUrl = mAuth & "/order/integration/es/ack-insert/"

        ' Without a modulename row whose caption is MEDLY, the routine logs and exits before any
        ' network call.
        Sdr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='MEDLY'")
        If Not Sdr.HasRows Then
            CreateTextFile("ErrlogREGISMEDLEY.txt", "You are not Registered with DorreTra.")
            Sdr.Close()
            Exit Sub
        End If
        Sdr.Close()

        Try
            If Not Me.CheckForInternetConnection() Then
                CreateTextFile("ErrlogMEDLEY_Ord_" & mCustomer & "1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("ErrlogMEDLEY_Ord_" & mCustomer & "2.txt", ex.Message)
            Exit Sub
        End Try

        Try

            ' The body carries mToken as MedleyId. A response that is not a JSON object makes
            ' JObject.Parse throw, and the outer handler logs it.
            mJsonStr = "{""MedleyId"" :""" & mToken & """}"
            mStrResponse = PostRequest(lUrl, mJsonStr, mCustomer)

            mjson = JObject.Parse(mStrResponse)


            If Me.CheckStatusErr Then
                Me.CreateTextFile("ErrlogSELTEVEL_Ord_" & mCustomer & "3_" & mStatusCode.ToString & ".txt", mStrResponse)
            Else
                Try
                    ' A failed cast is swallowed. mJArr is cleared in the Finally block, so an
                    ' unusable Orders value leaves it Nothing and the check below skips
                    ' processing.
                    mJArr = CType(mjson("Orders"), JArray)

                Catch ex As Exception

                End Try

                If mJArr IsNot Nothing Then

                    ' regDt is the day after info.Dayenddate, with 2000 as the fallback when the
                    ' value is null. Any value before 2015 is replaced by today. regDt is stored
                    ' as DayEndDate on each new pordercount row.
                    Sdr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
                    If Sdr.HasRows Then
                        Sdr.Read()
                        If Sdr("dt") < "01-Jan-2015" Then
                            regDt = Format(Now, "dd-MMM-yy")
                        Else
                            regDt = CDate(Sdr("dt"))
                        End If
                    End If
                    Sdr.Close()

                    For i As Integer = 0 To mJArr.Count - 1

                        Dim medleyDorretraOrder As New DataMember.OrdStatusMEDLEY()
                        ordValues = ""
                        ocode = ""
                        mCustOrdNo = ""
                        ' The order number is cut to 20 characters. A quote-doubled copy
                        ' (sqlCustOrdNo) is the one used inside SQL text.
                        mCustOrdNo = StringExt.Truncate(mJArr(i)("OrderNo").ToString, 20)
                        ocode = mJArr(i)("VendorCode")
                        sqlCustOrdNo = Replace(mCustOrdNo, "'", "''")

                        custFound = False
                        ' Only a numeric VendorCode is looked up, among client accounts (slcd
                        ' 'CL'). nDelvtp only receives the parsed number. A non-numeric or unknown
                        ' code records a "does not Exist" entry and moves on to the next order.
                        If Integer.TryParse(ocode, nDelvtp) Then
                            mStrsql = "select * from acm with(nolock) where slcd='CL' and code='" & ocode & "'"
                            Sdr = gda.ExecuteDataReader(mStrsql)
                            custFound = Sdr.HasRows
                        End If
                        If Not custFound Then
                            medleyDorretraOrder.MedleyOrderId = mCustOrdNo
                            medleyDorretraOrder.EasysolOrderId = ""
                            medleyDorretraOrder.Remarks = String.Format("Customer Code {0} does not Exist.", ocode)
                            medleyOrders.Add(medleyDorretraOrder)
                            Sdr.Close()
                            Continue For
                        End If
                        Sdr.Close()

                        ' odate fills odt and Orderdt. The amount update matches rows on this same
                        ' string, so all three must stay in one format.
                        odate = Now.ToString(DateFormat)

                        ' A missing OrderDetails is treated as an empty array, which ends in the
                        ' "Items not found" entry.
                        oDetails = If(mJArr(i)("OrderDetails"), New JArray)

                        For j As Integer = 0 To oDetails.Count() - 1

                            itemc = oDetails(j)("itemcode")
                            oQty = oDetails(j)("qty")
                            itemFound = False
                            ' A line whose item code is non-numeric or unknown is dropped without
                            ' any entry. Rate and MRP come from the item master, not from the
                            ' incoming order.
                            If Integer.TryParse(itemc, nDelvtp) Then
                                mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where code=" & itemc
                                Sdr = gda.ExecuteDataReader(mStrsql)
                                itemFound = Sdr.HasRows
                            End If
                            If Not itemFound Then
                                Sdr.Close()
                                Continue For
                            End If


                            Sdr.Read()
                            oRate = Sdr("Srate").ToString
                            mMrp = Sdr("Mrp").ToString

                            Sdr.Close()


                            ' $$$$ stands in for the order number, which is only allocated inside
                            ' the transaction below. oFreeQty is always 0 here, so FQty is stored
                            ' as 0, and ordtime fills Remarks.
                            ordValues = ordValues & ",($$$$,'" & sqlCustOrdNo & "','" & odate & "','CL'," & ocode & "," & itemc & " ," & oQty & "," & oFreeQty & "," & mMrp & "," & oRate & ",'" & mCustomer & "','N','" & odate & "','" & Format(Now, "hh:mm tt") & "','" & ordtime & "')"


                        Next j

                        ' Numbering the order, checking for duplicates and writing the header and
                        ' lines all happen in one transaction, so a rollback undoes every step.
                        If ordValues <> "" Then
                            Try
                                If db.State = ConnectionState.Closed Then Connect()
                                mTrans = db.BeginTransaction
                                ' TabLockx holds the control table until commit or rollback, so
                                ' two imports cannot take the same number. A maxordno of 41 gives
                                ' order 42. A rollback for a duplicate also restores 41.
                                newOrdNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", mTrans) ''  MAxOrdno+1
                                gda.InsertUpdateDeleteRecord("update control set maxordno=" & newOrdNo, mTrans)
                                ordValues = ordValues.Replace("$$$$", newOrdNo)

                                ' A CustOrdNo already in PorderCount or PorderCountUPD for MEDLEY
                                ' counts as a duplicate. The order is rolled back and reported,
                                ' and nothing is inserted.
                                mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & mCustomer & "' and CustOrdNo='" & sqlCustOrdNo & "' Union  select ordno from PorderCountUPD with(nolock) where OrdType='" & mCustomer & "' and CustOrdNo='" & sqlCustOrdNo & "' "
                                Sdr = gda.ExecuteDataReader(mStrsql, mTrans)
                                If Sdr.HasRows Then
                                    medleyDorretraOrder.MedleyOrderId = mCustOrdNo
                                    medleyDorretraOrder.EasysolOrderId = ""
                                    medleyDorretraOrder.Remarks = String.Format("Duplicate Order [{0}].", mCustOrdNo)
                                    medleyOrders.Add(medleyDorretraOrder)
                                    Sdr.Close()

                                    ordValues = ""
                                    mTrans.Rollback()
                                    Continue For
                                End If
                                Sdr.Close()

                                ' All line tuples go into a single multi-row VALUES insert, and
                                ' Substring(1) drops the leading comma.
                                msql2 = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & ordValues.Substring(1)
                                gda.InsertUpdateDeleteRecord(msql2, mTrans)

                                ' The header row gets SMan = 0 (delvti), tag 'N' and empty
                                ' remarks. The tag 'N' makes the row count as pending in the
                                ' notification query below.
                                mStrsql = "insert into pordercount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks)  values(" & newOrdNo & ",'" & odate & "'," & ocode & "," & delvti & ",'N','" & mCustomer & "','" & Format(Now, "hh:mm tt") & "','" & sqlCustOrdNo & "','" & Format(regDt, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "','" & ordRemarks & "')"
                                gda.InsertUpdateDeleteRecord(mStrsql, mTrans)


                                ' The header amount is the sum of qty × rate over the order's
                                ' lines. Lines of 10 × 25 and 4 × 12.5 give 300.
                                gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & newOrdNo & " and po.odt='" & odate & "' and po.Ordtype='" & mCustomer & "'", mTrans)
                                mTrans.Commit()

                                medleyDorretraOrder.MedleyOrderId = mCustOrdNo
                                medleyDorretraOrder.EasysolOrderId = newOrdNo
                                medleyDorretraOrder.Remarks = String.Format("Success Order {0} ", mCustOrdNo)
                                medleyOrders.Add(medleyDorretraOrder)
                            Catch ex As Exception
                                ' The failing SQL and the order number are logged. The rollback
                                ' runs only while the transaction still has a connection, which
                                ' avoids a second exception after a commit or a closed connection.
                                If Not IsDBNull(mTrans) Then
                                    CreateTextFile("ErrlogMEDLEY_Ord_" & mCustomer & "4_Err.txt", mStrsql & vbCrLf & mCustOrdNo & vbCrLf & ex.Message)
                                    If mTrans IsNot Nothing AndAlso mTrans.Connection IsNot Nothing Then mTrans.Rollback()
                                End If
                            End Try
                        Else
                            ' The customer exists, but no line had a known numeric item code.
                            medleyDorretraOrder.MedleyOrderId = mCustOrdNo
                            medleyDorretraOrder.EasysolOrderId = ""
                            medleyDorretraOrder.Remarks = String.Format("Items not found. Order No.: {0}", mCustOrdNo)
                            medleyOrders.Add(medleyDorretraOrder)
                        End If
                    Next i
                    If medleyOrders.Count > 0 Then
                        ' The acknowledgement repeats MedleyId and carries the status list as
                        ' Orders, and it is sent only when the list has at least one entry.
                        mJsonStr = "{""MedleyId"" :""" & mToken & """,""Orders"":" & JsonConvert.SerializeObject(medleyOrders) & "}"
                        If Me.isErrMEDLEY Then Me.CreateTextFile("Ord_Seltevel.json", mStrResponse & vbCrLf & mJsonStr)

                        mStrResponse = PostRequest(ackUrl, mJsonStr, mCustomer)
                        mJsonStr = ""

                        If Me.CheckStatusErr Then
                            Me.CreateTextFile("ErrlogMEDLEY_Ord_" & mCustomer & "6_" & mStatusCode.ToString & ".txt", mStrResponse)
                        End If

                    End If ''Medley List Nothing Cond

                End If ''Json Nothing

            End If ''Medley Mstatus Cond

            ' Orders tagged 'N' that are not yet 'Y' are counted. If any exist, a notification
            ' shows for 25000 ms and the calling thread then sleeps for 20 seconds.
            lCount = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & mCustomer & "' and updatestatus <> 'Y' and tag='N'")
            If lCount > 0 Then
                Me.ShowNotify("Total " & lCount & " Order Pending from " & mCustomer, 25000)
                Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            CreateTextFile("ErrlogMEDLEY_Ord_" & mCustomer & "7.txt", ex.Message)

        Finally
            ' Clearing the shared fields means the next run, and the other routines that use them,
            ' start without leftover responses, arrays or SQL.
            mStrResponse = ""
            mJArr = Nothing
            mJObj = Nothing
            mStrsql = ""

        End Try

    End Sub


End Class
