Imports System.Data.OleDb
Imports Newtonsoft.Json.Linq

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Uploads sale vouchers from the last three days that have no entry in InvoiceExportedAIOCD,
    ''' and records them there once the service answers success. Vouchers are included whether or
    ''' not they came from an order, and progress is reported through BackgroundWorker1.
    ''' </summary>
    Private Sub ALLInvoiceAIOCD()
        Dim mParams As String = String.Format("?DeveloperID={0}&UserID={1}&Password={2}", Uri.EscapeDataString(mDeveloperID), Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mPassword))
        Dim urlInvoices As String = "http://api.smartstockist.in/api/SmartUploads/Invoices" & mParams
        Dim dt_Header As New DataTable
        Dim cnt As Integer = 0
        Dim n As Integer = 1
        Dim ordno As Long = 0
        Dim mUID As String = "AIOCD"
        Dim mCustOrdno As String = ""
        Dim rdr As OleDbDataReader
        Dim strqry As String = ""
        Dim Vdt As String
        Dim vno As String
        Dim vtyp As String
        Dim msg As String
        Dim cntinv As Integer
        Dim LastDate As String = ""
        Dim usebuyer As String = ""
        Dim emptybuyer As String = ""
        Dim MReason As String = ""
        Dim totamt As String = ""
        Dim rowcnt As Integer = 0
        Dim n2 As Integer = 50
        Dim ValuesStr As String = ""
        Dim slsno As Integer = 0
        Dim ChallanDate As String

        TimerAPI.Interval = mInterval

        Try
            ' A False result or an exception here ends the pass before the database is touched.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_AIOCDInv1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_AIOCDInv2.txt", ex.Message)
            Exit Sub
        End Try

        Try

            ' Creates the tracking table on first run. A row's Vtype, Vdt and Vno are what mark a
            ' voucher as already sent.
            strqry = "IF NOT EXISTS(SELECT 1 FROM sys.Objects WHERE  Object_id = OBJECT_ID(N'dbo.InvoiceExportedAIOCD') " & _
                     " AND Type = N'U')   BEGIN  CREATE TABLE [dbo].[InvoiceExportedAIOCD] (  [Vtype] [nvarchar](3) NULL," & _
                     " [Vdt] [smalldatetime] NULL,[Vno] [int] NULL  ) END "
            ' Timeout 0 waits without limit.
            gda.InsertUpdateDeleteRecord(strqry, 0)

            ' Start of the window, e.g. run on the 10th it gives the 7th. The queries keep only
            ' vdt strictly after this value.
            LastDate = Now.AddDays(-3).ToString(DateFormat)
            ' Counts vouchers with no tracking row and a type of S followed by one digit or B,
            ' e.g. S1 or SB. The count decides whether the pass runs and scales the progress
            ' values.
            cntinv = gda.GetRecordsCount("select count(*) from Salepurchase1 s1 with(nolock) " & _
                                         " left join InvoiceExportedAIOCD inv with(nolock) on (s1.vtyp=inv.vtype and s1.vdt=inv.vdt and s1.vno=inv.vno) " & _
                                         " left join PorderCount po with(nolock) on ( s1.OrdNo=convert(nvarchar,po.OrdNo) and s1.Acno=po.Acno ) " & _
                                         " where inv.vtype is null and s1.Vtyp like 'S[0-9B]' and s1.vdt >'" & LastDate & "' ")
            ' With nothing unsent in the window, no table is read and nothing is posted.
            If cntinv = 0 Then Exit Sub

            ' The same 45-column header as InvoiceAIOCD, with some names split across string
            ' pieces, e.g. AddlDisco + unt.
            msg = "BuyerCode|BillDate|ChallanDate|BillNumber|ChallanNumber|ProductCode|Reason|UPC|MRP|Batch|Expiry|Quantity|" & _
                  "FreeQuantity|Rate|Amount|Discount|DiscountAmount|AddlScheme|AddlSchemeAmount|AddlDisco" & _
                  "unt|AddlDiscountAmount|DeductableBeforeDiscount|MRPInclusiveTax|VATApplication|VAT|AddlTax|CST|HSN|SGST|SGSTAmount|" & _
                  "CGST|CGSTAmount|IGST|IGSTAmount|Cess|CessAmount|BaseSchemeQuantity|BaseSchemeFreeQuantity|NetInvoiceAmount|PaymentD" & _
                  "ueDate|OrderNumber|OrderDate|Remarks|CompanyName|LastTransactionDate" & vbNewLine

            ' The left join to PorderCount keeps vouchers without a matching order. custordno is
            ' filled only when the order's type is AIOCD, otherwise it is ''.
            strqry = "select s1.Vno,s1.Vdt,s1.Vtyp,convert(decimal(18,2),s1.amt) as [TotalAmt]," & _
                     "isnull(po.odt,'') as [odt],Case when po.ordtype='" & mUID & "' then po.CustOrdNo else '' End as [custordno] " & _
                     " from Salepurchase1 s1 with(nolock) left join InvoiceExportedAIOCD inv with(nolock) " & _
                     "on( s1.vtyp=inv.vtype  and s1.vdt=inv.vdt and s1.vno=inv.vno) " & _
                     " left join PorderCount po with(nolock) on (isnull(s1.OrdNo,'')=convert(nvarchar,po.OrdNo) and s1.Acno=po.Acno) " & _
                     "  where inv.vtype is null and s1.Vtyp like 'S[0-9B]' " & _
                     " and s1.vdt >'" & LastDate & "' order by s1.Vno"

            dt_Header = gda.GetDataTable(strqry)

            ' This first report passes the voucher count itself as the progress value.
            BackgroundWorker1.ReportProgress(cntinv)

            For Each dr As DataRow In dt_Header.Rows

                ' Progress is n of cntinv scaled to 100, e.g. 4 vouchers give 25, 50, 75, 100.
                BackgroundWorker1.ReportProgress(CInt(100 / cntinv * n))
                n += 1
                vno = dr("Vno").ToString
                Vdt = CDate(dr("Vdt")).ToString(DateFormat)
                vtyp = dr("Vtyp").ToString
                totamt = dr("TotalAmt").ToString
                mCustOrdno = CStr(dr("custordno"))
                ' Written in the OrderDate column of each line, next to mCustOrdno.
                ChallanDate = Convert.ToDateTime(dr("odt")).ToString(DateFormat)
                ' Same line query as InvoiceAIOCD, except Ldate carries LastDate into the
                ' LastTransactionDate column.
                strqry = "select s2.acno,s2.Itemc,i.UPCCode as [UPC],convert(decimal(18,2),isnull(s2.Mrp,0)) as [MRP],s2.Batch,s2.Expiry " & _
                         " ,convert(int,s2.Qty) as [Qty],convert(int,s2.fqty) as [FQty],convert(decimal(18,2),s2.Ntrate) as [Rate] " & _
                         " ,convert(decimal(18,2),s2.NetAmt) as [Amount] ,s2.Dis as [Discount] ,convert(decimal(18,2),s2.Disamt) as [DisAmt] " & _
                         " ,0 as [CST],isnull(i.HSNCode,'') as [HSN],convert(decimal(18,2),isnull(s2.GSTCess,0)) as [Cess] " & _
                         " ,convert(decimal(18,2),isnull(s2.GSTCessAmt,0)) as [CessAmt],convert(decimal(18,2),isnull(s2.CGST,0)) as [CGST] " & _
                         " ,convert(decimal(18,2),isnull(s2.CGSTAmt,0)) as [CGSTAmt],convert(decimal(18,2),isnull(s2.SGST,0)) as [SGST] " & _
                         " ,convert(decimal(18,2),isnull(s2.SGSTAmt,0)) as [SGSTAmt],convert(decimal(18,2),isnull(s2.IGST,0)) as [IGST]" & _
                         " ,convert(decimal(18,2),isnull(s2.IGSTAmt,0)) as [IGSTAmt] " & _
                         "  ,'' as ChDate,'' as ChNo,'' as Reason,'' as AddScheme, '' as AddSchAmt,'' as AddDis,'' as AddDisAmt,'' as DeductAmt,'' as MrpInclusive " & _
                         " ,'' as VatApp,'' as [Vat],'' as AddlTax,'' as BSchQty,'' as BSchFqty,'' as PayDueDt,'' as Remarks,c.name as [CompName],'" & LastDate & "' as Ldate " & _
                         " from salepurchase2 s2  with(nolock) left join item i with(nolock)" & _
                         " on i.code=s2.itemc left join company c with(nolock) on (c.code=i.compcode and i.code=s2.Itemc) " & _
                         " where s2.vtype='" & vtyp & "' and s2.vno=" & vno & " and s2.Vdt='" & Vdt & "'"
                rdr = gda.ExecuteDataReader(strqry)
                If rdr.HasRows = True Then
                    While rdr.Read
                        msg = msg & rdr("acno").ToString & "|" & Vdt & "|" & rdr("ChDate").ToString & "|" & vno & "|" & rdr("ChNo").ToString & "|" & _
                              rdr("Itemc").ToString & "|" & rdr("Reason").ToString & "|" & rdr("UPC").ToString
                        msg = msg & "|" & rdr("MRP").ToString & "|" & rdr("Batch").ToString & "|" & rdr("Expiry").ToString & "|" & rdr("Qty").ToString
                        msg = msg & "|" & rdr("FQty").ToString & "|" & rdr("Rate").ToString & "|" & rdr("Amount").ToString & "|" & rdr("Discount").ToString
                        msg = msg & "|" & rdr("DisAmt").ToString & "|" & rdr("AddScheme").ToString & "|" & rdr("AddSchAmt").ToString & "|" & rdr("AddDis").ToString
                        msg = msg & "|" & rdr("AddDisAmt").ToString & "|" & rdr("DeductAmt").ToString
                        msg = msg & "|" & rdr("MrpInclusive").ToString & "|" & rdr("VatApp").ToString & "|" & rdr("Vat").ToString & "|" & rdr("AddlTax").ToString
                        msg = msg & "|" & rdr("CST").ToString & "|" & rdr("HSN").ToString & "|" & rdr("SGST").ToString & "|" & rdr("SGSTAmt").ToString
                        msg = msg & "|" & rdr("CGST").ToString & "|" & rdr("CGSTAmt").ToString & "|" & rdr("IGST").ToString & "|" & rdr("IGSTAmt").ToString
                        msg = msg & "|" & rdr("Cess").ToString & "|" & rdr("CessAmt").ToString & "|" & rdr("BSchQty").ToString & "|" & rdr("BSchFqty").ToString
                        msg = msg & "|" & totamt & "|" & rdr("PayDueDt").ToString & "|" & mCustOrdno & "|" & ChallanDate & "|" & rdr("Remarks").ToString & _
                        "|" & rdr("CompName").ToString & "|" & rdr("Ldate").ToString & vbNewLine
                    End While
                End If
                ' Closed whether or not the voucher had lines, before the next command runs.
                rdr.Close()
                ' Each voucher is queued for recording even if it produced no lines, e.g.
                ' ValuesStr becomes ",('S1','date',12),('S2','date',7)", with a leading comma
                ' removed at insert time.
                ValuesStr = ValuesStr & "," & "('" & vtyp & "','" & Vdt & "'," & vno & ")"
            Next

            dt_Header.Dispose()

            ' msg always holds at least the header, so the post depends on ValuesStr, which is
            ' empty only when the header query returned no rows.
            If msg <> "" And ValuesStr <> "" Then


                mStrResponse = PostRequest(urlInvoices, msg, mUID)

                ' On an error status nothing is recorded, so these vouchers are selected again
                ' while they stay inside the three-day window.
                If CheckStatusErr() = True Then
                    CreateTextFile("Errlog_Inv" & mStatusCode & ".txt", mStrResponse)
                    Exit Sub
                End If
                ' A body that is not JSON throws here and goes to the Catch, leaving the vouchers
                ' unrecorded.
                mJObj = JObject.Parse(mStrResponse)
                If mJObj.HasValues Then

                    ' Only a Status of success, in any letter case, records the vouchers. A
                    ' response without Status throws here and goes to the Catch.
                    If mJObj.GetValue("Status").ToString.ToLower = "success" Then

                        ' Tracking rows older than the window are pruned first, because the
                        ' selection no longer reaches vouchers dated before LastDate.
                        gda.InsertUpdateDeleteRecord("delete from InvoiceExportedAIOCD where vdt < '" & LastDate & "'", 0)

                        ' Substring(1) removes the leading comma so every queued voucher goes in
                        ' one multi-row insert.
                        strqry = "insert into InvoiceExportedAIOCD (Vtype,Vdt,Vno) values " & ValuesStr.Trim.Substring(1)
                        gda.InsertUpdateDeleteRecord(strqry, 0)

                    End If

                End If

            End If

        Catch ex As Exception
            CreateTextFile("Errlog_AIOCD3.txt", ex.Message)
        Finally
            ' The shared response fields are cleared on every exit, so the next routine starts
            ' with no response, JSON or status from this pass.
            mJObj = Nothing
            mStrResponse = ""
            mStatusCode = 0

        End Try

    End Sub


    ''' <summary>
    ''' Access-side upload. Each AIOCD order in porder pulls all vouchers of its buyer into one
    ''' pipe-delimited post, and after the status check passes those orders are deleted from porder.
    ''' </summary>
    Private Sub AccessInvoiceAIOCD()

        Dim mParams As String = String.Format("?DeveloperID={0}&UserID={1}&Password={2}", Uri.EscapeDataString(mDeveloperID), Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mPassword))
        Dim urlInvoices As String = "http://api.smartstockist.in/api/SmartUploads/Invoices" & mParams
        Dim dt_Header As New DataTable
        Dim cnt As Integer = 0
        Dim n As Integer = 1
        Dim n2 As Integer = 50
        Dim ordno As Long = 0
        Dim maxOrd As Integer = 0
        Dim mUID As String = "AIOCD"
        Dim mCustOrdno As String = ""
        Dim rdr As OleDbDataReader
        Dim rdrDt As OleDbDataReader
        Dim strqry As String = ""
        Dim trn As OleDbTransaction = Nothing
        Dim InvDt As String
        Dim acno As Long = 0
        Dim vno As String
        Dim vtyp As String
        Dim msg As String
        Dim PorderCnt As Integer = 0
        Dim LastDate As String = ""
        Dim usebuyer As String = ""
        Dim emptybuyer As String = ""
        Dim MReason As String = ""
        Dim totamt As String = ""
        Dim rowcnt As Integer = 0
        Dim strDeleteOrder As String = ""
        Dim ChallanDate As String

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

            ' The count filters on OrdType while the order list filters on UID. When the count is
            ' 0 the pass ends before the list is read.
            PorderCnt = gda.GetRecordsCount("select count(*) from porder where OrdType = '" & mUID & "' ")
            cnt = CInt(PorderCnt / n2)
            If cnt < PorderCnt / n2 Then cnt = cnt + 1

            If PorderCnt = 0 Then Exit Sub

            msg = "BuyerCode|BillDate|ChallanDate|BillNumber|ChallanNumber|ProductCode|Reason|UPC|MRP|Batch|Expiry|Quantity|" & _
                  "FreeQuantity|Rate|Amount|Discount|DiscountAmount|AddlScheme|AddlSchemeAmount|AddlDisco" & _
                  "unt|AddlDiscountAmount|DeductableBeforeDiscount|MRPInclusiveTax|VATApplication|VAT|AddlTax|CST|HSN|SGST|SGSTAmount|" & _
                  "CGST|CGSTAmount|IGST|IGSTAmount|Cess|CessAmount|BaseSchemeQuantity|BaseSchemeFreeQuantity|NetInvoiceAmount|PaymentD" & _
                  "ueDate|OrderNumber|OrderDate|Remarks|CompanyName|LastTransactionDate" & vbNewLine


            ' AccessOrderAIOCD gives every line of an order the same acno, porderno, odt and
            ' ordno, so distinct yields one row per order.
            dt_Header = gda.GetDataTable("select distinct acno,porderno as [custordno],odt,ordno from porder where UID = '" & mUID & "'")
            For Each dr As DataRow In dt_Header.Rows
                acno = CLng(dr("acno"))
                maxOrd = CInt(dr("ordno"))
                mCustOrdno = CStr(dr("custordno"))
                ChallanDate = Convert.ToDateTime(dr("odt")).ToString(DateFormat)
                ' Selects every voucher of the buyer, not only ones tied to this order. Access
                ' format with 'Fixed' renders the total with two decimals.
                strqry = "select Vno,Vdt,Vtyp,format(amt,'Fixed') as [TotalAmt] from salepurchase1 where acno=" & acno
                rdr = gda.ExecuteDataReader(strqry)
                If rdr.HasRows = True Then
                    While rdr.Read
                        vno = rdr("Vno").ToString
                        InvDt = CDate(rdr("Vdt")).ToString(DateFormat)
                        vtyp = rdr("Vtyp").ToString
                        totamt = rdr("TotalAmt").ToString
                        ' Jet SQL: iif(isnull(...)) turns NULL amounts into 0, and the joins are
                        ' parenthesised. UPC, HSN and Cess are empty, CST carries the cess amount,
                        ' and CGST, SGST and IGST carry the same amounts as their Amt columns.
                        strqry = "select s2.Itemc,'' as [UPC],format(iif(isnull(s2.Mrp),0,s2.Mrp),'Fixed') as [MRP],s2.Batch,s2.Expiry " & _
                                 " ,val(s2.Qty) as [Qty],val(s2.fqty) as [FQty],format(s2.Ntrate,'Fixed') as [Rate],format(s2.NetAmt,'Fixed') as [Amount] " & _
                                 "  ,s2.Dis as [Discount] ,format(s2.Disamt,'Fixed') as [DisAmt],format(iif(isnull(s2.GSTCessAmt),0,s2.GSTCessAmt),'Fixed') as [CST] " & _
                                 " ,format(iif(isnull(s2.CGSTAmt),0,s2.CGSTAmt),'Fixed') as [CGST],format(iif(isnull(s2.SGSTAmt),0,s2.SGSTAmt),'Fixed') as [SGST],format(iif(isnull(s2.IGSTAmt),0,s2.IGSTAmt),'Fixed') as [IGST] " & _
                                 " ,'' as [HSN],format(iif(isnull(s2.SGSTAmt),0,s2.SGSTAmt),'Fixed') as [SGSTAmt],format(iif(isnull(s2.CGSTAmt),0,s2.CGSTAmt),'Fixed') as [CGSTAmt],format(iif(isnull(s2.IGSTAmt),0,s2.IGSTAmt),'Fixed') as [IGSTAmt],'' as [Cess],format(iif(isnull(s2.GSTCessAmt),0,s2.GSTCessAmt),'Fixed') as [CessAmt] " & _
                                 " ,'' as ChDate,'' as ChNo,'' as Reason,'' as AddScheme, '' as AddSchAmt,'' as AddDis,'' as AddDisAmt,'' as DeductAmt,'' as MrpInclusive " & _
                                 " ,'' as VatApp,'' as [Vat],'' as AddlTax,'' as BSchQty,'' as BSchFqty,'' as PayDueDt,'' as Remarks,c.name as [CompName],'' as Ldate  " & _
                                 " from (salepurchase2 s2  left join item i on i.code=s2.itemc) left join company c on (c.code=i.compcode and i.code=s2.Itemc) " & _
                                 " where s2.vtype='" & vtyp & "' and s2.vno=" & vno & " and s2.Vdt='" & InvDt & "'"
                        rdrDt = gda.ExecuteDataReader(strqry)
                        While rdrDt.Read
                            ' BuyerCode comes from the porder row rather than from salepurchase2.
                            msg = msg & acno.ToString & "|" & InvDt & "|" & rdrDt("ChDate").ToString & "|" & vno & "|" & rdrDt("ChNo").ToString & "|" & _
                                  rdrDt("Itemc").ToString & "|" & rdrDt("Reason").ToString & "|" & rdrDt("UPC").ToString
                            msg = msg & "|" & rdrDt("MRP").ToString & "|" & rdrDt("Batch").ToString & "|" & rdrDt("Expiry").ToString & "|" & rdrDt("Qty").ToString
                            msg = msg & "|" & rdrDt("FQty").ToString & "|" & rdrDt("Rate").ToString & "|" & rdrDt("Amount").ToString & "|" & rdrDt("Discount").ToString
                            msg = msg & "|" & rdrDt("DisAmt").ToString & "|" & rdrDt("AddScheme").ToString & "|" & rdrDt("AddSchAmt").ToString & "|" & rdrDt("AddDis").ToString
                            msg = msg & "|" & rdrDt("AddDisAmt").ToString & "|" & rdrDt("DeductAmt").ToString
                            msg = msg & "|" & rdrDt("MrpInclusive").ToString & "|" & rdrDt("VatApp").ToString & "|" & rdrDt("Vat").ToString & "|" & rdrDt("AddlTax").ToString
                            msg = msg & "|" & rdrDt("CST").ToString & "|" & rdrDt("HSN").ToString & "|" & rdrDt("SGST").ToString & "|" & rdrDt("SGSTAmt").ToString
                            msg = msg & "|" & rdrDt("CGST").ToString & "|" & rdrDt("CGSTAmt").ToString & "|" & rdrDt("IGST").ToString & "|" & rdrDt("IGSTAmt").ToString
                            msg = msg & "|" & rdrDt("Cess").ToString & "|" & rdrDt("CessAmt").ToString & "|" & rdrDt("BSchQty").ToString & "|" & rdrDt("BSchFqty").ToString
                            msg = msg & "|" & totamt & "|" & rdrDt("PayDueDt").ToString & "|" & mCustOrdno & "|" & ChallanDate & "|" & rdrDt("Remarks").ToString & _
                            "|" & rdrDt("CompName").ToString & "|" & rdrDt("Ldate").ToString & vbNewLine
                        End While
                        ' The inner reader is closed before the outer reader reads the next
                        ' voucher.
                        rdrDt.Close()
                    End While
                    rdr.Close()
                End If
                ' Every order is queued for deletion even when its buyer had no vouchers.
                strDeleteOrder = strDeleteOrder & dr("ordno") & ","
            Next
            dt_Header.Dispose()


            If msg <> "" Then
                mStrResponse = PostRequest(urlInvoices, msg, mUID)
            End If

            ' On an error status nothing is deleted, so the orders remain in porder for the next
            ' pass.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_AIOCDInv_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            If strDeleteOrder <> "" Then
                ' Substring drops the trailing comma, and order numbers go unquoted into the IN
                ' list, e.g. "42,43". The delete filters on OrdType.
                strqry = "delete from porder where OrdType = '" & mUID & "' and Ordno in (" & strDeleteOrder.Substring(0, Len(strDeleteOrder) - 1) & ")"
                gda.InsertUpdateDeleteRecord(strqry, 0)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_AIOCDInv3.txt", ex.Message)
            Exit Sub
        End Try

    End Sub


End Class
