' Sends invoice status for pending MEDLEY orders to a web endpoint and marks the sent orders as
' updated. Pending orders come from pordercount joined with Salepurchase1. Each order's vouchers
' are filtered by sync tag or by NOP, and each voucher's line items are serialized with Json.NET
' into one order object. All order objects go into a single ProcessedOrders payload sent through
' PostRequest. The collected order numbers are set to 'Y' only when CheckStatusErr reports no
' error, and each failure stage writes its own ErrLog file.
Imports Newtonsoft.Json

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    Private Delegate Sub SwitchDelegate(ByVal lConnected As Boolean, ByVal lMessage As String)

    Private Sub InvoiceStatus_MEDLEY(ByVal lUrl As String)
        ' 1. Send a POST request MEDLEY to the server.

        Dim dtOrd As New DataTable
        Dim dtsubOrd As New DataTable
        Dim Ordno As String = ""
        Dim CustOrdno As String = ""

        Dim lRemarks As String = ""

        Dim vno As String = ""
        Dim vrow As Integer
        Dim syncFilter As String

        Dim vdt As String
        Dim vtype As String

        Dim Strorder As String

        Dim lCustCode As String = ""

        Dim vDate As DateTime

        Dim ErrStr As String

        Dim strMedType As String

        Dim ordList As String = ""
        Dim mOrdNo As String = ""
        Dim ItemJSon As String = ""
        Dim ItemJSonFinal As String = ""

        strMedType = "MEDLEY"

        vno = ""

        vrow = 0

        syncFilter = ""

        vdt = ""
        vtype = ""

        Strorder = ""

        lCustCode = ""

        ErrStr = ""

        ordList = ""
        mOrdNo = ""

        ItemJSon = ""
        ItemJSonFinal = ""


        TimerAPI.Interval = mInterval


        Try
            ' Kept in its own Try so that a connectivity failure is logged separately and the
            ' method returns before any database work.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_Medley1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Medley2.txt", ex.Message)
            Exit Sub
        End Try


        Try

            ' With tracking on, only vouchers whose synctag is at least mSyncTag are sent;
            ' otherwise only vouchers with NOP > 0 are sent.
            If lInvoiceTracking = True Then
                syncFilter = " and s.synctag >=" & mSyncTag & ""

            Else
                syncFilter = " and s.NOP > 0  "
            End If


            ' DISTINCT collapses the repeated order rows that the join with Salepurchase1
            ' produces; the filter takes status 'P', or any status other than 'Y' with tag 'P'.
            dtOrd = gda.GetDataTable("select distinct po.ordno,po.custordno,po.odt,po.Remarks from pordercount Po with(nolock)  inner join Salepurchase1 s on s.ordno = convert(nvarchar,po.OrdNo)  where OrdType = 'MEDLEY' and (Po.updatestatus = 'P' or (Po.updatestatus <> 'Y' and tag='P'))") 'pendding


            For Each row As DataRow In dtOrd.Rows
                Ordno = row("ordno")
                CustOrdno = row("custordno")
                lRemarks = row("Remarks").ToString


                ' Replace doubles single quotes so the order number stays inside its SQL string
                ' literal.
                Strorder = "select s.Vno,s.Vdt,s.Vtyp,s.amt,isnull(a.AlterCode,'') as [AlterCode] from salepurchase1 s with(nolock) inner join Acm a with(nolock) on a.code=s.Acno and a.slcd='CL' where s.OrdNo='" & Ordno.Replace("'", "''") & "' " & syncFilter & ""
                dr = gda.ExecuteDataReader(Strorder)
                If dr.HasRows Then

                    While dr.Read
                        vno = dr("Vno").ToString
                        vDate = dr("Vdt")
                        ' Formatted with DateFormat so that the text matches s2.Vdt in the item
                        ' query below.
                        vdt = vDate.ToString(DateFormat)


                        vtype = dr("Vtyp").ToString
                        lCustCode = dr("AlterCode").ToString.Trim

                        ' The order number and remarks are repeated as columns so that every
                        ' serialized item carries them.
                        Strorder = "select  '" & Ordno.Replace("'", "''") & "' as [OrderNo],convert(varchar,s2.Acno) as [VendorCode],convert(varchar,s2.itemc) as [itemcode],  convert(int,s2.fqty) as [free],convert(int,s2.Qty) as [qty],convert(int,s2.Ftrate) as [ptr],  convert(decimal(18,2),s2.Dis) as [discount],convert(int,s2.hsncode) as [hsncode],convert(int,i.igst) as [gst],  case when (s2.expiry = '' or s2.expiry is null) then '' else s2.expiry end  as [expiry],s2.Batch1 as [batch],  isnull(s2.Mrp,0) as [MPR],s2.cgst as [cgst],s2.sgst as [sgst],s2.igst as [igst],'" & lRemarks.Replace("'", "''") & "' as [Remarks]  from   salepurchase2 s2  with(nolock) left join item i with(nolock) on i.code=s2.itemc  where s2.vtype='" & vtype.Replace("'", "''") & "' and s2.vno=" & vno & " and s2.Vdt='" & vdt & "'"

                        dtsubOrd = gda.GetDataTable(Strorder)


                        If dtsubOrd.Rows.Count > 0 Then


                            ' json nayi banao
                            mJsonStr = JsonConvert.SerializeObject(dtsubOrd)
                            ' A DataTable serializes as "[{..},{..}]"; Substring(1, Length - 2)
                            ' strips the outer brackets before the rows are wrapped in "items": [
                            ' ].
                            mJsonStr = "{""MedleyOrderId"" :""" & CustOrdno & """,""items"": [ " & mJsonStr.Substring(1, mJsonStr.Length - 2) & " ]}"


                            ' Each voucher that has items adds ",{...}", so an order with two such
                            ' vouchers adds two objects and appears twice in ordList.
                            ItemJSon = ItemJSon & "," & mJsonStr
                            ordList = ordList & row("ordno").ToString & ","



                        End If

                        dtsubOrd.Dispose()


                    End While


                End If
                dr.Close()

            Next

            dtOrd.Dispose()

            If ItemJSon <> "" Then
                ' Substring drops the leading comma and the last "}", which the next line
                ' restores: ",{A},{B}" becomes "{A},{B" and then "{A},{B}]}".
                mJsonStr = "{""MedleyId"" :""" & mToken & """,""ProcessedOrders"": [ " & ItemJSon.Substring(1, ItemJSon.Length - 2) & ""
                mJsonStr = mJsonStr + "}]}"

                mStrResponse = PostRequest(lUrl, mJsonStr, "MEDLEY")
                ' The response and the sent payload are saved together for inspection.
                If isErrMEDLEY Then CreateTextFile("InvStatus_MEDLEY.json", mStrResponse & vbNewLine & mJsonStr)

                ItemJSon = ""
                mJsonStr = ""
            End If




            ' On error, UpdateStatus is left unchanged, so the same orders are picked up again on
            ' the next run.
            If CheckStatusErr() Then
                CreateTextFile("InvStatus_MEDLEY" & mStatusCode.ToString & ".txt", ErrStr & vbNewLine & mStrResponse)
                Exit Sub

            Else

                If ordList <> "" Then

                    ' Len - 1 removes the trailing comma, e.g. "101,102," becomes "101,102"; the
                    ' order numbers go into the IN list unquoted.
                    Strorder = "update pordercount set UpdateStatus = 'Y' where OrdType = '" & strMedType & "' and Ordno in (" & ordList.Substring(0, Len(ordList) - 1) & ")"
                    gda.InsertUpdateDeleteRecord(Strorder)

                End If

            End If


        Catch ex As Exception
            CreateTextFile("InvStatus_MEDLEYLast.txt", ex.Message)
            Exit Sub
        Finally
            ' Also runs after the Exit Sub in the Catch block.
            dtOrd.Dispose()
        End Try



    End Sub
End Class
