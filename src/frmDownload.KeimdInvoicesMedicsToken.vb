' Pushes KEIMD purchase-order invoices to a remote endpoint in three stage-specific passes, and
' fetches a Medics auth token. Each invoice pass reads candidate orders from pordercount and
' builds one JSON object per order from its Salepurchase1 header, with the SalePurchase2 lines
' nested under InvoiceItemList. It posts the whole array in one request and advances those orders'
' UpdateStatus only when CheckStatusErr reports no error. The passes build their payload in the
' form field mJsonStr and read the reply from mStrResponse, so overlapping calls would mix their
' payloads; each pass clears mJsonStr when it leaves. The token method builds a GET URL from
' stored credentials and saves the returned token into TPSettings.
Imports WeldaTix.DataMember
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

#Region "DORSARIO-Order"

    ''' <summary>
    ''' Sends invoice-generated data for KEIMD orders in status 'P', or not yet 'Y' with tag 'P',
    ''' and then moves them to 'Y'. InvoiceDetails_Completed_DORSARIO takes 'Y' to 'C', and
    ''' InvoiceDetails_DisPatched_DORSARIO takes 'C' to 'F'. The three must run in that order for an
    ''' order to pass through every stage.
    ''' </summary>
    Private Sub InvoiceDetails_DORSARIO(ByVal lUrl As String)
        Dim dtOrdLists As New DataTable
        Dim dtOrdDet As New DataTable
        Dim acno As String = ""
        Dim ordNo As String = ""
        Dim CustordNo As String = ""
        Dim ordList As String
        Dim cnt As Integer
        Dim PName As String = "KEIMD"
        Dim sql As String = ""
        Dim lOrdDate As String = ""
        Dim lOdt As DateTime
        Dim JsonPackQRY As String = ""
        Dim OrdStatusListJsonStr As String
        Dim InvoiceItemListJsonStr As String
        Dim Vno As String = ""
        Dim Vtype As String
        Dim Vdt As String = ""
        Dim InvNo As String

        Dim OrdStatusDORSARIOList As List(Of OrdStatusDORSARIO)

        cnt = 0
        ordList = ""
        Vtype = ""
        InvNo = ""
        OrdStatusListJsonStr = ""
        InvoiceItemListJsonStr = ""
        ' The API timer interval is reset to mInterval on every run of this pass.
        TimerAPI.Interval = mInterval

        OrdStatusDORSARIOList = New List(Of OrdStatusDORSARIO)
        mJsonStr = ""

        Try
            ' When the check reports no connection, the message is only logged and the pass
            ' carries on; only an exception thrown by the check itself ends the sub here.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_KEYInv1.txt", "No Internet Connectivity !!! Try later !")
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_KEYSInv1.txt", ex.Message)
            Exit Sub
        End Try

        Try

            ' Pack size comes from item.Pic for trade names starting with CYNODEX or equal to
            ' CYNOREX or ELNOREL, and from item.Pack otherwise; the fragment is spliced into the
            ' item-line query below.
            If Strings.Left(mTradename, 7) = "CYNODEX" Or mTradename = "CYNOREX" Or mTradename = "ELNOREL" Then
                JsonPackQRY = " isnull(i.Pic,'')"
            Else
                JsonPackQRY = " isnull(i.Pack,'')"
            End If

            ' The left join adds no filter here, so an order qualifies even with no sale row.
            ' Distinct collapses the duplicate order rows the join yields when one order number
            ' matches several sale rows.
            dtOrdLists = gda.GetDataTable("select distinct po.ordno,po.odt,po.Acno,po.custordno from pordercount Po with(nolock)  " &
                                                         " left join Salepurchase1 s with(nolock) on s.ordno = convert(nvarchar,po.OrdNo) " &
                                                         " where OrdType = '" & PName & "'  and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P')) ")


            For Each drrow As DataRow In dtOrdLists.Rows
                ' Assigning a null ordno, Acno or custordno to a String throws, which lands in the
                ' outer Catch and ends the whole pass before anything is posted.
                ordNo = drrow("ordno")
                acno = drrow("Acno")
                CustordNo = drrow("custordno")
                lOdt = Convert.ToDateTime(drrow("odt"))
                lOrdDate = lOdt.ToString("yyyy-MMM-dd")

                ' The sale row is matched on order number stored as text, so ordNo is quoted
                ' through SqlText, while acno goes through SqlNumber and throws if not numeric.
                ' Style 23 renders Vdt as yyyy-mm-dd, and that text is reused below to filter the
                ' lines.
                sql = "select s1.Vno,s1.Vtyp,s1.Sman as [Salesman_id],s1.Acno as [customer_id],s1.NoOfItem," & mPartnerCode & " as [partnercode],po.CustOrdNo as [order_id] ,'' as [id],s1.GSTVno as [Invoice_No]," & _
                                                     "convert(nvarchar,s1.Vdt,23) as [Invoice_date],convert(decimal(18,2),isnull(s1.Amt,0) + isnull(s1.disamtit,0)) as [TotalAmount],convert(decimal(18,2),isnull(s1.Amt,0)) as [NetAmount],s1.Taxamt as [TaxAmount],convert(decimal(18,2),isnull(s1.disamtit,0)) as [Discountamount]," & _
                                                     "Po.remarks as [Remarks],'G' as [UpdateStatus],'Invoice is Generated.' as order_status from Salepurchase1 s1 with(nolock) inner join PorderCount po with(nolock) on (s1.OrdNo =convert(nvarchar,po.OrdNo) and s1.Acno=po.Acno) where s1.OrdNo='" & SqlText(ordNo) & "' and s1.Acno=" & SqlNumber(acno)

                dtOrdDet = gda.GetDataTable(sql)
                If dtOrdDet.Rows.Count > 0 Then
                    ' Only orders with an invoice row are sent, and only they move to 'Y' below.
                    ordList = ordList & SqlNumber(drrow("ordno").ToString) & ","
                    ' Only the first header row supplies the voucher keys and invoice number for
                    ' the line query, even when several sale rows match.
                    Vno = dtOrdDet.Rows(0)("Vno").ToString
                    Vdt = dtOrdDet.Rows(0)("Invoice_date").ToString
                    Vtype = dtOrdDet.Rows(0)("Vtyp").ToString
                    InvNo = dtOrdDet.Rows(0)("Invoice_No").ToString

                    ' Vno and Vtyp are needed to find the lines but are dropped so they are not
                    ' part of the posted JSON.
                    dtOrdDet.Columns.Remove("Vno")
                    dtOrdDet.Columns.Remove("Vtyp")
                    OrdStatusListJsonStr = JsonConvert.SerializeObject(dtOrdDet)
                    ' This strips the opening bracket and the final closing brace and bracket,
                    ' leaving the object open for InvoiceItemList. For example, [{"a":1}] has
                    ' length 9, and Substring(1, 6) gives {"a":1.
                    OrdStatusListJsonStr = OrdStatusListJsonStr.Substring(1, Len(OrdStatusListJsonStr) - 3)

                    dtOrdDet.Dispose()
                    ' Each SalePurchase2 row of the voucher, matched by type, number and the
                    ' yyyy-mm-dd date, becomes one item carrying the invoice number and customer
                    ' order id as literals. ExpiryDate rebuilds a stored expiry such as 05/26 as
                    ' 2026-05-28, always on the 28th; a null or empty expiry yields an empty
                    ' string.
                    sql = "select '" & SqlText(InvNo) & "' as [Invoice_No],s2.Itemc as [itemcode],i.Barcode as [itemaltercode],i.Srate as [Price],s2.MRP as [MRP] ,s2.Ntrate as [PTR]," &
                            "RTRIM(LTRIM(" & JsonPackQRY & ")) as [Packsize],convert(int,s2.Qty) as [Qty] ," &
                            "case when isnull(s2.expiry,'')<>'' then '20' + RIGHT(s2.Expiry,2) + '-' + LEFT(s2.Expiry,2) + '-28' else '' end  as [ExpiryDate],convert(nvarchar,s2.Vdt,23) as [Invoice_date],'" & SqlText(CustordNo) & "' as[order_id]" &
                            " from SalePurchase2 s2 with(nolock) " &
                            " inner join item i with(nolock) on s2.itemc=i.Code " &
                            " where s2.vtype='" & SqlText(Vtype) & "' and s2.vno=" & SqlNumber(Vno) & " and s2.Vdt='" & SqlText(Vdt) & "'"


                    dtOrdDet = gda.GetDataTable(sql)

                    ' The closing brace ends the object opened by the header, and the trailing
                    ' comma separates it from the next order. An invoice with no lines still gets
                    ' an empty InvoiceItemList array.
                    If dtOrdDet.Rows.Count > 0 Then
                        InvoiceItemListJsonStr = ",""InvoiceItemList"":" & JsonConvert.SerializeObject(dtOrdDet) & "},"
                    Else
                        InvoiceItemListJsonStr = ",""InvoiceItemList"":[]},"
                    End If
                    ' After this line mJsonStr holds the unbracketed, comma-terminated objects of
                    ' every order sent so far in this pass.
                    mJsonStr = mJsonStr & OrdStatusListJsonStr & InvoiceItemListJsonStr
                End If
                OrdStatusListJsonStr = ""
                InvoiceItemListJsonStr = ""
                ' This disposes whichever table dtOrdDet holds at this point: the header table
                ' when no invoice was found, otherwise the line table.
                dtOrdDet.Dispose()

            Next
            dtOrdLists.Dispose()

            If mJsonStr <> "" Then
                ' Dropping the last trailing comma and wrapping the objects in brackets makes one
                ' JSON array, so a single POST carries every order of the pass.
                mJsonStr = "[" & mJsonStr.Substring(0, Len(mJsonStr) - 1) & "]"

                mStrResponse = PostRequest(lUrl, mJsonStr, PName)
                ' When isErrDORSARIO is set, the response and the exact payload are written to a file.
                If isErrDORSARIO = True Then
                    CreateTextFile("InvoiceDetails_DORSARIO_.json", mStrResponse + vbNewLine + mJsonStr)
                End If

                ' On an error status, the response is logged under a file name carrying the status
                ' code and the sub exits before the update. These orders keep their status and are
                ' selected again on the next run, and Finally still clears mJsonStr.
                If CheckStatusErr() Then
                    CreateTextFile("Errlog_" & PName & "Status_" & mStatusCode.ToString & ".txt", mStrResponse)
                    Exit Sub
                End If
            End If

            If ordList <> "" Then

                ' ordList already holds SqlNumber output, so the IN clause contains plain numbers,
                ' one per order that produced an invoice object.
                sql = "update pordercount set UpdateStatus = 'Y' where OrdType = '" & PName & "' and Ordno in (" & ordList.Substring(0, Len(ordList) - 1) & ")"
                gda.InsertUpdateDeleteRecord(sql, 0)

            End If

        Catch ex As Exception
            ' Any failure here, including a SqlNumber parse error or a null column, is only
            ' logged; if it occurs before the update, no order status changes.
            CreateTextFile("Errlog_KEYInv3.txt", ex.Message)
        Finally
            dtOrdLists.Dispose()
            ' Clearing mJsonStr here means the next pass starts from an empty payload, even after
            ' an exception or the early exit above.
            mJsonStr = ""

        End Try

    End Sub

    ''' <summary>
    ''' Same payload as InvoiceDetails_DORSARIO, with UpdateStatus 'C' and status "Completed". It takes
    ''' only 'Y' orders whose sale row has synctag equal to mStoreOut.
    ''' </summary>
    Private Sub InvoiceDetails_Completed_DORSARIO(ByVal lUrl As String)
        Dim dtOrdLists As New DataTable
        Dim dtOrdDet As New DataTable
        Dim acno As String = ""
        Dim ordNo As String = ""
        Dim CustordNo As String = ""
        Dim ordList As String
        Dim cnt As Integer
        Dim PName As String = "KEIMD"
        Dim sql As String = ""
        Dim lOrdDate As String = ""
        Dim lOdt As DateTime
        Dim JsonPackQRY As String = ""
        Dim OrdStatusListJsonStr As String
        Dim InvoiceItemListJsonStr As String
        Dim Vno As String = ""
        Dim Vtype As String
        Dim Vdt As String = ""
        Dim InvNo As String

        Dim OrdStatusDORSARIOList As List(Of OrdStatusDORSARIO)

        cnt = 0
        ordList = ""
        Vtype = ""
        InvNo = ""
        OrdStatusListJsonStr = ""
        InvoiceItemListJsonStr = ""
        TimerAPI.Interval = mInterval

        OrdStatusDORSARIOList = New List(Of OrdStatusDORSARIO)
        mJsonStr = ""

        Try
            ' As in the first pass, an offline result is only logged and does not stop the pass.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_KEYInv1.txt", "No Internet Connectivity !!! Try later !")
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_KEYSInv1.txt", ex.Message)
            Exit Sub
        End Try

        Try

            If Strings.Left(mTradename, 7) = "CYNODEX" Or mTradename = "CYNOREX" Or mTradename = "ELNOREL" Then
                JsonPackQRY = " isnull(i.Pic,'')"
            Else
                JsonPackQRY = " isnull(i.Pack,'')"
            End If


            ' The synctag condition on the joined sale row means only orders with a sale row whose
            ' synctag equals mStoreOut qualify; mStoreOut is spliced in unquoted. The tag='P'
            ' branch adds nothing beyond updatestatus = 'Y'.
            dtOrdLists = gda.GetDataTable("select distinct po.ordno,po.odt,po.Acno,po.custordno from pordercount Po with(nolock)  " &
                                           " left join Salepurchase1 s with(nolock) on s.ordno = convert(nvarchar,po.OrdNo) " &
                                           " where OrdType = '" & PName & "' " &
                                                          " and s.synctag = " & mStoreOut & " " &
                                           " and (updatestatus = 'Y' or (updatestatus = 'Y' and tag='P')) ")


            For Each drrow As DataRow In dtOrdLists.Rows

                ordNo = drrow("ordno")
                acno = drrow("Acno")
                CustordNo = drrow("custordno")
                lOdt = Convert.ToDateTime(drrow("odt"))
                lOrdDate = lOdt.ToString("yyyy-MMM-dd")

                ' Unlike the first pass, the order is queued for the update before its header is
                ' looked up. An order with no header row for its account therefore moves to 'C'
                ' without being sent.
                ordList = ordList & SqlNumber(drrow("ordno").ToString) & ","
                sql = "select s1.Vno,s1.Vtyp,s1.Sman as [Salesman_id],s1.Acno as [customer_id],s1.NoOfItem," & mPartnerCode & " as [partnercode],po.CustOrdNo as [order_id] ,'' as [id],s1.GSTVno as [Invoice_No]," & _
                                                     "convert(nvarchar,s1.Vdt,23) as [Invoice_date],convert(decimal(18,2),isnull(s1.Amt,0) + isnull(s1.disamtit,0)) as [TotalAmount],convert(decimal(18,2),isnull(s1.Amt,0)) as [NetAmount],s1.Taxamt as [TaxAmount],convert(decimal(18,2),isnull(s1.disamtit,0)) as [Discountamount]," & _
                                                     "Po.remarks as [Remarks],'C' as [UpdateStatus],'Completed' as order_status from Salepurchase1 s1 with(nolock) inner join PorderCount po with(nolock) on (s1.OrdNo =convert(nvarchar,po.OrdNo) and s1.Acno=po.Acno) where s1.OrdNo='" & SqlText(ordNo) & "' and s1.Acno=" & SqlNumber(acno)


                dtOrdDet = gda.GetDataTable(sql)

                If dtOrdDet.Rows.Count > 0 Then
                    Vno = dtOrdDet.Rows(0)("Vno").ToString
                    Vdt = dtOrdDet.Rows(0)("Invoice_date").ToString
                    Vtype = dtOrdDet.Rows(0)("Vtyp").ToString
                    InvNo = dtOrdDet.Rows(0)("Invoice_No").ToString

                    dtOrdDet.Columns.Remove("Vno")
                    dtOrdDet.Columns.Remove("Vtyp")
                    OrdStatusListJsonStr = JsonConvert.SerializeObject(dtOrdDet)
                    ' With more than one header row, only the last object is left open. For
                    ' example, [{a},{b}] becomes {a},{b, so InvoiceItemList attaches to the last
                    ' row only.
                    OrdStatusListJsonStr = OrdStatusListJsonStr.Substring(1, Len(OrdStatusListJsonStr) - 3)

                    dtOrdDet.Dispose()
                    sql = "select '" & SqlText(InvNo) & "' as [Invoice_No],s2.Itemc as [itemcode],i.Barcode as [itemaltercode],i.Srate as [Price],s2.MRP as [MRP] ,s2.Ntrate as [PTR]," &
                            "RTRIM(LTRIM(" & JsonPackQRY & ")) as [Packsize],convert(int,s2.Qty) as [Qty] ," &
                            "case when isnull(s2.expiry,'')<>'' then '20' + RIGHT(s2.Expiry,2) + '-' + LEFT(s2.Expiry,2) + '-28' else '' end  as [ExpiryDate],convert(nvarchar,s2.Vdt,23) as [Invoice_date],'" & SqlText(CustordNo) & "' as[order_id]" &
                            " from SalePurchase2 s2 with(nolock) " &
                            " inner join item i with(nolock) on s2.itemc=i.Code " &
                            " where s2.vtype='" & SqlText(Vtype) & "' and s2.vno=" & SqlNumber(Vno) & " and s2.Vdt='" & SqlText(Vdt) & "'"


                    dtOrdDet = gda.GetDataTable(sql)

                    If dtOrdDet.Rows.Count > 0 Then
                        InvoiceItemListJsonStr = ",""InvoiceItemList"":" & JsonConvert.SerializeObject(dtOrdDet) & "},"
                    Else
                        InvoiceItemListJsonStr = ",""InvoiceItemList"":[]},"
                    End If

                    ' Orders without a header row add nothing to the payload here, though they
                    ' stay in ordList.
                    mJsonStr = mJsonStr & OrdStatusListJsonStr & InvoiceItemListJsonStr
                End If

                OrdStatusListJsonStr = ""
                InvoiceItemListJsonStr = ""
                dtOrdDet.Dispose()

            Next
            dtOrdLists.Dispose()

            If mJsonStr <> "" Then
                ' The payload is wrapped into a single JSON array, as in the first pass.
                mJsonStr = "[" & mJsonStr.Substring(0, Len(mJsonStr) - 1) & "]"

                mStrResponse = PostRequest(lUrl, mJsonStr, PName)
                If isErrDORSARIO = True Then
                    CreateTextFile("InvoiceDetails_Completed_DORSARIO_.json", mStrResponse + vbNewLine + mJsonStr)
                End If


                ' An error status skips the update below, so the orders stay at 'Y' and are picked
                ' up again on the next run.
                If CheckStatusErr() Then
                    CreateTextFile("Errlog_" & PName & "Status_" & mStatusCode.ToString & ".txt", mStrResponse)
                    Exit Sub
                End If
            End If
            If ordList <> "" Then
                ' Every order that was listed is moved to 'C' here, including any that had no
                ' header row.
                sql = "update pordercount set UpdateStatus = 'C' where OrdType = '" & PName & "' and Ordno in (" & ordList.Substring(0, Len(ordList) - 1) & ")"
                gda.InsertUpdateDeleteRecord(sql, 0)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_KEYInv3.txt", ex.Message)
        Finally
            dtOrdLists.Dispose()
            mJsonStr = ""

        End Try

    End Sub

    ''' <summary>
    ''' Same payload as InvoiceDetails_DORSARIO, with UpdateStatus 'F' and status "Delivered". It takes
    ''' only 'C' orders whose sale row has synctag equal to mSyncTag.
    ''' </summary>
    Private Sub InvoiceDetails_DisPatched_DORSARIO(ByVal lUrl As String)
        Dim dtOrdLists As New DataTable
        Dim dtOrdDet As New DataTable
        Dim acno As String = ""
        Dim ordNo As String = ""
        Dim CustordNo As String = ""
        Dim ordList As String
        Dim cnt As Integer
        Dim PName As String = "KEIMD"
        Dim sql As String = ""
        Dim lOrdDate As String = ""
        Dim lOdt As DateTime
        Dim JsonPackQRY As String = ""
        Dim OrdStatusListJsonStr As String
        Dim InvoiceItemListJsonStr As String
        Dim Vno As String = ""
        Dim Vtype As String
        Dim Vdt As String = ""
        Dim InvNo As String

        Dim OrdStatusDORSARIOList As List(Of OrdStatusDORSARIO)

        cnt = 0
        ordList = ""
        Vtype = ""
        InvNo = ""
        OrdStatusListJsonStr = ""
        InvoiceItemListJsonStr = ""
        TimerAPI.Interval = mInterval

        OrdStatusDORSARIOList = New List(Of OrdStatusDORSARIO)
        mJsonStr = ""

        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_KEYInv1.txt", "No Internet Connectivity !!! Try later !")
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_KEYSInv1.txt", ex.Message)
            Exit Sub
        End Try

        Try

            If Strings.Left(mTradename, 7) = "CYNODEX" Or mTradename = "CYNOREX" Or mTradename = "ELNOREL" Then
                JsonPackQRY = " isnull(i.Pic,'')"
            Else
                JsonPackQRY = " isnull(i.Pack,'')"
            End If

            ' This pass requires a sale row whose synctag equals mSyncTag, rather than mStoreOut
            ' as in the completed pass; the tag='P' branch adds nothing beyond updatestatus = 'C'.
            dtOrdLists = gda.GetDataTable("select distinct po.ordno,po.odt,po.Acno,po.custordno from pordercount Po with(nolock)  " &
                                           " left join Salepurchase1 s with(nolock) on s.ordno = convert(nvarchar,po.OrdNo) " &
                                           " where OrdType = '" & PName & "' " &
                                                          " and s.synctag = " & mSyncTag & " " &
                                           " and (updatestatus = 'C' or (updatestatus = 'C' and tag='P'))")


            For Each drrow As DataRow In dtOrdLists.Rows
                ordNo = drrow("ordno")
                acno = drrow("Acno")
                CustordNo = drrow("custordno")
                lOdt = Convert.ToDateTime(drrow("odt"))
                lOrdDate = lOdt.ToString("yyyy-MMM-dd")

                ' The order is queued before the header lookup, so an order with no matching
                ' header still moves to 'F' unsent.
                ordList = ordList & SqlNumber(drrow("ordno").ToString) & ","
                sql = "select s1.Vno,s1.Vtyp,s1.Sman as [Salesman_id],s1.Acno as [customer_id],s1.NoOfItem," & mPartnerCode & " as [partnercode],po.CustOrdNo as [order_id] ,'' as [id],s1.GSTVno as [Invoice_No]," & _
                                                     "convert(nvarchar,s1.Vdt,23) as [Invoice_date],convert(decimal(18,2),isnull(s1.Amt,0) + isnull(s1.disamtit,0)) as [TotalAmount],convert(decimal(18,2),isnull(s1.Amt,0)) as [NetAmount],s1.Taxamt as [TaxAmount],convert(decimal(18,2),isnull(s1.disamtit,0)) as [Discountamount]," & _
                                                     "Po.remarks as [Remarks],'F' as [UpdateStatus],'Delivered' as order_status from Salepurchase1 s1 with(nolock) inner join PorderCount po with(nolock) on (s1.OrdNo =convert(nvarchar,po.OrdNo) and s1.Acno=po.Acno) where s1.OrdNo='" & SqlText(ordNo) & "' and s1.Acno=" & SqlNumber(acno)


                dtOrdDet = gda.GetDataTable(sql)

                If dtOrdDet.Rows.Count > 0 Then
                    Vno = dtOrdDet.Rows(0)("Vno").ToString
                    Vdt = dtOrdDet.Rows(0)("Invoice_date").ToString
                    Vtype = dtOrdDet.Rows(0)("Vtyp").ToString
                    InvNo = dtOrdDet.Rows(0)("Invoice_No").ToString

                    dtOrdDet.Columns.Remove("Vno")
                    dtOrdDet.Columns.Remove("Vtyp")
                    OrdStatusListJsonStr = JsonConvert.SerializeObject(dtOrdDet)
                    ' The same trimming as the other passes leaves the last header object open for
                    ' its item list.
                    OrdStatusListJsonStr = OrdStatusListJsonStr.Substring(1, Len(OrdStatusListJsonStr) - 3)

                    dtOrdDet.Dispose()
                    sql = "select '" & SqlText(InvNo) & "' as [Invoice_No],s2.Itemc as [itemcode],i.Barcode as [itemaltercode],i.Srate as [Price],s2.MRP as [MRP] ,s2.Ntrate as [PTR]," &
                            "RTRIM(LTRIM(" & JsonPackQRY & ")) as [Packsize],convert(int,s2.Qty) as [Qty] ," &
                            "case when isnull(s2.expiry,'')<>'' then '20' + RIGHT(s2.Expiry,2) + '-' + LEFT(s2.Expiry,2) + '-28' else '' end  as [ExpiryDate],convert(nvarchar,s2.Vdt,23) as [Invoice_date],'" & SqlText(CustordNo) & "' as[order_id]" &
                            " from SalePurchase2 s2 with(nolock) " &
                            " inner join item i with(nolock) on s2.itemc=i.Code " &
                            " where s2.vtype='" & SqlText(Vtype) & "' and s2.vno=" & SqlNumber(Vno) & " and s2.Vdt='" & SqlText(Vdt) & "'"


                    dtOrdDet = gda.GetDataTable(sql)

                    If dtOrdDet.Rows.Count > 0 Then
                        InvoiceItemListJsonStr = ",""InvoiceItemList"":" & JsonConvert.SerializeObject(dtOrdDet) & "},"
                    Else
                        InvoiceItemListJsonStr = ",""InvoiceItemList"":[]},"
                    End If

                    ' Each dispatched order contributes one object to the shared payload.
                    mJsonStr = mJsonStr & OrdStatusListJsonStr & InvoiceItemListJsonStr
                End If

                OrdStatusListJsonStr = ""
                InvoiceItemListJsonStr = ""
                dtOrdDet.Dispose()

            Next
            dtOrdLists.Dispose()

            If mJsonStr <> "" Then
                mJsonStr = "[" & mJsonStr.Substring(0, Len(mJsonStr) - 1) & "]"

                mStrResponse = PostRequest(lUrl, mJsonStr, PName)
                If isErrDORSARIO = True Then
                    CreateTextFile("InvoiceDetails_DisPatched_DORSARIO_.json", mStrResponse + vbNewLine + mJsonStr)
                End If

                ' An error status leaves these orders at 'C' for the next run.
                If CheckStatusErr() Then
                    CreateTextFile("Errlog_" & PName & "Status_" & mStatusCode.ToString & ".txt", mStrResponse)
                    Exit Sub
                End If
            End If
            If ordList <> "" Then
                ' The status becomes 'F' only after a post that CheckStatusErr did not flag, or
                ' when no payload was built at all.
                sql = "update pordercount set UpdateStatus = 'F' where OrdType = '" & PName & "' and Ordno in (" & ordList.Substring(0, Len(ordList) - 1) & ")"
                gda.InsertUpdateDeleteRecord(sql, 0)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_KEYInv3.txt", ex.Message)
        Finally
            dtOrdLists.Dispose()
            mJsonStr = ""

        End Try

    End Sub

#End Region
    ''' <summary>
    ''' Normalises a numeric string for splicing into SQL. It parses with the invariant culture,
    ''' allowing sign, surrounding spaces, a decimal point and thousands separators, then prints the
    ''' value back. So "1,250" becomes "1250" and "007" becomes "7", while "12.50" stays "12.50"
    ''' because decimal keeps its scale. Text that is not a number throws FormatException.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal value As String) As String
        Return Decimal.Parse(value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Requests a Medics token with a GET whose query string carries scope, customer id and
    ''' password from form fields, and on success stores it in the TPSettings row named MEDICS.
    ''' Every failure path logs to a file and returns an empty string. With no As clause, callers
    ''' receive the result typed as Object.
    ''' </summary>
    Public Function GetToken_Medics(ByVal lurl As String)
        Dim jObj As JObject
        Dim authToken As String = ""
        Dim updQry As String = ""
        Dim strParams As String

        ' Each value is percent-escaped so characters such as & or = cannot split the query; a
        ' password a&b is sent as a%26b.
        strParams = String.Format("?scope={0}&customerId={1}&password={2}", Uri.EscapeDataString(mScopeId), Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mPassword))
        mStkID = ""
        lurl = lurl & strParams
        Try
            ' Unlike the invoice passes, an offline result stops here and returns an empty token.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Err_Medic_Token.txt", "No Internet Connectivity !!! Try later !")
                Return ""
            End If

        Catch ex As Exception
            CreateTextFile("Err_Medic_Token.txt", ex.Message)
            Return ""

        End Try

        Try
            mStrResponse = methodRequestGet(lurl, "", "", "GET")
            ' An error status is logged to a file named with the status code, and no token is read
            ' or stored.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Medic_Token_" & mStatusCode.ToString & ".txt", mStrResponse)
                Return ""
            End If

            ' If the response is not JSON, or lacks data or authToken, parsing or indexing throws.
            ' The Catch then logs the full exception text and returns an empty string.
            jObj = JObject.Parse(mStrResponse)
            authToken = jObj("data")("authToken").ToString

            If authToken <> "" Then
                ' Doubling single quotes keeps a token that contains one a valid SQL literal.
                updQry = "update TPSettings set AuthToken='" & authToken.Replace("'", "''") & "' where TPName='MEDICS' "
                gda.InsertUpdateDeleteRecord(updQry, 0)
            Else
                ' An empty token is logged, TPSettings is left unchanged, and the empty value is
                ' still returned.
                CreateTextFile("Errlog_Medic_Token.txt", "Stockist Not Found.")
            End If
            Return authToken

        Catch ex As Exception
            CreateTextFile("Errlog_Medic_Token.txt", ex.ToString)
            Return ""

        Finally
            ' Finally runs after the return value has been taken, so clearing mStrResponse does
            ' not affect the token returned.
            mStrResponse = ""
        End Try

    End Function
End Class
