' Sends "OG" order statuses and finalised dispatch records from the local database to a remote
' endpoint as JSON, then marks the local rows as sent. Both routines reset TimerAPI.Interval and
' stop early, writing a log file, when CheckForInternetConnection fails or throws. Both depend on
' PostRequest filling mStrResponse and on CheckStatusErr judging that response. Order statuses are
' built per pending order from its Porder lines and posted in one batch. Dispatch rows are copied
' into a scratch table, numbered, posted in chunks of 800, and their sync mark is then copied back
' to DispatchStmt.
Imports System.Threading
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.DateTime

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

#Region "Order Status OG"
    ''' <summary>
    ''' Reads every pending OG order, works out one status per order from its Porder lines, posts
    ''' them all in one request, and marks every order read as updated only if the post did not
    ''' fail.
    ''' </summary>
    Private Sub OrdStatusOG(ByVal lUrl As String)
        Dim dtPending As DataTable = New DataTable
        Dim objects As List(Of DataMember.OrdStatusOG)
        Dim oleDbDReader As OleDbDataReader
        Dim tmpSQL As String = ""
        Dim sSQL, jsonBody, ordervnos As String
        Dim rcount As Integer
        Dim lOgCaption As String = "OG"
        jsonBody = ""
        rcount = 0
        Dim CustOrderNo = ""
        Dim RefOrderID As String
        Dim checkstatus As String = ""
        Dim ords As String = ""
        sSQL = ""
        ordervnos = ""
        RefOrderID = ""
        Dim checkInvoiced As Boolean = False
        Dim checkdeleted As Boolean = False
        TimerAPI.Interval = mInterval
        objects = New List(Of DataMember.OrdStatusOG)
        ' A modulename row with caption OG-PO acts as the registration gate; without it the
        ' routine logs and returns before any network call.
        oleDbDReader = gda.ExecuteDataReader("select * from modulename where upper(mcaption)='OG-PO'")
        If Not oleDbDReader.HasRows Then
            CreateTextFile("ErrlogREGISOG.txt", "You are not Registered with DorreTra.")
            oleDbDReader.Close()
            Return
        End If
        oleDbDReader.Close()
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_" & lOgCaption & "Status1.txt", "No Internet Connectivity !!! Try later !")
                Return
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" & lOgCaption & "Status2.txt", ex.Message)
            Return
        End Try
        Try

            ' Pending means updatestatus is 'P', or it is not yet 'Y' while the tag is 'P' or 'D'.
            dtPending = gda.GetDataTable("select OrdNo,CustOrdNo from pordercount  with(nolock)  where OrdType = '" & lOgCaption & "' and (updatestatus = 'P' or (updatestatus <> 'Y' and tag in('P','D'))) ")
            rcount = dtPending.Rows.Count
            If rcount = 0 Then Return
            For Each orderRow As DataRow In dtPending.Rows
                Dim mOrders = New DataMember.OrdStatusOG
                mOrders.Transaction_No = orderRow("CustOrdNo")
                CustOrderNo = orderRow("CustOrdNo")
                mOrders.Stockist_Client_id = mStkID
                mOrders.RefOrderID = orderRow("ordno").ToString.Trim
                RefOrderID = orderRow("ordno").ToString.Trim
                ' Builds a comma-terminated id list such as "101,102,"; the trailing comma is cut
                ' off before the update at the end.
                ords = ords & orderRow("ordno").ToString.Trim & ","
                ' OrdNo is inserted without quotes, so the query relies on it being numeric.
                oleDbDReader = gda.ExecuteDataReader("select isnull(PurVno,0) as invoiceNumber,tag,qtyrecd,qty,(qty-qtyrecd) as diff,itemc,remarks from Porder with(nolock)  where uid='" & lOgCaption & "' and  OrdNo=" & orderRow("ordno"))
                If oleDbDReader.HasRows = True Then
                    checkInvoiced = False
                    checkdeleted = False
                    ' Each N or P line overwrites Status, so the last such line wins. The checks
                    ' after the loop then take precedence: lines N then Y give 1 and then 3, and a
                    ' D line with qtyrecd -1 plus a Y line gives 2.
                    Do While oleDbDReader.Read

                        checkstatus = oleDbDReader("tag").ToString.ToUpper
                        If checkstatus = "N" Then
                            mOrders.Status = 1
                        ElseIf checkstatus = "P" Then
                            mOrders.Status = 6
                        ElseIf checkstatus = "D" And CInt(oleDbDReader("qtyrecd")) < 0 Then
                            checkdeleted = True
                        ElseIf checkstatus = "Y" Then
                            checkInvoiced = True
                        End If
                    Loop
                    If checkInvoiced = True And checkdeleted = True Then
                        mOrders.Status = 2
                    ElseIf checkInvoiced = True Then
                        mOrders.Status = 3
                    End If
                End If
                oleDbDReader.Close()
                ' The order is added even when it has no Porder lines, leaving Status at whatever
                ' the new object holds.
                objects.Add(mOrders)
            Next
            If objects.Count > 0 Then
                jsonBody = Newtonsoft.Json.JsonConvert.SerializeObject(objects)
                mStrResponse = PostRequest(lUrl, jsonBody, lOgCaption)
                ' When isErrOG is set, the response and the request body are kept together in one
                ' file for inspection.
                If isErrOG = True Then CreateTextFile("OrdStatus_OG_" & objects.Count & ".json", mStrResponse & vbCrLf & jsonBody)
                jsonBody = ""
                ' Returning here skips the UpdateStatus update, so these orders stay pending and
                ' are resent on the next run.
                If CheckStatusErr() = True Then
                    CreateTextFile("Errlog_" & lOgCaption & "Status_" & mStatusCode.ToString & ".txt", mStrResponse)
                    Return
                End If
            End If
            If ords <> "" Then
                sSQL = "update pordercount set UpdateStatus = 'Y' where OrdType = '" & lOgCaption & "' and Ordno in (" & ords.Substring(0, Len(ords) - 1) & ")"
                gda.InsertUpdateDeleteRecord(sSQL, 0)
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_" & lOgCaption & "Status3.txt", ex.Message)
        Finally
            dtPending.Dispose()
        End Try
    End Sub
#End Region

#Region "Dispatch Status OG"
    ''' <summary>
    ''' Posts finalised dispatch rows whose SyncMark lacks 'O' in chunks, using a scratch table as
    ''' both payload source and progress record.
    ''' </summary>
    Private Sub SyncDispatchStmt_OG(ByVal lUrl As String)
        Dim dtChunk As DataTable = New DataTable
        Dim qry, ordervnos As String
        Dim rcount As Integer
        Dim chunkSize As Integer = 800
        Dim chunkCount As Integer
        Dim chunkNo As Integer = 0
        Dim lastSrNo As Long = 0
        Dim mTmpTable As String = "zzTmpOGDispSmt"
        qry = ""
        ordervnos = ""
        Dim lOgCaption As String = "OG"
        TimerAPI.Interval = mInterval
        Dim srNos As List(Of Long)
        Dim srNoList As String
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog" & lOgCaption & "_DispSmt1.txt", "No Internet Connectivity !!! Try later !")
                Return
            End If
        Catch ex As Exception
            CreateTextFile("Errlog" & lOgCaption & "_DispSmt2.txt", ex.Message)
            Return
        End Try
        Try

            rcount = gda.GetRecordsCount("select count(*) from DispatchStmt where Finalised='Y' and (SyncMark is null or SyncMark='' or SyncMark not like '%O%')")
            ' Assigning the Double quotient to an Integer rounds it, and the next check adds a
            ' chunk when rounding went down. For example, 1700/800 = 2.125 becomes 2 and is raised
            ' to 3, while 1200/800 = 1.5 rounds to 2 and stays 2.
            chunkCount = rcount / chunkSize
            If chunkCount < (rcount / chunkSize) Then
                chunkCount = chunkCount + 1

            End If
            Try
                ' Clears a scratch table left by an earlier run; errors are ignored because the
                ' table usually does not exist. This happens before the zero-row return.
                gda.InsertUpdateDeleteRecord("drop table " & mTmpTable, 0)
            Catch ex As Exception

            End Try
            If rcount = 0 Then Return


            ' SELECT INTO creates the scratch table. srno follows ascending TagDt regardless of
            ' the final ORDER BY. Invoice_no falls back to Vno plus Vtype when GSTVno is empty.
            ' Vtype, Vdt and Vno are kept for the join back to DispatchStmt.
            qry = "select Row_Number() Over (Order By di.TagDt ) As srno," & _
                mStkID & " as StockistID,di.TagNo as Delivery_doc_no,di.Acno as ErpchemistID,'1' as Package_count,'Not Delivered' as DeliveryStatus" & _
                ",di.SMan as ErpsalesmanID,replace(convert(nvarchar,di.TagDt,102),'.','-') as Delivery_date,case when s1.GSTvno is null or s1.GSTVno ='' then (convert(varchar,di.Vno)+di.Vtype) else s1.GSTVno End as Invoice_no " & _
                " ,convert(nvarchar,'') as [SyncMark],di.Vtype,di.Vdt,di.Vno " & _
                " into " & mTmpTable & " from DispatchStmt di with(nolock) left join salepurchase1 s1 with(nolock) on (di.vno=s1.vno and di.vtype=s1.vtyp and di.vdt=s1.vdt) " & _
                " where di.Finalised='Y' and (di.SyncMark is null or di.SyncMark='' or di.SyncMark not like '%O%' ) order by di.TagDt desc "
            gda.InsertUpdateDeleteRecord(qry, 0)
            '(many rows)Request Entity Too Large
            BackgroundWorker1.ReportProgress(chunkCount)
            For chunkNo = 1 To chunkCount
                ' Percentage progress, for example 33, 67 and 100 for three chunks after
                ' conversion to Integer.
                BackgroundWorker1.ReportProgress(100 / chunkCount * chunkNo)
                ' Keyset paging: each pass takes the next 800 rows after the last srno sent, so no
                ' row is fetched twice.
                qry = "select top " & chunkSize & " * from " & mTmpTable & " where srno > " & lastSrNo & " order by srno"
                dtChunk = gda.GetDataTable(qry)
                If dtChunk.Rows.Count > 0 Then
                    srNos = (From s In dtChunk Select CLng(s("srno"))).ToList()
                    srNoList = String.Join(",", (From n In srNos Select sId = n.ToString()).ToArray)
                    ' The last srno of the chunk becomes the starting point for the next page.
                    lastSrNo = dtChunk.Rows(dtChunk.Rows.Count - 1)("srno").ToString
                    ' Helper columns are removed so that only the API fields are serialised.
                    dtChunk.Columns.Remove("srno")
                    dtChunk.Columns.Remove("SyncMark")
                    dtChunk.Columns.Remove("Vtype")
                    dtChunk.Columns.Remove("Vdt")
                    dtChunk.Columns.Remove("Vno")
                    mJsonStr = Newtonsoft.Json.JsonConvert.SerializeObject(dtChunk)
                    mStrResponse = PostRequest(lUrl, mJsonStr, "OG")
                    If isErrOG = True Then CreateTextFile("Dispatch_OG_" & chunkNo & ".json", mStrResponse & vbCrLf & mJsonStr)
                    mJsonStr = ""
                End If
                ' On failure the chunk's rows keep an empty SyncMark, so a later run selects them
                ' again, but this run moves on to the next chunk.
                If CheckStatusErr() = True Then
                    CreateTextFile("ErrlogOG_DispSmt3_" & mStatusCode.ToString & ".txt", mStrResponse)
                Else
                    ' Appends 'O' only to the srnos posted in this chunk.
                    qry = "update " & mTmpTable & " set SyncMark =(isnull(SyncMark,'')+'O') where srno in (" & srNoList & ")"
                    gda.InsertUpdateDeleteRecord(qry, 0)
                    srNoList = ""
                End If
            Next
            ' Replaces DispatchStmt.SyncMark with the scratch value, which started empty, so each
            ' matched row ends with either 'O' or ''.
            qry = "Update di set di.SyncMark=isnull(zz.SyncMark,'') from DispatchStmt di " & _
            " inner join " & mTmpTable & " zz on (di.Vdt=zz.vdt and di.Vtype=zz.vtype and di.Vno=zz.vno)"
            gda.InsertUpdateDeleteRecord(qry, 0)
            Try
                gda.InsertUpdateDeleteRecord("drop table " & mTmpTable, 0)
            Catch ex As Exception

            End Try

        Catch ex As Exception
            CreateTextFile("ErrlogOG_DispSmt4_" & mStatusCode.ToString & ".txt", ex.Message)
        Finally
            Try
                ' Drops the scratch table on every exit path; errors are ignored because the table
                ' may already have been dropped above.
                gda.InsertUpdateDeleteRecord("drop table " & mTmpTable, 0)
            Catch ex As Exception

            End Try
        End Try
    End Sub
#End Region
End Class
