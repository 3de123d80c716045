Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Text.RegularExpressions

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Downloads CSquare orders in several steps. A GET lists pending orders and a POST fetches
    ''' each order's details. The customer is matched on altercode, valid items are stored in porder
    ''' and PorderCount in one transaction, and a status POST acknowledges the order. Progress goes
    ''' through BackgroundWorker1, whose progress reporting must be enabled.
    ''' </summary>
    Private Sub DownloadOrder_CSquare()

        Dim mID As String = ""
        Dim mDate_OrderDate As Date
        Dim mDate_Dayend As Date
        Dim dr As OleDbDataReader
        Dim trn As OleDbTransaction
        Dim itmValues As String = ""
        Dim itmRows As Integer = 0
        Dim lAcno As Long = 0
        Dim lOrdernoNext As Integer = 0
        Dim lorderqty As Double = 0
        Dim lCustomercode As String = ""
        Dim itemCode As String

        Dim mCNT As Integer = 0

        Dim mOrdType As String = "CSquare"

        Dim lCNT As Integer
        Dim lGoNext As Boolean
        Dim lSendUpdate As Boolean

        Dim JSonFields As String
        Dim lMrp As String = ""
        Dim lRate As String = ""

        ' A visible lblRed stops the timer and ends the run before any request, so the
        ' pending-order notice is not shown either.
        If lblRed.Visible Then
            TimerAPI.Stop()
            Exit Sub
        End If

        Application.DoEvents()

        TimerAPI.Interval = mInterval
        If Not CheckForInternetConnection() Then
            CreateTextFile("Errlog_Order" & mOrdType & ".txt", "No Internet Connectivity !!!")
            Exit Sub
        End If

        Try

            ' Same day-end rule as the AIOCD import: the day after info.Dayenddate, with anything
            ' before 01-Jan-2015 replaced by today.
            dr = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
            If dr.HasRows Then
                dr.Read()
                If dr("dt") < "01-Jan-2015" Then
                    mDate_Dayend = Format(Now, "dd-MMM-yy")
                Else
                    mDate_Dayend = dr("dt")
                End If
            End If
            dr.Close()


            ' "CSquare" matches no named branch in methodRequestGet, so the request goes as JSON
            ' with mToken as a raw Authorization header when set.
            mStrResponse = methodRequestGet(mUrlC2OrdDownlist, "", mOrdType, "GET")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Start" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStatusCode & vbCrLf & mStrResponse)
                Exit Sub
            End If

            Dim Jobj As JObject
            Dim JValidOrd As JArray

            ' Expects {"response":{"result":[...]}}. A missing "response" throws and the outer
            ' catch ends the run. A missing "result" leaves JValidOrd Nothing, and the loop is
            ' skipped.
            Jobj = JObject.Parse(mStrResponse)
            Jobj = Jobj.GetValue("response")

            JValidOrd = Jobj.GetValue("result")

            If Not mStrResponse Is Nothing And Not JValidOrd Is Nothing Then
                ' The first report passes the order count itself. Each loop step then reports (100
                ' / count) * index, so four orders report 0, 25, 50 and 75.
                BackgroundWorker1.ReportProgress(JValidOrd.Count)


                For lCNT = 0 To JValidOrd.Count - 1
                    lGoNext = False
                    lSendUpdate = True

                    BackgroundWorker1.ReportProgress((100 / JValidOrd.Count) * lCNT)

                    mID = JValidOrd(lCNT).SelectToken("c2RefNo")
                    ' Formatting to yyyy-MM-dd and converting back keeps only the date part.
                    mDate_OrderDate = Format(CDate(JValidOrd(lCNT).SelectToken("orderDate")), "yyyy-MM-dd")
                    lCustomercode = JValidOrd(lCNT).SelectToken("custCode")

                    ' The request body is {"orderDownload":[{"c2RefNo":"<id>"}]}. A failed detail
                    ' request ends the run, so later orders in the list are not processed.
                    JSonFields = "{""orderDownload"":  [ {" & " ""c2RefNo"": " & """" & mID & """" & "} ] }"
                    mStrResponse = methodRequest(mUrlC2Order, JSonFields, "POST", mOrdType)
                    If CheckStatusErr() Then
                        CreateTextFile("Errlog_Dwnld" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStatusCode & vbCrLf & mStrResponse)
                        Exit Sub
                    End If

                    ' Matches the customer by altercode through a ? parameter. The filter drops
                    ' only accounts whose status is '*' and whose name starts with '~'.
                    ' ExecuteScalar gives Nothing when no row matches, and that maps to 0.
                    Using cmdAcno As OleDbCommand = CreateCommand("select code from acm with (nolock) where slcd = 'CL' and altercode=? and (status <> '*' or substring(name,1,1) <> '~')", Nothing, lCustomercode)
                        Dim oAcno As Object = cmdAcno.ExecuteScalar()
                        If oAcno Is Nothing OrElse IsDBNull(oAcno) Then
                            lAcno = 0
                        Else
                            lAcno = CLng(oAcno)
                        End If
                    End Using
                    ' With no matching customer nothing is stored, yet lSendUpdate stays True, so
                    ' the status update is still sent.
                    If lAcno <> 0 Then

                        Dim jObjItm As JObject
                        Dim jValuesItm As JArray
                        jObjItm = JObject.Parse(mStrResponse)
                        jObjItm = jObjItm.GetValue("response")
                        jObjItm = jObjItm.GetValue("result")

                        ' A missing validOrders skips straight to the next order, so no status
                        ' update is sent for this one.
                        Dim jValidOrders As JArray = jObjItm.GetValue("validOrders")
                        If jValidOrders Is Nothing Then
                            Continue For
                        End If
                        ' Items from every validOrders entry are gathered into a single order.
                        itmValues = ""
                        itmRows = 0
                        For lCNTItem = 0 To jValidOrders.Count - 1

                            ' A missing itemDetails counts as an empty list.
                            jValuesItm = If(jValidOrders(lCNTItem).SelectToken("itemDetails"), New JArray)
                            lGoNext = False

                            For itmCNT = 0 To jValuesItm.Count - 1

                                ' Codes containing '/', ':', '*', '?', '<', '>', '|', '&', a
                                ' quote, '+' or whitespace are logged and skipped, so "A 12" is
                                ' rejected.
                                If Regex.IsMatch(jValuesItm(itmCNT).SelectToken("itemCode").ToString(), "[\/:*?<>|&'\s+ ]") Then
                                    CreateTextFile("Errlog_Invalid_Item" & mID & ".txt", "Invalid Item In Order" & vbCrLf & "OrdNo-" & mID & vbCrLf & "Customer-" & lCustomercode & vbCrLf & "Item-" & jValuesItm(itmCNT).SelectToken("itemCode").ToString & vbCrLf & mStrResponse)
                                    Continue For
                                End If

                                itemCode = jValuesItm(itmCNT).SelectToken("itemCode")
                                Dim tNum As Long
                                ' Only codes that parse as Long are concatenated into the item
                                ' query, so "12" gives "where code =12". Other codes are logged
                                ' and skipped, as are codes missing from item.
                                If Long.TryParse(itemCode, tNum) Then
                                    dr = gda.ExecuteDataReader("select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with (nolock) where code =" & itemCode)
                                    If dr.HasRows = False Then
                                        CreateTextFile("Errlog_Invalid_Item" & mID & ".txt", "Invalid Item In Order" & vbCrLf & "OrdNo-" & mID & vbCrLf & "Customer-" & lCustomercode & vbCrLf & "Item-" & itemCode & vbCrLf & mStrResponse)
                                        dr.Close()
                                        Continue For
                                    Else
                                        dr.Read()
                                        lRate = dr("Srate").ToString
                                        lMrp = dr("Mrp").ToString

                                    End If
                                    dr.Close()
                                Else
                                    CreateTextFile("Errlog_Invalid_Item" & mID & ".txt", "Invalid Item In Order" & vbCrLf & "OrdNo-" & mID & vbCrLf & "Customer-" & lCustomercode & vbCrLf & "Item-" & itemCode & vbCrLf & mStrResponse)
                                    Continue For
                                End If

                                lorderqty = jValuesItm(itmCNT).SelectToken("itemQty")
                                ' Each item adds ",(...)" with $$$$ for the order number and ? for
                                ' PorderNo. itmRows counts the ? marks so one parameter can be
                                ' bound for each, and three valid items give three tuples and
                                ' itmRows 3.
                                itmValues = itmValues & ",(" & "$$$$" & ",?," & "'" & mDate_OrderDate & "'" & "," & "'" & "CL" & "'" & "," & lAcno & "," & itemCode & "," & lorderqty & "," & lMrp & "," & lRate & ", '" & mOrdType & "','N','" & mDate_OrderDate & "'," & "'" & Format(Now(), "hh:mm tt") & "'" & ")"
                                itmRows += 1
                            Next
                        Next


                        ' The two ? marks are bound to mID by position, one for each side of the
                        ' UNION.
                        mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo=? Union  select ordno from PorderCountUPD with(nolock) where OrdType='" & mOrdType & "' and CustOrdNo=? "

                        Dim lOrderExists As Boolean
                        Using cmdExists As OleDbCommand = CreateCommand(mStrsql, Nothing, mID, mID)
                            dr = cmdExists.ExecuteReader()
                            lOrderExists = dr.HasRows
                            dr.Close()
                        End Using

                        ' An order already stored is not inserted again, but lSendUpdate stays
                        ' True, so it is acknowledged again.
                        If lOrderExists Then
                        Else

                            ' With no valid item nothing is inserted, and the status update is
                            ' still sent.
                            If itmValues <> "" Then
                                Try


                                    If db.State = ConnectionState.Closed Then Connect()

                                    trn = db.BeginTransaction
                                    ' The exclusive lock on control is held until commit, so
                                    ' concurrent runs cannot draw the same order number.
                                    lOrdernoNext = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", trn)
                                    gda.InsertUpdateDeleteRecord("update control set maxordno=" & lOrdernoNext, trn)

                                    itmValues = itmValues.Replace("$$$$", lOrdernoNext)

                                    ' Substring(1) drops the leading comma of the first tuple.
                                    mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,Mrp,rate,Uid,Tag,Orderdt,mTime) values " & itmValues.Substring(1)
                                    ' One mID per ? mark, in tuple order, because OleDb binds
                                    ' parameters by position.
                                    Dim ordNoValues(itmRows - 1) As Object
                                    For iRow As Integer = 0 To itmRows - 1
                                        ordNoValues(iRow) = mID
                                    Next
                                    Using cmdItems As OleDbCommand = CreateCommand(mStrsql, trn, ordNoValues)
                                        cmdItems.ExecuteNonQuery()
                                    End Using

                                    ' CSquare headers always carry salesman 0.
                                    mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) values(" & lOrdernoNext & ",'" & mDate_OrderDate & "'," & lAcno & ",0" & ",'N','" & mOrdType & "','" & Format(Now, "hh:mm tt") & "',?,'" & Format(mDate_Dayend, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "')"
                                    Using cmdCount As OleDbCommand = CreateCommand(mStrsql, trn, mID)
                                        cmdCount.ExecuteNonQuery()
                                    End Using

                                    ' The header amount is the sum of Qty*rate over this order's
                                    ' lines with the same date.
                                    gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & lOrdernoNext & " and po.odt='" & mDate_OrderDate & "' and po.Ordtype='" & mOrdType & "'", trn)

                                    trn.Commit()
                                    lGoNext = True

                                Catch ex As Exception
                                    ' Logs the last SQL statement built before the failure, then
                                    ' rolls back while the transaction still has a connection.
                                    If Not IsDBNull(trn) Then CreateTextFile("Errlog_Insert" & mID & ".txt", mStrsql)
                                    If trn IsNot Nothing AndAlso trn.Connection IsNot Nothing Then trn.Rollback()
                                End Try

                                itmValues = ""
                                itmRows = 0
                                ' The acknowledgement is sent only when the commit succeeded, so a
                                ' failed insert leaves the order unacknowledged.
                                lSendUpdate = lGoNext
                            End If
                        End If
                    End If

                    If lSendUpdate Then
                        ' The request body is
                        ' {"orderDownloadUpdate":[{"c2RefNo":"<id>","custCode":"<code>"}]}.
                        JSonFields = "{""orderDownloadUpdate"":  [ {" & " ""c2RefNo"": " & """" & mID & """" & "," & """custCode"": " & """" & lCustomercode & """" & "} ] }"
                        mStrResponse = methodRequest(mUrlC2OrdStatus, JSonFields, "POST", mOrdType)
                    End If

                    ' An error here is logged with the SQL, the request body and the reply, and
                    ' the loop moves on to the next order.
                    If CheckStatusErr() Then
                        CreateTextFile("Errlog_Update" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStrsql & vbCrLf & JSonFields & vbCrLf & mStrResponse)
                    End If
                Next

            End If
        Catch ex As Exception
            ' Any exception ends the whole loop. The log holds the last SQL, the order id and the
            ' reply.
            CreateTextFile("Errlog_End" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStrsql & vbCrLf & mID & vbCrLf & mStrResponse & vbCrLf & ex.Message)
        Finally
            Try
                ' Runs even after an Exit Sub inside the Try, such as after a failed list request.
                ' The 20-second sleep blocks the running thread.
                mCNT = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & mOrdType & "' and updatestatus <> 'Y' and tag='N'")
                If mCNT > 0 Then
                    ShowNotify("Total " & mCNT & " Order Pending from " & mOrdType, 25000)
                    Thread.Sleep(20000)
                End If

            Catch ex As Exception
                CreateTextFile("Errlog_End" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStrsql & vbCrLf & mID & vbCrLf & mStrResponse & vbCrLf & ex.Message)
            End Try
            mStrResponse = ""
            mStrsql = ""
        End Try


    End Sub


    ''' <summary>
    ''' Builds a command on the shared connection, calling Connect when it is closed and no
    ''' transaction is given. Each value becomes a positional parameter named "?", Nothing is sent
    ''' as an empty string, and AddWithValue infers the type from the value. So CreateCommand(sql,
    ''' Nothing, a, b) binds a to the first ? and b to the second. The caller disposes the command.
    ''' </summary>
    Private Function CreateCommand(ByVal sql As String, ByVal trn As OleDbTransaction, ByVal ParamArray values() As Object) As OleDbCommand
        If trn Is Nothing AndAlso db.State = ConnectionState.Closed Then Connect()
        Dim cmd As New OleDbCommand(sql, db, trn)
        For Each value As Object In values
            cmd.Parameters.AddWithValue("?", If(value, CObj(String.Empty)))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Requests an OAuth token with the password grant. mUserID and mPassword are the user
    ''' credentials, mToken is the client_id and mAuth is the client_secret, all escaped in the
    ''' query string. The token is stored in mAccessToken for InvoiceStatusWN.
    ''' </summary>
    Private Sub GETClientInfo_WantedNote(ByVal lUrl As String)

        Dim mData As String
        Dim mJobj As JObject
        mData = "?username={0}&password={1}&client_id={2}&client_secret={3}&grant_type={4}"
        Dim param As String = String.Format(mData, Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mPassword), Uri.EscapeDataString(mToken), Uri.EscapeDataString(mAuth), "password")
        ' mData goes out as an empty reqString, so the parameters travel only in the URL.
        mData = ""

        Try

            If Not CheckForInternetConnection() Then
                CreateTextFile("Err_WNORD_Info.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Err_WNORD_Info.txt", ex.Message)
            Exit Sub
        End Try

        Try

            ' mToken serves as the client_id here, so without it no request is made.
            If mToken = "" Then
                CreateTextFile("Errlog_WNORD_Token.txt", "Login Token Not Found.")
                Exit Sub
            End If

            ' "WN" sends JSON Content-Type and Accept headers with no credential header.
            mStrResponse = methodRequestGet(lUrl & param, mData, "WN", "GET")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_WNORD_Info_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mJobj = JObject.Parse(mStrResponse)

            ' A reply without access_token throws and is logged, and mAccessToken keeps its
            ' earlier value.
            mAccessToken = mJobj("access_token").ToString

        Catch ex As Exception
            CreateTextFile("Errlog_WNORD_Info3.txt", ex.ToString())
        Finally
            mStrResponse = ""
        End Try
    End Sub

    ''' <summary>
    ''' Collects the billed invoice lines of WN orders and posts them as one JSON array to the
    ''' orders-status endpoint. The orders are marked as reported only after the post succeeds.
    ''' Which tables are read depends on mAdminDbName and mCentralSaleUnit.
    ''' </summary>
    Private Sub InvoiceStatusWN(ByVal lUrl As String)
        Dim dsJson As New DataTable
        Dim dtOrd As New DataTable

        Dim lordno As Integer = 0
        Dim mOrdType As String = "WN"
        Dim lStrVdt As String = ""
        Dim xInvoiceNo As String
        Dim xInvoiceDate As String
        Dim xVtype As String
        Dim lOrdStatusUpdate As String = ""
        Dim lCustOrderNo As String

        Dim lQuery As String = ""
        Dim JsonString2 As String = ""

        lCustOrderNo = ""

        Dim lReqURL As String = ""
        Dim lstrToken As String = ""

        lstrToken = String.Format("{0}?access_token={1}", mUserID, mAccessToken)

        TimerAPI.Interval = mInterval

        ' For lUrl X, user U1 and token T, the URL becomes X/api/orders-status/U1?access_token=T.
        lReqURL = lUrl & "/api/orders-status/" & lstrToken


        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_WNInv1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WNSInv1.txt", ex.Message)
            Exit Sub
        End Try

        Try
            ' With tracking on, only invoices whose synctag is at least mSyncTag qualify;
            ' otherwise those with NOP of 1 or more. The filter applies to the local order queries
            ' and to every invoice query.
            If lInvoiceTracking Then
                lStrVdt = " and s.synctag >='" & mSyncTag & "'"
            Else
                lStrVdt = " and s.NOP >= 1  "
            End If


            ' There are three modes. With an admin database and central unit B00, local orders
            ' match by order number and invoices with a TrfAc are excluded. With an admin database
            ' and a non-empty other unit, pordercount is read from the admin database and matched
            ' to invoices not yet StndRecon 'Y'. In every other case, local orders match by order
            ' number.
            If mAdminDbName <> "" And mCentralSaleUnit.ToUpper = "B00" Then
                dtOrd = gda.GetDataTable("select distinct po.ordno,po.custordno,po.odt from pordercount Po with(nolock) " & _
                " inner join Salepurchase1 s on s.ordno = convert(nvarchar,po.OrdNo) " & _
                " where OrdType = 'WN' " & _
                " and isnull(s.TrfAc,'') = '' and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P')) " & lStrVdt)
            ElseIf mAdminDbName <> "" And mCentralSaleUnit <> "" Then
                ' SUBSTRING from position 4 drops the first three characters, so an OrdNo of
                ' "ABC123" matches CustOrdNo "123".
                lQuery = "select distinct po.ordno,po.custordno,po.odt from {0}pordercount Po with(nolock)  " & _
                  " inner join Salepurchase1 s on SUBSTRING(s.OrdNo,4,LEN(s.OrdNo)) =  convert(nvarchar,po.CustOrdNo) " & _
                  " where Po.OrdType = 'WN' and (s.stndRecon <>  'Y' or isnull(s.stndRecon,'') = '' ) "
                dtOrd = gda.GetDataTable(String.Format(lQuery, "[" & mAdminDbName & "]" & ".dbo."))
            Else
                dtOrd = gda.GetDataTable("select distinct po.ordno,po.custordno,po.odt from pordercount Po with(nolock) " & _
                " inner join Salepurchase1 s on s.ordno = convert(nvarchar,po.OrdNo) " & _
                " where OrdType = 'WN' " & _
                "  and (updatestatus = 'P' or (updatestatus <> 'Y' and tag='P')) " & lStrVdt)

            End If

            For Each r As DataRow In dtOrd.Rows()
                lordno = r("ordno")
                lCustOrderNo = r("custordno")

                Dim lOdt As Date = Convert.ToDateTime(r("odt"))
                Dim lStrOdt As String = lOdt.ToString("yyyy-MM-dd")

                ' With no admin database or unit B00 the match is on order number; otherwise it is
                ' on CustOrdNo against OrdNo from its fourth character.
                If mAdminDbName = "" Or mCentralSaleUnit.ToUpper = "B00" Then
                    lQuery = "select Vno,Vdt,Vtyp,amt from salepurchase1 s with(nolock) " & _
                    "where ordno='" & lordno & "' " & lStrVdt
                Else
                    lQuery = "select Vno,Vdt,Vtyp,amt from salepurchase1 s with(nolock) " & _
                    "where SUBSTRING(s.OrdNo,4,LEN(s.OrdNo))='" & lCustOrderNo & "' " & lStrVdt
                End If

                dr = gda.ExecuteDataReader(lQuery)

                If dr.HasRows = False Then dr.Close() : Continue For

                Do While dr.Read


                    xInvoiceNo = dr("Vno").ToString
                    ' Vdt is reformatted with DateFormat so it matches s2.Vdt in the line query
                    ' below.
                    Dim xDate As Date = dr("Vdt")
                    xInvoiceDate = xDate.ToString(DateFormat)
                    xVtype = dr("Vtyp").ToString

                    ' Column aliases become the JSON property names. invno carries the customer
                    ' order number and idate the order date. qty is always 0, with the billed
                    ' quantity in suppQty, and expDate turns an expiry such as "03/26" into
                    ' "2026-03-01".
                    lQuery = "select  '" & mUserID & "' as  [distributorId],convert(nvarchar,s2.acno) as [ccode],'" & lCustOrderNo & "' as [invno], " & _
                     " '" & lStrOdt & "' as [idate],s2.srlno as [sno], " & _
                     " '" & lordno & "' " & _
                     " as [salseOrdNo],replace(convert(nvarchar(10),s2.vdt,102),'.','-') as [salesOrdDate],convert(varchar,s2.vno) as [distInvNo], " & _
                     " s2.srlno as [distSno],s2.Itemc as [pcode],0 as [qty],convert(int,s2.fqty) as [free], " & _
                     "convert(int,s2.Qty) as [suppQty],convert(decimal(18,2),isnull(s2.Mrp,0)) as [mrp],convert(decimal(18,2),s2.Ntrate) as [priceApplied] " & _
                     " ,convert(decimal(18,2),(s2.NetAmt+s2.Taxamt)) as [amtBilled],convert(decimal(18,2),s2.Taxamt) as [tax],convert(decimal(18,2),s2.Dis) as [discount],s2.Batch1 as [batchId], " & _
                     " convert(decimal(18,2),(s2.cgst+s2.sgst)) as [vat], " & _
                     " case when (s2.expiry = '' or s2.expiry is null) then '' else '20'+right(s2.expiry,2) + '-'+left(s2.Expiry,2) + '-01' end " & _
                     " as [expDate],s2.hsncode as [hsnCode], " & _
                     " convert(varchar,s2.sgst) as sGst,convert(decimal(18,2), " & _
                     " s2.SGSTAmt) as [sGstVal],convert(varchar,s2.cgst) as cGst,convert(decimal(18,2),s2.cGSTAmt) as [cGstVal], " & _
                     " convert(varchar,s2.GSTCess) as cEss," & _
                     "convert(decimal(18,2),s2.GSTCessAmt) as [cEssVal] " & _
                     "from salepurchase2 s2  with(nolock) " & _
                     "left join item i with(nolock) on i.code=s2.itemc  " & _
                     "where s2.vtype='" & xVtype & "' and s2.vno=" & xInvoiceNo & " and s2.Vdt='" & xInvoiceDate & "'"

                    dsJson = gda.GetDataTable(lQuery)

                    If dsJson.Rows.Count > 0 Then
                        ' A serialized DataTable is a JSON array of row objects. Removing the
                        ' outer brackets lets rows from several invoices be joined with commas.
                        mJsonStr = JsonConvert.SerializeObject(dsJson)
                        mJsonStr = mJsonStr.Substring(1, mJsonStr.Length - 2)

                        JsonString2 = JsonString2 & "," & mJsonStr
                        ' An order number is added once per invoice that has lines, so an order
                        ' with two invoices appears twice in the list.
                        lOrdStatusUpdate = lOrdStatusUpdate & r("ordno").ToString & ","
                    End If

                    dsJson.Dispose()

                Loop
                dr.Close()
            Next

            dtOrd.Dispose()


            If JsonString2 <> "" Then
                ' JsonString2 starts with a comma. Substring drops it along with the final '}',
                ' which " }]" puts back, so ",{a},{b}" becomes "[ {a},{b }]".
                mJsonStr = "[ " & JsonString2.Substring(1, JsonString2.Length - 2) & " }]"
                mStrResponse = PostRequest(lReqURL, mJsonStr, "WN")

                ' With isErrWN set, the reply and the payload are saved to InvStatus_WN.json.
                If isErrWN Then CreateTextFile("InvStatus_WN.json", mStrResponse & vbCrLf & mJsonStr)

                JsonString2 = ""
                mJsonStr = ""
            End If


            ' An error status ends the run before any order is marked, so those orders still match
            ' the selection query next time.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_WNInv_" & mStatusCode.ToString & ".txt", lReqURL & vbCrLf & mStrResponse)
                Exit Sub
            End If


            If lOrdStatusUpdate <> "" Then
                If mAdminDbName = "" Or mCentralSaleUnit.ToUpper = "B00" Then
                    ' The trailing comma is cut from the order list. With no admin database or
                    ' unit B00, UpdateStatus is set to 'Y' on pordercount; otherwise StndRecon is
                    ' set to 'Y' on the matched invoices, run through GetDataTable.
                    lQuery = "update pordercount set UpdateStatus = 'Y' " & _
                    "where OrdType = '" & mOrdType & "' and Ordno in (" & lOrdStatusUpdate.Substring(0, Len(lOrdStatusUpdate) - 1) & ")"
                    gda.InsertUpdateDeleteRecord(lQuery)
                Else
                    lQuery = "update s set s.StndRecon='Y' from {0}pordercount Po with(nolock) " & _
                  " inner join Salepurchase1 s on SUBSTRING(s.OrdNo,4,LEN(s.OrdNo)) =  convert(nvarchar,po.CustOrdNo)  " & _
                  " where Po.OrdType = '" & mOrdType & "' and  po.Ordno in (" & lOrdStatusUpdate.Substring(0, Len(lOrdStatusUpdate) - 1) & ")"
                    gda.GetDataTable(String.Format(lQuery, "[" & mAdminDbName & "]" & ".dbo."))
                End If
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_WnInv3.txt", ex.Message)
        Finally

            ' Also reached after exceptions and early exits inside the Try.
            dtOrd.Dispose()
        End Try

    End Sub

End Class
