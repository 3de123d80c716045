Imports System.Data.OleDb
Imports System.Web.Script.Serialization
Imports System.IO
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form


#Region "PROMPT"

    ''' <summary>
    ''' Downloads PROMPT orders as a table with one row per order line, groups the rows by
    ''' PurchaseOrderNumber, and inserts each new order for a known buyer into porder and
    ''' PorderCount in one transaction, then confirms the batch if no insert failed.
    ''' </summary>
    Private Sub OrderImportPROMPT(ByVal lUrl As String)
        Dim dt As New DataTable
        Dim lDayEndDate As Date
        Dim cust_sku_id As String
        Dim Quantity As Double = 0
        Dim FreeQuantity As Double = 0
        Dim lRemarks As String = ""
        Dim Slman As Integer = 0
        Dim sAcno, cBatchid, lMrp, lRate2, lOrderValues, dOrdDate As String
        Dim dOrdDt As Date
        Dim dtr As OleDbDataReader, trans As OleDbTransaction = Nothing
        Dim ordno As Integer = 0

        Dim mOrdType As String = "PROMPT"
        Dim dOrdno As String = ""
        Dim lInsertFailed As Boolean = False

        lOrderValues = ""
        lRate2 = ""
        lMrp = ""
        cBatchid = ""

        ' Both values are escaped for the query string, and the same string is used again for the
        ' confirmdownload call.
        Dim lparams As String = String.Format("?Username={0}&Userkey={1}", Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mToken))
        Dim recCount As Integer = 0

        TimerAPI.Interval = mInterval
        ' Runs only when modulename has a PRMPT caption row.
        dr = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='PRMPT'")

        If dr.HasRows = False Then
            CreateTextFile("ErrlogREGISPROMPT.txt", "You are not Registered with DorreTra.")
            dr.Close()
            Exit Sub
        End If
        dr.Close()

        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_Ord_" & mOrdType & "1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & mOrdType & "2.txt", ex.Message)
            Exit Sub
        End Try

        Try
            If System.IO.Directory.Exists(Application.StartupPath & "\ErrLog\OrdDetails") = False Then
                System.IO.Directory.CreateDirectory(Application.StartupPath & "\ErrLog\OrdDetails")
            End If

            ' An error status is only logged; deserialization still runs on the response, and if
            ' it throws, the outer catch logs it.
            mStrResponse = methodRequestGet(lUrl & lparams, "", mOrdType, "GET")
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_Ord_" & mOrdType & "3_" & mStatusCode.ToString & ".txt", mStrResponse)
            End If

            ' Columns used: PurchaseOrderNumber, BuyerId, SupplierProductCode, OrderDate,
            ' Quantity, FreeQuantity and BatchId.
            dt = JsonConvert.DeserializeObject(Of DataTable)(mStrResponse)

            ' Same day-end rule as the PHR import: the day after Dayenddate, or today when that is
            ' before 2015.
            dr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
            If dr.HasRows Then
                dr.Read()
                If dr("dt") < "01-Jan-2015" Then
                    lDayEndDate = Format(Now, "dd-MMM-yy")
                Else
                    lDayEndDate = dr("dt")
                End If
            End If
            dr.Close()

            Dim dgroup = (From myRow As DataRow In dt
                         Select PurchaseOrderNumber = myRow("PurchaseOrderNumber").ToString).Distinct

            For Each dOrdno In dgroup
                lOrderValues = ""
                sAcno = ""

                Dim dr1 = (From myRow As DataRow In dt
                           Where myRow("PurchaseOrderNumber") = dOrdno)

                ' The buyer is taken from the first line of the order only.
                Dim lBuyerId As String = dr1(0)("BuyerId")

                ' The buyer must match a CL account by altercode or code with a positive code; an
                ' order with no match is skipped without a log entry.
                mStrsql = "select * from acm where SLCD='CL' and (altercode='" & lBuyerId.Replace("'", "''") & "' or convert(nvarchar,code) ='" & lBuyerId.Replace("'", "''") & "') and convert(int,code) > 0 "
                dtr = gda.ExecuteDataReader(mStrsql)
                If dtr.HasRows = False Then
                    dtr.Close()
                Else
                    dtr.Read()
                    sAcno = dtr("Code").ToString
                    dtr.Close()

                    'check already exist or not
                    mStrsql = "select * from porder where uid='" & mOrdType & "' and Porderno='" & dOrdno.Replace("'", "''") & "' and acno=" & sAcno
                    dtr = gda.ExecuteDataReader(mStrsql)
                    If dtr.HasRows Then
                        dtr.Close()
                    Else
                        dtr.Close()

                        For Each dRow In dr1
                            cust_sku_id = dRow("SupplierProductCode").ToString

                            ' SupplierProductCode is looked up as the item code; lines with
                            ' unknown codes are dropped and the others take rate and MRP from the
                            ' item master.
                            mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where code='" & cust_sku_id.Replace("'", "''") & "'"
                            dtr = gda.ExecuteDataReader(mStrsql)

                            If dtr.HasRows = False Then
                                dtr.Close()
                            Else
                                dtr.Read()
                                cust_sku_id = dtr("code").ToString
                                lRate2 = dtr("Srate").ToString
                                lMrp = dtr("Mrp").ToString
                                dtr.Close()

                                ' After the loop, dOrdDate holds the date of the last matched
                                ' line, which is used for PorderCount.Odt and the amount update.
                                dOrdDt = Convert.ToDateTime(dRow("OrderDate"))
                                dOrdDate = dOrdDt.ToString(DateFormat)
                                Quantity = dRow("Quantity")
                                FreeQuantity = dRow("FreeQuantity")

                                ' cBatchid keeps the last BatchId seen from any order and is sent
                                ' in the confirm call.
                                cBatchid = dRow("BatchId").ToString

                                dtr.Close()

                                ' lRemarks is never set, so every line gets an empty remark.
                                lOrderValues = lOrderValues & "($$$$,'" & StringExt.Truncate(dOrdno, 20).Replace("'", "''") & "','" & dOrdDate & "','CL'," & sAcno & "," & cust_sku_id & " ," & Quantity & "," & FreeQuantity & "," & lMrp & "," & lRate2 & ",'" & mOrdType & "','N','" & dOrdDate & "','" & Format(Now, "hh:mm tt") & "','" & lRemarks & "'),"
                            End If
                        Next

                        ' A second duplicate check on the truncated order number in PorderCount
                        ' and PorderCountUPD; a match skips the order.
                        mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & dOrdno.Replace("'", "''") & "'  " & _
                                  " Union  " & _
                                  "select ordno from PorderCountUPD with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & dOrdno.Replace("'", "''") & "' "
                        dr = gda.ExecuteDataReader(mStrsql)
                        If dr.HasRows Then
                            dr.Close()
                            Continue For
                        Else
                            dr.Close()
                        End If

                        If lOrderValues <> "" Then
                            Try
                                If db.State = ConnectionState.Closed Then Connect()
                                trans = db.BeginTransaction

                                ' As in the PHR import, the TabLockx read and update allocate the
                                ' next order number inside the transaction; a maxordno of 41 gives
                                ' 42.
                                ordno = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", trans)
                                gda.InsertUpdateDeleteRecord("update control set maxordno=" & ordno, trans)

                                lOrderValues = lOrderValues.Replace("$$$$", ordno)
                                mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & lOrderValues.Substring(0, Len(lOrderValues) - 1)
                                gda.InsertUpdateDeleteRecord(mStrsql, trans)

                                mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) " & _
                                " values(" & ordno & ",'" & dOrdDate & "'," & sAcno & "," & Slman & ",'N','" & mOrdType & "','" & Format(Now, "hh:mm tt") & "','" & StringExt.Truncate(dOrdno, 20).Replace("'", "''") & "','" & Format(lDayEndDate, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "')"
                                gda.InsertUpdateDeleteRecord(mStrsql, trans)

                                gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & ordno & " and po.odt='" & dOrdDate & "' and po.Ordtype='" & mOrdType & "'", trans)

                                trans.Commit()
                            Catch ex As Exception
                                If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then trans.Rollback()
                                CreateTextFile("Errlog_PROMPT4.txt", ex.Message)
                                ' A failed insert blocks the confirmation, so the batch is not
                                ' acknowledged on this run.
                                lInsertFailed = True
                            End Try
                        End If
                    End If
                End If
            Next

            ' The batch is confirmed only when there was at least one order, a BatchId was read
            ' from a matched item line, and no insert failed.
            If dgroup.Count > 0 AndAlso cBatchid <> "" AndAlso Not lInsertFailed Then
                mStrResponse = PostRequest(mUrlPROMPT & "/api/v2/Sync/confirmdownload" & lparams & "&BatchID=" & cBatchid, "", "PROMPT")

                If isErrPrompt Then CreateTextFile("OrdDetails\Order_" + cBatchid + ".json", mStrResponse & dgroup.Count)
                If CheckStatusErr() = True Then
                    CreateTextFile("Errlog_PROMPT5_" & mStatusCode.ToString & ".txt", mStrResponse)
                    Exit Sub
                End If
            End If
            Try
                ' The drop is attempted on every run, and any error from it is ignored.
                gda.InsertUpdateDeleteRecord("drop table zzTmpOrderPROMPT")
            Catch ex As Exception
            End Try
            ' Same pending-order notice and 20-second pause as the PHR import.
            recCount = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & mOrdType & "' and updatestatus <> 'Y' and tag='N'")
            If recCount > 0 Then
                Call ShowNotify("Total " & recCount & " Order Pending from " & mOrdType, 25000)
                System.Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_PROMPT6.txt", ex.Message)
        Finally
            ' Disposes the table and clears the shared response and SQL strings on every exit path
            ' from the try block.
            dt.Dispose()

            mStrResponse = ""
            mStrsql = ""
        End Try

    End Sub
#End Region

End Class
