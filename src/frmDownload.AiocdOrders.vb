Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports Newtonsoft.Json.Linq
Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    'region Save Response
    Public Function methodRequestGet(lurl As String, Optional reqString As String = "", Optional Utype As String = "", Optional requestMethod As String = "GET") As String
        ' Cleared first so a request that throws before any reply does not leave the status of an
        ' earlier call behind.
        mStatusCode = 0
        Dim enc As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()
        Try
            ' ServicePointManager is process-wide, so these protocols apply to every later
            ' HttpWebRequest in the application, not just this one.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim bytes As Byte() = enc.GetBytes(reqString)

            Dim myRequest As HttpWebRequest = DirectCast(WebRequest.Create(lurl), HttpWebRequest)
            myRequest.Method = requestMethod
            ' Utype is compared case-sensitively. Empty sends form-encoded content with mToken as
            ' a raw Authorization value. "SELTEVEL" sends mAuth as x-auth-token. "WN" sends JSON
            ' with no credential. "PROMPT" sends the developer id and key. "KEIMD" sends only
            ' mAuth. Any other value, such as "CSquare", takes the last branch.
            If Utype = "" Then 'normal users
                myRequest.ContentType = "application/x-www-form-urlencoded"
                If mToken <> "" Then
                    myRequest.Headers.Add("Authorization", mToken)
                End If
            ElseIf Utype = "SELTEVEL" Then 'SELTEVEL
                myRequest.ContentType = "application/json" ' 'SELTEVEL
                myRequest.Headers.Add("x-auth-token", mAuth)
            ElseIf Utype = "WN" Then 'Winocare
                myRequest.ContentType = "application/json" ' 'Winocare
                myRequest.Accept = "application/json" ' 'Winocare
            ElseIf Utype = "PROMPT" Then 'promt
                myRequest.ContentType = "application/json"
                myRequest.Headers.Add("X-Developer-Id", mDeveloperID)
                myRequest.Headers.Add("X-Developer-Key", mAuth)
            ElseIf Utype = "KEIMD" Then 'keimd
                myRequest.Headers.Add("Authorization", mAuth)
            Else
                myRequest.ContentType = "application/json" 'medibuddy
                ' Only here is Utype upper-cased, so "og" also gets the Bearer form. Other values
                ' in this branch send mToken unchanged, and only when it is non-empty.
                If Utype.ToUpper = "RETAILIO" Or Utype.ToUpper = "OG" Then
                    myRequest.Headers.Add("source", "api-client")
                    myRequest.Headers.Add("version", "1.0.0")
                    myRequest.Headers.Add("Authorization", "Bearer " & mToken)
                Else
                    If mToken <> "" Then
                        myRequest.Headers.Add("Authorization", mToken)
                    End If
                End If
            End If

            ' GetResponse throws a WebException on error statuses such as 404 or 500, so those go
            ' to the catch below.
            Using response As WebResponse = myRequest.GetResponse()
                mStatusCode = CType(response, HttpWebResponse).StatusCode
                Using reader As StreamReader = New StreamReader(response.GetResponseStream)

                    Try
                        ' A failure while reading is ignored, and mStrResponse keeps whatever it
                        ' held before.
                        mStrResponse = reader.ReadToEnd
                    Catch ex As Exception

                    Finally
                        reader.Close()
                    End Try
                End Using
            End Using
        Catch ex As WebException
            ' Without a reply (timeout, refused connection) the WebException itself goes to the caller.
            If ex.Response Is Nothing Then Throw
            ' The server answered with an error status, and its body is returned just like a
            ' success body. Callers must check mStatusCode or mResError to tell the two apart.
            Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            mStatusCode = response.StatusCode
            mResError = True
            Using reader2 As StreamReader = New StreamReader(ex.Response.GetResponseStream)
                Try
                    mStrResponse = reader2.ReadToEnd
                    Return mStrResponse
                Catch ex1 As Exception
                    ' If the error body cannot be read, the status code and read error are
                    ' appended to the earlier mStrResponse.
                    Return mStrResponse & " Message : Status Code (" & mStatusCode & ")" & ex1.Message
                Finally
                    reader2.Close()
                End Try
            End Using
        End Try
        ' The body is returned and also left in the shared mStrResponse field, which other methods
        ' of this form read and clear.
        Return mStrResponse
    End Function

    ''' <summary>
    ''' Returns True only once AIOCDOrder.txt has been written. Each failing stage writes its own
    ''' Errlog_AIOCD file and returns False, so OrderImportAIOCD can stop before touching orders.
    ''' </summary>
    Private Function CreateTextFileAIOCD(lUrl As String) As Boolean
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_AIOCD1.txt", "No Internet Connectivity !!! Try later !")
                Return False
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_AIOCD2.txt", ex.Message)
            Return False
        End Try


        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpOrderAIOCD", 0)
        Catch ex As Exception

        End Try

        Try
            mStrResponse = PostRequest(lUrl, "", "")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_AIOCD_" & mStatusCode.ToString & ".txt", mStrResponse)
                Return False
            End If
            ' Maps the URL-safe Base64 alphabet back to the standard '+' and '/' that
            ' Convert.FromBase64String accepts.
            mStrResponse = mStrResponse.Replace("-", "+").Replace("_", "/")
            ' The body is a JSON string literal. Deserializing it as String strips its quotes and
            ' escapes, leaving bare Base64 text.
            mStrResponse = JsonConvert.DeserializeObject(Of String)(mStrResponse)
            Dim array As Byte()
            ' Invalid Base64 throws a FormatException here, which the catch below logs.
            array = Convert.FromBase64String(mStrResponse)
            Using stream As MemoryStream = New MemoryStream(array)
                Dim _ms As Stream = Decompress(stream)
                ' The buffer is sized from the decompressed stream's Length and filled by a single
                ' Read.
                array = New Byte(_ms.Length - 1) {}
                _ms.Read(array, 0, array.Length)
            End Using
            ' ASCII decoding turns each byte above 127 into '?'.
            mStrResponse = System.Text.Encoding.ASCII.GetString(array)

            ' In Visual Basic "\\" is two literal backslashes. Windows treats the doubled
            ' separator as one, so this is the file AiocdOrderData reads.
            File.WriteAllText(Application.StartupPath + "\\AIOCDOrder.txt", mStrResponse)
            mStrResponse = String.Empty

            Return True
        Catch ex As Exception
            ' Logs mStrResponse as it stood at the failure: the raw reply, the Base64 text or the
            ' decoded text.
            CreateTextFile("Errlog_AIOCD3_RES.txt", mStrResponse)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads AIOCDOrder.txt as pipe-delimited text. The first line names String columns, and each
    ''' later line fills one row by position, so header "OrderNo|BuyerCode" with line "A7|105" gives
    ''' OrderNo "A7". Short lines leave DBNull. Extra fields, an empty file or a repeated column
    ''' name throw, and every exception goes to the caller.
    ''' </summary>
    Function AiocdOrderData() As DataTable
        Dim dt As New DataTable
        Dim dtTbl As New DataTable
        Try
            Dim lines As String() = System.IO.File.ReadAllLines(Application.StartupPath + "\AIOCDOrder.txt")
            Dim linedata As String = System.IO.File.ReadAllLines(Application.StartupPath + "\AIOCDOrder.txt").First
            Dim colorders As String() = Nothing
            dt.Rows.Clear()
            For Each colName As String In linedata.Split("|"c)
                dt.Columns.Add(colName, GetType(String))
            Next
            If lines.Count > 1 Then
                Dim rowdata As String() = Nothing
                For i = 1 To lines.Count - 1
                    rowdata = lines(i).Split("|"c)
                    Dim drNw As DataRow = dt.NewRow
                    For colrow = 0 To rowdata.Count - 1
                        drNw(colrow) = rowdata(colrow)
                    Next
                    dt.Rows.Add(drNw)
                Next
            End If
            Return dt
        Catch ex As Exception
            Throw
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Downloads the order file and groups its rows by OrderNo. Each new order with a known buyer
    ''' and products is stored in porder and PorderCount inside one transaction. The batch is
    ''' confirmed to the service only when no insert failed.
    ''' </summary>
    Private Sub OrderImportAIOCD()
        Dim dr1 As OleDbDataReader
        Dim dtmDayEnd As Date
        Dim Remarks As String
        Dim Smancode As Integer = 0
        Dim Uacno As Long = 0
        Dim ProductCode As Long = 0
        Dim orderstatus As Integer = 0
        Dim uId As String = "AIOCD"
        Dim lCustODNo As String = ""
        Dim lDistID As String = ""
        Dim lsql As String = ""
        Dim lReqString As String
        Dim lQty As Double = 0
        Dim lFreeQty As Double = 0
        Dim LBatchNo As String = ""
        Dim lOrderValues As String = ""
        Dim lstItemDt As String = ""
        Dim Trans As OleDbTransaction = Nothing
        Dim newOrdNo As Integer = 0
        Dim lsRate As String = ""
        Dim lMRP As String = ""
        Dim lOrderDate As String
        Dim recordCount As Integer = 0
        Dim OrderUrl As String
        Dim lInsertFailed As Boolean = False

        ' Escaping keeps '&' or '=' in a credential from splitting the query string.
        lReqString = String.Format("?DeveloperID={0}&UserID={1}&Password={2}", Uri.EscapeDataString(mDeveloperID), Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mPassword))
        OrderUrl = "http://api.smartstockist.in/api/SmartDownloads/SalesOrders" & lReqString

        Dim dt As New DataTable
        TimerAPI.Interval = mInterval
        Try

            If Not CreateTextFileAIOCD(OrderUrl) Then Exit Sub

            dt = AiocdOrderData()

            If dt.Rows.Count > 0 Then
                ' Rows whose OrderBy is not an integer keep salesman 0.
                Dim col As New DataColumn("Sman", GetType(System.Int32))
                col.DefaultValue = 0
                dt.Columns.Add(col)

                For Each row As DataRow In dt.Rows
                    Dim id As Integer
                    If Integer.TryParse(row.Item("OrderBy").ToString, id) Then
                        row.Item("Sman") = gda.GetRecordsCount("select code from  Master with(nolock) where slcd='SM' and code=" & id)
                    End If
                Next
                ' This is the day after info.Dayenddate, or 01-01-2000 when it is null. Any date
                ' before 01-Jan-2015, including that fallback, is replaced by today.
                dr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
                If dr.HasRows Then
                    dr.Read()
                    If dr("dt") < "01-Jan-2015" Then
                        dtmDayEnd = Format(Now, "dd-MMM-yy")
                    Else
                        dtmDayEnd = CDate(dr("dt"))
                    End If

                End If
                dr.Close()

                'group all
                Dim buyList = dt.AsEnumerable().Select(Function(x) x("OrderNo").ToString).Distinct()
                For Each lCustODNo In buyList

                    lOrderValues = ""
                    Dim Ordrs1 = From row In dt
                                 Where row("OrderNo") = lCustODNo

                    Dim lBuyerCode As Long
                    ' Only the first line's buyer is checked. A non-numeric code skips the whole
                    ' order without counting as a failed insert.
                    If Not Long.TryParse(Ordrs1(0)("BuyerCode").ToString, lBuyerCode) Then
                        Continue For
                    End If

                    mStrsql = "select * from acm where SLCD='CL' and code=" & lBuyerCode
                    dr1 = gda.ExecuteDataReader(mStrsql)
                    If Not dr1.HasRows Then
                        dr1.Close()
                        Continue For
                    End If
                    dr1.Close()

                    ' Prevents storing a re-downloaded order twice under the same AIOCD Porderno
                    ' and buyer.
                    mStrsql = "select * from porder where uid='" & uId & "' and Porderno='" & lCustODNo.Replace("'", "''") & "' and acno=" & lBuyerCode
                    dr1 = gda.ExecuteDataReader(mStrsql)
                    If dr1.HasRows Then
                        dr1.Close()
                        Continue For
                    End If
                    dr1.Close()

                    For Each ordRow As DataRow In Ordrs1
                        ' A non-numeric ProductCode throws here, and the outer catch then ends the
                        ' whole import.
                        ProductCode = CLng(ordRow("ProductCode"))
                        mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where code='" & ProductCode & "'"
                        dr1 = gda.ExecuteDataReader(mStrsql)
                        ' A line with an unknown product is dropped, and the order keeps its other
                        ' lines.
                        If Not dr1.HasRows Then
                            dr1.Close()

                            Continue For
                        End If
                        dr1.Read()
                        lsRate = dr1("Srate").ToString
                        lMRP = dr1("Mrp").ToString
                        dr1.Close()

                        ' These variables are overwritten for each line. The PorderCount row
                        ' therefore gets the buyer, date and salesman of the last kept line, and
                        ' LBatchNo holds that line's batch.
                        Uacno = CLng(ordRow("BuyerCode"))
                        Dim d As Date = Convert.ToDateTime(ordRow("OrderDate"))
                        lOrderDate = d.ToString(DateFormat)

                        lQty = CDbl(ordRow("Quantity"))
                        lFreeQty = CDbl(ordRow("FreeQuantity"))

                        Smancode = CInt(ordRow("Sman").ToString)
                        LBatchNo = ordRow("BatchId").ToString
                        Remarks = ordRow("Remarks").ToString

                        dr1.Close()
                        ' Each line adds a tuple ending in a comma, with $$$$ in place of the
                        ' order number allocated later inside the transaction. Two lines give
                        ' "(...),(...),", and the last comma is cut at the insert.
                        lOrderValues = lOrderValues & "($$$$,'" & StringExt.Truncate(lCustODNo, 20).Replace("'", "''") & "','" & lOrderDate & "','CL'," & Uacno & "," & ProductCode & " ," & lQty & "," & lFreeQty & "," & lMRP & "," & lsRate & ",'" & uId & "','N','" & lOrderDate & "','" & Format(Now, "hh:mm tt") & "','" & Remarks.Replace("'", "''") & "'),"

                    Next


                    ' Second duplicate check, against PorderCount and PorderCountUPD by customer
                    ' order number.
                    mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & uId & "' and CustOrdNo='" & lCustODNo.Replace("'", "''") & "'" & " Union  select ordno from PorderCountUPD with(nolock) where OrdType='" & uId & "' and CustOrdNo='" & lCustODNo.Replace("'", "''") & "' "
                    dr = gda.ExecuteDataReader(mStrsql)
                    If dr.HasRows Then
                        dr.Close()
                        Continue For
                    End If
                    dr.Close()
                    If lOrderValues <> "" Then

                        Try
                            ' TABLOCKX holds an exclusive lock on control until commit or
                            ' rollback, so concurrent imports cannot draw the same number. With
                            ' maxordno 41, this order gets 42 and control is set to 42.
                            If db.State = ConnectionState.Closed Then Connect()
                            Trans = db.BeginTransaction
                            newOrdNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", Trans)
                            gda.InsertUpdateDeleteRecord("update control set maxordno=" & newOrdNo, Trans, 0)

                            lOrderValues = lOrderValues.Replace("$$$$", newOrdNo)
                            mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & lOrderValues.Substring(0, Len(lOrderValues) - 1)
                            gda.InsertUpdateDeleteRecord(mStrsql, Trans, 0)

                            mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) " &
                                                " values(" & newOrdNo & ",'" & lOrderDate & "'," & Uacno & "," & Smancode & ",'" & "N" & "','" & uId & "','" & Format(Now, "hh:mm tt") & "','" & StringExt.Truncate(lCustODNo, 20).Replace("'", "''") & "','" & Format(dtmDayEnd, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "')"
                            gda.InsertUpdateDeleteRecord(mStrsql, Trans, 0)

                            ' The header amount is the sum of Qty*rate over the order's lines with
                            ' the same date, so free quantity adds nothing.
                            gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & newOrdNo & " and po.odt='" & lOrderDate & "' and po.Ordtype='" & uId & "'", Trans, 0)

                            Trans.Commit()

                        Catch ex As Exception
                            ' Rollback is tried only while the transaction still has a connection.
                            ' The failure flag blocks batch confirmation, but later orders are
                            ' still processed.
                            If Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback()
                            CreateTextFile("Errlog_AIOCD4.txt", ex.Message)
                            lInsertFailed = True

                        End Try
                    End If
                Next

                ' Orders skipped for unknown buyers or as duplicates do not block confirmation.
                If buyList.Count() > 0 AndAlso LBatchNo <> "" AndAlso Not lInsertFailed Then
                    mStrResponse = PostRequest("http://api.smartstockist.in/api/SmartDownloads/ConfirmDownload?BatchID=" & LBatchNo, "", "")
                    If CheckStatusErr() Then
                        CreateTextFile("Errlog_AIOCD5_" + mStatusCode.ToString + ".txt", mStrResponse)
                        Exit Sub
                    End If
                End If
            End If
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpOrderAIOCD", 0)
            Catch ex As Exception

            End Try
            ' The 20-second sleep blocks the thread running the import while the pending-order
            ' notice shows.
            recordCount = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & uId & "' and updatestatus <> 'Y'" & " and tag='N'")
            If recordCount > 0 Then
                ShowNotify("Total " & recordCount & " Order Pending from " & uId, 25000)
                System.Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_AIOCD6.txt", ex.Message)
        Finally
            ' Runs on every exit, including the return after a failed download.
            If dt IsNot Nothing Then dt.Dispose()
            mStrResponse = ""
            mStrsql = ""
        End Try
    End Sub

End Class
