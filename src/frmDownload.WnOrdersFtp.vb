' Pulls distributor orders from a web API into the local order tables, and collects order folders
' from an FTP server for later import. OrderImportWN fetches a JSON array of invoices and maps
' each customer and product to local codes. It writes each new order as porder lines plus a
' pordercount header, numbered from the control table, and posts back one status record per
' invoice. DownloadFtpOrder lists the FTP root, downloads folders whose name parts match the
' configured codes into a local transfer folder, then counts the files waiting there.
' DownloadFTPFile_MedSmart lists one FTP subfolder and downloads the matching files, using the
' address and credentials already held by FTPUPDOWN. Most failures are written to text log files
' rather than raised.
Imports System.IO
Imports System.Net
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs one import pass for lUrl, reusing the shared fields mStrResponse, mJArr, mStrsql and
    ''' mJsonStr. Each order fills a process record on one of these paths: an existing order is
    ''' found (success 0 with the stored ordno); a new order is committed (success 0 with the new
    ''' OrdNo); or there are no importable lines or no customer (success 1, number 0). An order
    ''' whose transaction throws gets no status entry, so it is not reported back.
    ''' </summary>
    Private Sub OrderImportWN(lUrl As String)
        Dim lDayEndDate As Date
        Dim lTrans As OleDbTransaction
        Dim dr As OleDbDataReader
        Dim tblname As String, rItemCode As String = "0"
        Dim saChalno As String = "", sChalNoSql As String, sChalDate As Date, OrdNo As Integer = 0
        Dim sRate As String = "", sFreeQty As Double = 0
        Dim sMRP As String = "", sMan As Integer = 0
        Dim sdtdt As Date
        Dim srowno As Integer = 0, sRemarks As String = ""
        Dim lCode As String = "0"
        Dim sDistributorId As String, DqDate As String = ""
        Dim mqty As Integer = 0
        Dim mStr As String
        Dim sTstatus As String = ""
        Dim lAlterCode As String = "", lrefCode As String = ""
        Dim lOrdStatus As New List(Of DataMember.OrdStatusWN)
        Dim i, j, OrdCount As Integer
        Dim mHTTPString As String = "", mHTTPStringRes As String = ""
        Dim mStrHistory As String = ""
        Dim mProductDetail As JToken
        Dim mOrdType As String = "WN"

        tblname = ""
        TimerAPI.Interval = mInterval
        ' When mAdminDbName is set, tblname becomes a three-part prefix that fills the {0}
        ' placeholders in front of table names. When it is empty, the current database is used.
        If Not mAdminDbName = "" Then tblname = String.Format("[{0}].dbo.", mAdminDbName)

        ' Both URLs carry the user id and access token. The first is read with GET for pending
        ' orders, and the second receives the status list by POST at the end.
        mHTTPString = String.Format("{0}/api/orders/{1}?access_token={2}", lUrl, mUserID, mAccessToken)
        mHTTPStringRes = String.Format("{0}/api/orders-response/{1}?access_token={2}", lUrl, mUserID, mAccessToken)

        Try
            ' Without connectivity the pass ends here, so neither the order fetch nor the
            ' pending-order count at the end runs.
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_Ord_" & mOrdType & "1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & mOrdType & "2.txt", ex.Message)
            Exit Sub
        End Try

        Try

            If Not Directory.Exists(Application.StartupPath & "\ErrLog\OrdDetails") Then
                Directory.CreateDirectory(Application.StartupPath & "\ErrLog\OrdDetails")
            End If

            ' methodRequestGet sets the status that CheckStatusErr reads. On an error status, the
            ' raw body is logged under a name carrying the status code and no order is processed,
            ' but the pending count at the end still runs.
            mStrResponse = methodRequestGet(mHTTPString, "", mOrdType, "GET")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Ord_" & mOrdType & "3_" & mStatusCode.ToString() & ".txt", mStrResponse)

            Else
                mJArr = JArray.Parse(mStrResponse)

                If mJArr.Count > 0 Then

                    ' The day after Dayenddate is stamped as DayEndDate on each new pordercount
                    ' row. If info returns no row, lDayEndDate keeps the default Date value.
                    dr = gda.ExecuteDataReader(String.Format("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from {0}info", tblname))
                    If dr.HasRows Then
                        dr.Read()
                        ' A null Dayenddate becomes the fallback literal above, which falls before
                        ' the cutoff, so today's date is used instead.
                        If (dr("dt")) < "01-Jan-2015" Then
                            lDayEndDate = Format(Now, "dd-MMM-yy")
                        Else
                            lDayEndDate = (dr("dt"))
                        End If
                    End If
                    dr.Close()
                    For i = 0 To (mJArr.Count - 1)
                        Dim process As New DataMember.OrdStatusWN
                        mStrHistory = ""
                        ' Truncate limits both values to 20 characters. sChalNoSql doubles single
                        ' quotes so the invoice number can sit inside the SQL literals of the
                        ' duplicate check and the inserts.
                        sDistributorId = mJArr(i)("distributorId").ToString.Truncate(20)
                        saChalno = mJArr(i)("invoiceNo").ToString.Truncate(20)
                        sChalNoSql = saChalno.Replace("'", "''")
                        ' Formatting and assigning back to a Date drops the time of day. This
                        ' value is only echoed in the status record.
                        sChalDate = Format(CDate(mJArr(i).SelectToken("invoiceDate")), "yyyy-MM-dd")
                        lCode = CStr(mJArr(i)("ccode"))
                        sRemarks = ""
                        ' ccode must parse as an integer, otherwise the order is reported as
                        ' failed through CustomerNotFound.
                        If Not Integer.TryParse(lCode, srowno) Then
                            GoTo CustomerNotFound
                        End If
                        ' The customer must exist locally as a CL account. With no row, control
                        ' falls through to CustomerNotFound.
                        mStrsql = "select * from acm with(nolock) where slcd='CL' and code='" & lCode & "'"
                        dr = gda.ExecuteDataReader(mStrsql)
                        If dr.HasRows Then
                            ' With an admin database, the local AlterCode is looked up there to
                            ' find that database's customer code, which replaces lCode. An empty
                            ' result counts as customer not found.
                            If Not tblname = "" Then
                                dr.Read()
                                lAlterCode = dr("AlterCode").ToString
                                dr.Close()
                                lrefCode = gda.GetRecordsCount(String.Format("select Code from {0}Acm where slcd='CL' and Altercode='{1}'", tblname, lAlterCode.Replace("'", "''")))
                                If Not lrefCode = "" Then
                                    lCode = lrefCode
                                Else
                                    GoTo CustomerNotFound
                                End If
                            End If
                            dr.Close()
                            ' DqDate is the invoice date in the shared DateFormat. It is used as
                            ' odt and Orderdt and in the amount update, so all rows of one order
                            ' carry it.
                            sdtdt = CDate(mJArr(i)("invoiceDate"))
                            DqDate = sdtdt.ToString(DateFormat)
                            ' A missing orderLineList is treated as empty, which leads to the
                            ' no-lines status below.
                            mProductDetail = If(mJArr(i)("orderLineList"), New JArray)

                            For j = 0 To (mProductDetail.Count - 1)

                                ' A line whose productId is not an integer, or is not found in
                                ' item, is skipped without logging. The rest of the order is still
                                ' imported.
                                rItemCode = mProductDetail(j)("productId")
                                mqty = mProductDetail(j)("qty")
                                If Not Integer.TryParse(rItemCode, srowno) Then
                                    GoTo NextItem
                                End If
                                ' Rate and MRP come from the item table, not from the API payload,
                                ' and null values become 0.
                                mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from {0}item with(nolock) where code=" & rItemCode
                                dr = gda.ExecuteDataReader(String.Format(mStrsql, tblname))
                                If Not dr.HasRows Then
                                    dr.Close()

                                    GoTo NextItem
                                End If
                                dr.Read()
                                sRate = dr("Srate").ToString
                                sMRP = dr("Mrp").ToString
                                dr.Close()
                                ' Each valid line adds one tuple with a leading comma and the $$$$
                                ' placeholder. Values must stay in the column order of the insert
                                ' below: FQty gets sFreeQty, which is 0 in this method, rate gets the
                                ' item's Srate, and Uid gets mOrdType.
                                mStrHistory = mStrHistory & ",($$$$,'" & sChalNoSql & "','" & DqDate & "','CL'," & lCode & "," & rItemCode & " ," & _
                                              mqty & "," & sFreeQty & "," & sMRP & "," & sRate & ",'" & mOrdType & "','N','" & DqDate & "','" & _
                                              Format(Now, "hh:mm tt") & "','" & sTstatus & "')"
NextItem:
                            Next

                            ' An invoice counts as already imported when its number appears for
                            ' this order type in PorderCount or PorderCountUPD. With an admin
                            ' database, the match also requires the same account.
                            If tblname = "" Then
                                mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & sChalNoSql & _
                                         "' Union  select ordno from PorderCountUPD with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & sChalNoSql & "' "
                            Else
                                mStrsql = "select ordno from " & tblname & "PorderCount with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & sChalNoSql & _
                                         "' and acno=" & lCode & " Union  select ordno from " & tblname & "PorderCountUPD with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo='" & sChalNoSql & "' and acno=" & lCode

                            End If

                            dr = gda.ExecuteDataReader(mStrsql)
                            ' For a duplicate, the stored ordno is reported and the lines just
                            ' built are discarded, so fetching the same invoice again creates no
                            ' second order.
                            If dr.HasRows Then
                                dr.Read()
                                process.distributorId = mUserID
                                process.invoiceNo = saChalno
                                process.distributorInvoiceDate = sChalDate
                                process.distributorInvoiceNo = dr("ordno").ToString
                                process.success = 0
                                lOrdStatus.Add(process)
                                dr.Close()
                                mStrHistory = ""
                            Else
                                dr.Close()

                                If Not mStrHistory = "" Then
                                    Try
                                        If db.State = ConnectionState.Closed Then Call Connect()
                                        ' All writes for one order run on lTrans, so the number
                                        ' allocation, lines, header and amount either commit
                                        ' together or roll back together.
                                        lTrans = db.BeginTransaction

                                        ' TabLockx keeps the control table locked until commit or
                                        ' rollback, so two imports cannot take the same number.
                                        ' The read and the update must both run on lTrans. Example:
                                        ' maxordno 41 gives OrdNo 42, and control is set to 42.
                                        OrdNo = gda.GetRecordsCount(String.Format("select isnull(maxordno,0) + 1 from {0}control with (TabLockx)", tblname), lTrans)
                                        gda.InsertUpdateDeleteRecord(String.Format("update {0}control set maxordno=" & OrdNo, tblname), lTrans)

                                        ' Every tuple gets the same OrdNo. Substring(1) below
                                        ' drops the first leading comma, so two valid lines give
                                        ' one insert with two value groups.
                                        mStrHistory = mStrHistory.Replace("$$$$", OrdNo)

                                        mStr = "Insert into {0}porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & mStrHistory.Substring(1)
                                        gda.InsertUpdateDeleteRecord(String.Format(mStr, tblname), lTrans)

                                        'Insert Into pordercount
                                        mStrsql = "insert into {0}pordercount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks)  " & _
                                                  "values(" & OrdNo & ",'" & DqDate & "'," & lCode & "," & sMan & ",'N','" & mOrdType & "','" & Format(Now, "hh:mm tt") & "','" & sChalNoSql & "','" & Format(lDayEndDate, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "','" & sRemarks & "')"

                                        gda.InsertUpdateDeleteRecord(String.Format(mStrsql, tblname), lTrans)

                                        ' The header amount is the sum of qty*rate over the lines
                                        ' just inserted, matched on OrdNo, odt and acno. For
                                        ' example, lines of 3 at 10 and 2 at 5 give 40.
                                        gda.InsertUpdateDeleteRecord(String.Format("update po set po.amt = isnull((select sum(qty*rate) from {0}porder p where (po.OrdNo = p.Ordno and po.odt = p.odt and po.acno=p.acno)),0) " & _
                                                                                    "from {0}pordercount po where po.OrdNo=" & OrdNo & " and po.odt='" & DqDate & _
                                                                                    "' and po.Ordtype='" & mOrdType & "' and po.acno=" & lCode, tblname), lTrans)

                                        lTrans.Commit()

                                        ' The status is added only after Commit succeeds, so an
                                        ' order that fails leaves no entry in lOrdStatus.
                                        process.distributorId = mUserID
                                        process.invoiceNo = saChalno
                                        process.distributorInvoiceDate = sChalDate
                                        process.distributorInvoiceNo = OrdNo
                                        process.success = 0
                                        lOrdStatus.Add(process)

                                    Catch ex As Exception
                                        ' The statement text in mStrsql, the invoice number and
                                        ' the message are logged before the rollback. The loop
                                        ' then goes on with the next order.
                                        If Not IsDBNull(lTrans) Then
                                            CreateTextFile("Errlog_Ord_" & mOrdType & "4_Err.txt", mStrsql & vbCrLf & saChalno & vbCrLf & ex.Message)
                                            If lTrans IsNot Nothing AndAlso lTrans.Connection IsNot Nothing Then lTrans.Rollback()
                                        End If
                                    End Try
                                Else
                                    ' No importable line remained, so nothing is written and the
                                    ' invoice is reported with success 1.
                                    process.distributorId = mUserID
                                    process.invoiceNo = saChalno
                                    process.distributorInvoiceDate = sChalDate
                                    process.distributorInvoiceNo = 0
                                    process.success = 1
                                    lOrdStatus.Add(process)
                                End If
                            End If
                            GoTo NextOrder
                        End If
' Reached by GoTo for a non-integer ccode or a missing admin mapping, and by falling through when
' the customer is not in acm. Here the API's distributorId is reported instead of mUserID.
CustomerNotFound:
                        process.distributorId = sDistributorId
                        process.invoiceNo = saChalno
                        process.distributorInvoiceDate = sChalDate
                        process.distributorInvoiceNo = 0
                        process.success = 1
                        lOrdStatus.Add(process)
                        dr.Close()
NextOrder:
                    Next

                    ' Statuses are posted once for the whole batch. With isErrWN set, the raw API
                    ' response and the outgoing JSON are saved together under OrdDetails, the
                    ' folder created at the start.
                    If lOrdStatus.Count > 0 Then
                        mJsonStr = JsonConvert.SerializeObject(lOrdStatus)
                        If (isErrWN) Then CreateTextFile("OrdDetails\Order_" & lOrdStatus.Count & ".json", mStrResponse + mJsonStr)
                        mStrResponse = PostRequest(mHTTPStringRes, mJsonStr, mOrdType)
                        mJsonStr = ""
                        If CheckStatusErr() Then
                            CreateTextFile("ErrlogWN_Ord" & mOrdType & "6_" & mStatusCode.ToString() & ".txt", mStrResponse)
                        End If
                    End If
                End If
            End If

            ' Counts WN headers still tagged N whose updatestatus is not Y, including orders from
            ' earlier passes. A non-zero count shows a notice and pauses the thread for 20
            ' seconds.
            OrdCount = gda.GetRecordsCount(String.Format("select count(*) from {0}pordercount  with(nolock)  where OrdType = '" & mOrdType & "' and updatestatus <> 'Y' and tag='N'", tblname))

            If OrdCount > 0 Then
                ShowNotify("Total " & OrdCount & " Order Pending from " & mOrdType, 25000)
                Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            CreateTextFile("ErrloWN_Ord_" & mOrdType & "7.txt", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fills FTPUPDOWN from the global FTP settings, so a later call to DownloadFTPFile_MedSmart
    ''' uses the same server and credentials.
    ''' </summary>
    Private Sub DownloadFtpOrder()
        TimerAPI.Interval = mInterval

        Dim mSubfolderInfo As New List(Of String)
        Dim mEspl As String = ""

        Dim mDirectory() As String
        Dim counter As Integer
        Dim lFilePath As String

        ' Without gFilePath, downloads go to DataTransfers beside the application folder, one
        ' level above StartupPath.
        lFilePath = IIf(gFilePath = "", Path.GetDirectoryName(Application.StartupPath) & "\DataTransfers\", gFilePath)

        counter = 0

        FTPUPDOWN.FTPUrl = gFtpUrl

        FTPUPDOWN.FTPUsername = gFtpUser

        FTPUPDOWN.FTPPassword = gFtpPassword

        Dim ftp As FtpWebRequest = CType(WebRequest.Create(FTPUPDOWN.FTPUrl.ToString & "/"), FtpWebRequest)
        Try
            Dim credentials As New NetworkCredential()
            credentials.UserName = FTPUPDOWN.FTPUsername
            credentials.Password = FTPUPDOWN.FTPPassword
            ftp.Credentials = credentials
            ftp.KeepAlive = False
            ftp.UseBinary = True
            ftp.UsePassive = True
            ' Timeout -1 lets GetResponse wait without limit. Stream reads and writes may take up
            ' to 1800000 ms, which is 30 minutes.
            ftp.Timeout = -1
            ftp.ReadWriteTimeout = 1800000
            ftp.Method = WebRequestMethods.Ftp.ListDirectory
            Dim response As FtpWebResponse = CType(ftp.GetResponse(), FtpWebResponse)
            Dim responseStream As Stream = response.GetResponseStream()
            Dim reader As New StreamReader(responseStream)

            While Not reader.EndOfStream
                Dim data = reader.ReadLine()
                Dim mFolderName() As String = data.Split("_")
                mEspl = mFolderName(mFolderName.Count - 1).ToUpper

                ' An entry is taken when one underscore-separated part equals gEsplCode exactly
                ' and the last part, uppercased, equals R plus gBranchCode. With gEsplCode A1 and
                ' gBranchCode 5, X_A1_r5 matches but X_A1_R6 does not.
                If mFolderName.Contains(gEsplCode) And mEspl.ToUpper = "R" & gBranchCode Then mSubfolderInfo.Add(data)

            End While
            reader.Close()
            response.Close()

            If mSubfolderInfo.Count > 0 Then
                ShowNotify("FTP Files Donloading for Import...", 25000)
                Threading.Thread.Sleep(5000)

                ' Each matching remote folder is downloaded into a local folder of the same name
                ' under lFilePath, which is created first if missing.
                For Each mTransFolder In mSubfolderInfo
                    FTPUPDOWN.gDownFilePath = lFilePath & "\" & mTransFolder
                    If Not Directory.Exists(FTPUPDOWN.gDownFilePath) Then Directory.CreateDirectory(FTPUPDOWN.gDownFilePath)
                    FTPUPDOWN.DownloadFTPFolder(mTransFolder, False)
                Next
            End If

            ' Scans the folders the downloads went to.
            mDirectory = Directory.GetDirectories(lFilePath)
            ' The same name rule is applied to local folders, so the count covers files from this
            ' pass and any still present from earlier passes.
            For Each mDir In mDirectory
                Dim mFolderName() As String = Path.GetFileName(mDir).Split("_")
                mEspl = mFolderName(mFolderName.Count - 1).ToUpper

                If mFolderName.Contains(gEsplCode) And mEspl = "R" & gBranchCode Then counter = counter + Directory.GetFiles(mDir).Count
            Next


            If counter > 0 Then
                ShowNotify("Total " & counter & " FTP Files Pending for Import.", 25000)
                Threading.Thread.Sleep(20000)
            End If

            Exit Sub
        Catch ex As Exception
            CreateTextFile("ErrLogFTPOrder.txt", ex.Message)
            Exit Sub
        Finally
            ' Finally runs after both Exit Sub paths, so FTPOrder.txt is written with Finish even
            ' when the listing throws. The listing request is then aborted and two full
            ' collections are forced.
            CreateTextFile("FTPOrder.txt", "Finish")

            ftp.Abort()
            System.GC.Collect()
            System.GC.WaitForFullGCComplete()
            System.GC.Collect()
            System.GC.WaitForFullGCComplete()
        End Try

    End Sub

    ''' <summary>
    ''' Downloads every entry in the FTP subfolder lUrl whose uppercased name parts include both
    ''' mDeveloperID and lUtype, and returns those names. Because the parts are uppercased before
    ''' the test, only uppercase values of mDeveloperID and lUtype can match. The list holds every
    ''' matched name, even when a download throws partway.
    ''' </summary>
    Private Function DownloadFTPFile_MedSmart(lUrl As String, lUtype As String) As List(Of String)
        Dim mSubfolderInfo As New List(Of String)

        ' The request is created before the Try, so an error in building it reaches the caller
        ' instead of the log. The URL and credentials are read from FTPUPDOWN as they stand, and
        ' gDownFilePath is pointed at MedSmartDir before any download.
        Dim ftp As FtpWebRequest = CType(WebRequest.Create(FTPUPDOWN.FTPUrl.ToString & lUrl & "/"), FtpWebRequest)
        FTPUPDOWN.gDownFilePath = MedSmartDir
        Try
            Dim credentials As New NetworkCredential()
            credentials.UserName = FTPUPDOWN.FTPUsername
            credentials.Password = FTPUPDOWN.FTPPassword
            ftp.Credentials = credentials
            ftp.KeepAlive = False
            ftp.UseBinary = True
            ftp.UsePassive = True
            ftp.Timeout = -1
            ftp.ReadWriteTimeout = 1800000
            ftp.Method = WebRequestMethods.Ftp.ListDirectory
            Dim response As FtpWebResponse = CType(ftp.GetResponse(), FtpWebResponse)
            Dim responseStream As Stream = response.GetResponseStream()
            Dim reader As New StreamReader(responseStream)

            While Not reader.EndOfStream
                Dim data As String = reader.ReadLine()
                Dim mFolderName() As String = data.ToUpper.Split("_")
                If mFolderName.Contains(mDeveloperID) And mFolderName.Contains(lUtype) Then mSubfolderInfo.Add(data)

            End While
            reader.Close()
            response.Close()
            ftp.Abort()

            For Each mTransFolder In mSubfolderInfo
                FTPUPDOWN.DownloadFile(mTransFolder, lUrl, False)
            Next
            ' Exit Try passes through Finally to the Return, so both normal completion and a
            ' logged failure return the list.
            Exit Try
        Catch ex As Exception
            CreateTextFile(String.Format("FTPOrderDown{0}.txt", lUtype), ex.Message)
            Exit Try
        Finally
            ftp.Abort()
            System.GC.Collect()
            System.GC.WaitForFullGCComplete()
            System.GC.Collect()
            System.GC.WaitForFullGCComplete()
        End Try
        Return mSubfolderInfo
    End Function

End Class
