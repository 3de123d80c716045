Imports System.Data.OleDb

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    'AIOCD----------

    Private Sub AccessOrderAIOCD()

        ' PorderNoOld remembers the last order number that received a new OrdNo, so each order
        ' gets exactly one.
        Dim PorderNo As String = "", PorderNoOld As String = ""
        Dim itemcd As Long = 0, AcCode As Long = 0, dtOrderTbl As New DataTable, MaxNo As Integer = 0
        Dim Odate As Date, ConfirmCode As String = ""
        Dim rd As OleDbDataReader, Tran As OleDb.OleDbTransaction = Nothing, StrIns As String = ""
        Dim Qty As Double = 0, Fqty As Double = 0, mRate As String = "", mMrp As String = ""
        Dim Odt As String = "", mUid As String = "AIOCD", lInsertFailed As Boolean = False
        ' The three credentials are percent-escaped, so characters such as & or = in them cannot
        ' split the query string.
        Dim reqParam As String = String.Format("?DeveloperID={0}&UserID={1}&Password={2}", Uri.EscapeDataString(mDeveloperID), Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mPassword))
        Dim strOrderUrl As String = "http://api.smartstockist.in/api/SmartDownloads/SalesOrders" & reqParam

        TimerAPI.Interval = mInterval

        Try
            ' Processing continues only when CreateTextFileAIOCD returns True, and only then is
            ' AiocdOrderData read; this exit still runs the Finally.
            If CreateTextFileAIOCD(strOrderUrl) = False Then Exit Sub

            ' The rows must carry OrderNo, BuyerCode, OrderDate, ProductCode, Quantity,
            ' FreeQuantity and BatchId, all read below.
            dtOrderTbl = AiocdOrderData()
            If dtOrderTbl.Rows.Count > 0 Then

                ' This LINQ query is deferred, so it is enumerated again by the Count test after
                ' the loop.
                Dim distinctOrdno = dtOrderTbl.AsEnumerable().Select(Function(r) r.Field(Of String)("OrderNo")).Distinct()
                For Each dc In distinctOrdno

                    PorderNo = dc

                    ' Also deferred: indexing the first row and calling Count each re-run the
                    ' filter over dtOrderTbl.
                    Dim vno_Orderlist = From p In dtOrderTbl.AsEnumerable() Where p.Field(Of String)("OrderNo") = dc
                    ' An order already stored under uid AIOCD with this order number and buyer is
                    ' skipped whole, which keeps a repeated download from inserting it twice. The
                    ' buyer comes from the order's first row, and quotes in the order number are
                    ' doubled.
                    mStrsql = "select * from porder where uid='" & mUid & "' and Porderno='" & Replace(dc, "'", "''") & "' and acno=" & CLng(vno_Orderlist(0)("BuyerCode"))

                    rd = gda.ExecuteDataReader(mStrsql)
                    ' The reader is closed in both branches before the next command runs on the
                    ' same connection.
                    If rd.HasRows Then
                        rd.Close()
                    Else
                        rd.Close()
                        ' Reset for each order, so one INSERT carries only that order's lines.
                        StrIns = ""
                        If vno_Orderlist.Count > 0 Then
                            For Each mRow In vno_Orderlist
                                AcCode = mRow.Item("BuyerCode")
                                Odate = Convert.ToDateTime(mRow.Item("OrderDate"))
                                Odt = Odate.ToString(DateFormat)
                                itemcd = mRow.Item("ProductCode")
                                Qty = mRow.Item("Quantity")
                                Fqty = mRow.Item("FreeQuantity")
                                ' ConfirmCode is overwritten per line, so after the loop it holds
                                ' the BatchId of the last new line processed.
                                ConfirmCode = mRow.Item("BatchId").ToString


                                ' Lines whose product code is not in item are dropped from the
                                ' order. The rate and MRP come from the local item row, not from
                                ' the download.
                                mStrsql = "select code,Srate,Mrp from item where code=" & itemcd & ""
                                rd = gda.ExecuteDataReader(mStrsql)
                                If rd.HasRows = False Then
                                    rd.Close()
                                    Continue For
                                Else
                                    rd.Read()
                                    mRate = rd.Item("Srate").ToString
                                    mMrp = rd.Item("Mrp").ToString
                                    rd.Close()

                                End If

                                ' PorderNo changes once per order, so OrdNo is fetched once and
                                ' shared by all the order's lines, e.g. with max(OrdNo) at 41
                                ' every line of the next new order gets 42.
                                If PorderNo <> PorderNoOld Then
                                    ' GetRecordsCount turns an empty porder into 0, so the first
                                    ' order ever stored gets OrdNo 1.
                                    MaxNo = gda.GetRecordsCount("select max(OrdNo) from porder")
                                    MaxNo = MaxNo + 1
                                    PorderNoOld = PorderNo
                                End If

                                ' Each line becomes one parenthesised VALUES row followed by a
                                ' comma. Slcd gets CL, Tag gets N, odt and Orderdt both get the
                                ' order date, and mTime gets the current time as hh:mm tt.
                                StrIns = StrIns + "(" & MaxNo & ",'" & Replace(PorderNo, "'", "''") & "','" & Odt & "','" & "CL" & "'," & AcCode & "," & itemcd & " ," & Qty & "," & Fqty & "," & mRate & _
                                ",'" & mUid & "','" & "N" & "','" & Odt & "','" & Format(Now, "hh:mm tt") & "'),"
                            Next
                            Try
                                ' BeginTransaction needs an open connection, and DataAccess
                                ' reopens the connection only for calls without a transaction, so
                                ' it is reopened here first.
                                If db.State = ConnectionState.Closed Then Connect()
                                Tran = db.BeginTransaction()
                                ' Substring removes the trailing comma so all lines go in one
                                ' multi-row statement. If every line was dropped, StrIns is empty
                                ' and Substring throws, so the Catch rolls back and sets
                                ' lInsertFailed.
                                mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,rate,Uid,Tag,Orderdt,mTime) values " & StrIns.Substring(0, Len(StrIns) - 1) & ";"
                                gda.InsertUpdateDeleteRecord(mStrsql, Tran)
                                Tran.Commit()
                            Catch exp As Exception
                                ' Tran may still hold an earlier order's committed transaction,
                                ' whose Connection is then Nothing, so only a live transaction is
                                ' rolled back.
                                If Tran IsNot Nothing AndAlso Tran.Connection IsNot Nothing Then Tran.Rollback()
                                CreateTextFile("Errlog_AIOCD4.txt", exp.Message)
                                ' Later orders are still tried, but one failure is enough to
                                ' withhold the batch confirmation below.
                                lInsertFailed = True
                            End Try
                        End If
                    End If

                Next dc

                ' Confirms only when the feed had orders, at least one new line set ConfirmCode,
                ' and no insert failed. If every order was already stored, ConfirmCode stays empty
                ' and nothing is confirmed.
                If distinctOrdno.Count > 0 AndAlso ConfirmCode <> "" AndAlso Not lInsertFailed Then
                    ''First ACK Batch_Id
                    mStrResponse = PostRequest("http://api.smartstockist.in/api/SmartDownloads/ConfirmDownload?BatchID=" & ConfirmCode, "", "")
                    ' On an error status the response body is logged in a file named with the
                    ' status code.
                    If CheckStatusErr() Then
                        CreateTextFile("Errlog_AIOCD5_" & mStatusCode.ToString & ".txt", mStrResponse)
                        Exit Sub
                    End If
                End If
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_AIOCD6.txt", ex.Message)
        Finally
            ' Runs on every exit from the Try, including the early Exit Subs.
            dtOrderTbl.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one pipe-delimited text from the sale lines of AIOCD orders pending in pordercount,
    ''' posts it once, and marks those orders Y only after the status check passes.
    ''' </summary>
    Private Sub InvoiceAIOCD()
        Dim AcType As String = "AIOCD"
        Dim OrderDate As String
        Dim BillDate, Ostr As String
        Dim CustOrdNo As String = "", SqlStr As String = ""
        Dim TotalAmt As String
        Dim rd As OleDbDataReader, rd2 As OleDbDataReader
        Dim reqParam As String = String.Format("?DeveloperID={0}&UserID={1}&Password={2}", Uri.EscapeDataString(mDeveloperID), Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mPassword))
        Dim strApiUploadInvoice As String = "http://api.smartstockist.in/api/SmartUploads/Invoices" & reqParam

        Dim UpdSql As String
        Dim TotalRecords As Integer = 0, TotalLoops As Integer = 0, mSize As Integer = 50
        Dim OrdNo As Integer = 0
        Dim mVno As String, mVtyp As String, dtOrdTbl As New DataTable, UpdString As String = ""


        TimerAPI.Interval = mInterval


        Try
            ' A False result or an exception here ends the pass before any database call.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_AIOCDInv1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_AIOCDInv2.txt", ex.Message)
            Exit Sub
        End Try


        Try
            ' An order is pending when updatestatus is P, or when tag is P and updatestatus is not
            ' yet Y; the order list below uses the same filter.
            TotalRecords = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & AcType & "' and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P'))")
            ' CInt rounds halves to even, so the next test bumps any count rounded down, e.g. 120
            ' gives 2 then 3, 125 gives 2 then 3, 175 gives 4 directly.
            TotalLoops = CInt(TotalRecords / mSize)
            If TotalLoops < TotalRecords / mSize Then TotalLoops = TotalLoops + 1
            If TotalRecords = 0 Then Exit Sub

            ' Header of 45 pipe-separated columns. The appends in the inner loop must keep this
            ' exact order and count.
            Ostr = "BuyerCode|BillDate|ChallanDate|BillNumber|ChallanNumber|ProductCode|Reason|UPC|MRP|Batch|Expiry|Quantity|FreeQuantity|Rate|Amount|Discount|DiscountAmount|" & _
                        "AddlScheme|AddlSchemeAmount|AddlDiscount|AddlDiscountAmount|DeductableBeforeDiscount|MRPInclusiveTax|VATApplication|VAT|AddlTax|CST|HSN|SGST|SGSTAmount|CGST|CGSTAmount|" & _
                        "IGST|IGSTAmount|Cess|CessAmount|BaseSchemeQuantity|BaseSchemeFreeQuantity|NetInvoiceAmount|PaymentDueDate|OrderNumber|OrderDate|Remarks|CompanyName|LastTransactionDate" & vbCrLf

            dtOrdTbl = gda.GetDataTable("select ordno,custordno,odt from pordercount with(nolock) where OrdType = '" & AcType & "' " & _
                          " and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P')) order by ordno ")


            For Each row As DataRow In dtOrdTbl.Rows

                OrdNo = CInt(row("ordno"))
                CustOrdNo = CStr(row("custordno"))
                ' OrderDate goes into the OrderNumber/OrderDate pair together with CustOrdNo on
                ' every line of this order.
                OrderDate = Convert.ToDateTime(row("odt")).ToString(DateFormat)

                ' ordno is compared as quoted text against salepurchase1.
                SqlStr = "select Vno,Vdt,Vtyp,convert(decimal(18,2),amt) as [TotalAmt] from salepurchase1 with(nolock) where ordno='" & OrdNo & "'"
                rd = gda.ExecuteDataReader(SqlStr)
                If rd.HasRows Then

                    While rd.Read
                        mVno = rd.Item("Vno").ToString
                        ' BillDate is both an output field and the date used to match
                        ' salepurchase2.Vdt in the line query.
                        BillDate = CDate(rd.Item("Vdt")).ToString(DateFormat)
                        mVtyp = rd.Item("Vtyp").ToString
                        TotalAmt = rd.Item("TotalAmt").ToString

                        ' Columns with no local source come back as '' (CST as 0), so each line
                        ' can be built by column name. Lines are matched to the voucher by type,
                        ' number and bill date.
                        SqlStr = "select s2.acno,s2.Itemc,i.UPCCode as [UPC],convert(decimal(18,2),isnull(s2.Mrp,0)) as [MRP],s2.Batch,s2.Expiry " & _
                            " ,convert(int,s2.Qty) as [Qty],convert(int,s2.fqty) as [FQty],convert(decimal(18,2),s2.Ntrate) as [Rate] " & _
                            " ,convert(decimal(18,2),s2.NetAmt) as [Amount] ,s2.Dis as [Discount] ,convert(decimal(18,2),s2.Disamt) as [DisAmt] " & _
                            " ,0 as [CST],isnull(i.HSNCode,'') as [HSN],convert(decimal(18,2),isnull(s2.GSTCess,0)) as [Cess] " & _
                            " ,convert(decimal(18,2),isnull(s2.GSTCessAmt,0)) as [CessAmt],convert(decimal(18,2),isnull(s2.CGST,0)) as [CGST] " & _
                            " ,convert(decimal(18,2),isnull(s2.CGSTAmt,0)) as [CGSTAmt],convert(decimal(18,2),isnull(s2.SGST,0)) as [SGST] " & _
                            " ,convert(decimal(18,2),isnull(s2.SGSTAmt,0)) as [SGSTAmt],convert(decimal(18,2),isnull(s2.IGST,0)) as [IGST]" & _
                            " ,convert(decimal(18,2),isnull(s2.IGSTAmt,0)) as [IGSTAmt]  " & _
                            " ,'' as ChDate,'' as ChNo,'' as Reason,'' as AddScheme, '' as AddSchAmt,'' as AddDis,'' as AddDisAmt,'' as DeductAmt,'' as MrpInclusive " & _
                            " ,'' as VatApp,'' as [Vat],'' as AddlTax,'' as BSchQty,'' as BSchFqty,'' as PayDueDt,'' as Remarks,c.name as [CompName],'' as Ldate " & _
                            " from salepurchase2 s2  with(nolock)" & _
                            " left join item i with(nolock) on i.code=s2.itemc" & _
                            " left join company c with(nolock) on (c.code=i.compcode and i.code=s2.Itemc) " & _
                            " where s2.vtype='" & mVtyp & "' and s2.vno=" & mVno & " and s2.Vdt='" & BillDate & "'"

                        rd2 = gda.ExecuteDataReader(SqlStr)

                        While rd2.Read()

                            Ostr = Ostr & rd2.Item("acno").ToString
                            Ostr = Ostr & "|" & BillDate
                            Ostr = Ostr & "|" & rd2.Item("ChDate").ToString '' Challan Date
                            Ostr = Ostr & "|" & mVno
                            Ostr = Ostr & "|" & rd2.Item("ChNo").ToString '' Challan Number
                            Ostr = Ostr & "|" & rd2.Item("Itemc").ToString
                            Ostr = Ostr & "|" & rd2.Item("Reason").ToString '' Reason

                            Ostr = Ostr & "|" & rd2.Item("UPC").ToString
                            Ostr = Ostr & "|" & rd2.Item("MRP").ToString
                            Ostr = Ostr & "|" & rd2.Item("Batch").ToString
                            Ostr = Ostr & "|" & rd2.Item("Expiry").ToString
                            Ostr = Ostr & "|" & rd2.Item("Qty").ToString

                            Ostr = Ostr & "|" & rd2.Item("FQty").ToString
                            Ostr = Ostr & "|" & rd2.Item("Rate").ToString
                            Ostr = Ostr & "|" & rd2.Item("Amount").ToString
                            Ostr = Ostr & "|" & rd2.Item("Discount").ToString
                            Ostr = Ostr & "|" & rd2.Item("DisAmt").ToString

                            Ostr = Ostr & "|" & rd2.Item("AddScheme").ToString
                            Ostr = Ostr & "|" & rd2.Item("AddSchAmt").ToString
                            Ostr = Ostr & "|" & rd2.Item("AddDis").ToString
                            Ostr = Ostr & "|" & rd2.Item("AddDisAmt").ToString
                            Ostr = Ostr & "|" & rd2.Item("DeductAmt").ToString

                            Ostr = Ostr & "|" & rd2.Item("MrpInclusive").ToString
                            Ostr = Ostr & "|" & rd2.Item("VatApp").ToString
                            Ostr = Ostr & "|" & rd2.Item("Vat").ToString
                            Ostr = Ostr & "|" & rd2.Item("AddlTax").ToString
                            Ostr = Ostr & "|" & rd2.Item("CST").ToString

                            Ostr = Ostr & "|" & rd2.Item("HSN").ToString
                            Ostr = Ostr & "|" & rd2.Item("SGST").ToString
                            Ostr = Ostr & "|" & rd2.Item("SGSTAmt").ToString
                            Ostr = Ostr & "|" & rd2.Item("CGST").ToString
                            Ostr = Ostr & "|" & rd2.Item("CGSTAmt").ToString

                            Ostr = Ostr & "|" & rd2.Item("IGST").ToString
                            Ostr = Ostr & "|" & rd2.Item("IGSTAmt").ToString
                            Ostr = Ostr & "|" & rd2.Item("Cess").ToString
                            Ostr = Ostr & "|" & rd2.Item("CessAmt").ToString
                            Ostr = Ostr & "|" & rd2.Item("BSchQty").ToString

                            Ostr = Ostr & "|" & rd2.Item("BSchFqty").ToString
                            ' NetInvoiceAmount repeats the voucher total on every line of that
                            ' voucher.
                            Ostr = Ostr & "|" & TotalAmt
                            Ostr = Ostr & "|" & rd2.Item("PayDueDt").ToString

                            Ostr = Ostr & "|" & CustOrdNo
                            Ostr = Ostr & "|" & OrderDate
                            Ostr = Ostr & "|" & rd2.Item("Remarks").ToString

                            Ostr = Ostr & "|" & rd2.Item("CompName").ToString
                            Ostr = Ostr & "|" & rd2.Item("Ldate").ToString
                            Ostr = Ostr & vbCrLf


                        End While
                        ' The inner reader is closed before the outer reader moves to the next
                        ' voucher.
                        rd2.Close()
                    End While
                    rd.Close()
                End If
                ' Every listed order is queued for marking, including one with no voucher in
                ' salepurchase1.
                UpdString = UpdString & row("ordno") & ","
            Next

            dtOrdTbl.Dispose()
            If Ostr <> "" Then
                ' All lines of all pending orders go in a single post.
                mStrResponse = PostRequest(strApiUploadInvoice, Ostr, AcType)
            End If

            ' On an error status nothing is marked, so updatestatus stays as it was and the same
            ' orders match the pending filter on the next pass.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Invoice1_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            If UpdString <> "" Then
                ' Substring drops the trailing comma; order numbers go unquoted into the IN list,
                ' e.g. "42,43".
                UpdSql = "update pordercount set UpdateStatus = 'Y' where OrdType = '" & AcType & "' and Ordno in (" & UpdString.Substring(0, Len(UpdString) - 1) & ")"
                gda.InsertUpdateDeleteRecord(UpdSql)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_Invoice2.txt", ex.Message)
            Exit Sub
        End Try

    End Sub


End Class
