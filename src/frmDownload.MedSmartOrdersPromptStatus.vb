Imports System.IO
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Reads sales-order JSON files that a helper downloads into MedSmartDir and maps each order's
    ''' customer and item codes to local codes. Each order with at least one known item is saved
    ''' under a fresh order number in one transaction. Afterwards the method counts pending MEDSMART
    ''' orders and shows a notice.
    ''' </summary>
    Private Sub OrderImport_MedSmart(ByVal lUrl As String)
        Dim ldayenddate As DateTime, DBTrans As OleDbTransaction

        Dim lFileNames As List(Of String)

        Dim lAcno As String = "0", lItemCode As String = "0", mOrdNo As Integer = 0
        Dim lFreeQty As Double = 0
        Dim lCustOrdNo As String = "", lOrderDate As String = "", lStoreId As String = ""
        Const lSlcd As String = "CL"
        Dim lQty As Integer = 0
        Dim lApolloRefNo As String = "", lPickFrom As String = "", lOrdRemarks As String = ""
        Dim lSrate As String = "", lmrp As String = ""
        Dim mItemString As String = ""
        Dim lpendingcount As Integer = 0
        Dim lOrdType As String = "MEDSMART"
        Dim lOrdStatus As Boolean = False
        Dim lSmanCode As Integer = 0
        lFileNames = New List(Of String)
        TimerAPI.Interval = mInterval

        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_Ord_" & lOrdType & "1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & lOrdType & "2.txt", ex.Message)
            Exit Sub

        End Try

        Try

            If Not (Directory.Exists(MedSmartDir)) Then
                Directory.CreateDirectory(MedSmartDir)
            End If

            lFileNames = DownloadFTPFile_MedSmart(lUrl, lOrdType)

            ' The downloaded list only decides whether the folder is scanned. The loop then reads
            ' every .json file in MedSmartDir, including files left from earlier runs.
            If lFileNames.Count > 0 Then


                Dim lFolder As New DirectoryInfo(MedSmartDir)
                Dim fFileList As FileInfo() = lFolder.GetFiles("*.json")

                For Each sFile As FileInfo In fFileList

                    ' A name such as X_MEDSMART_SO_1.json splits into X, MEDSMART, SO and 1.JSON.
                    ' The extension stays on the last token, so none of the three required tokens
                    ' can be the last part of the name.
                    Dim mSplitFileName = sFile.Name.ToUpper.Split("_")
                    If (mSplitFileName.Contains(mDeveloperID) And mSplitFileName.Contains(lOrdType) And mSplitFileName.Contains("SO")) Then

                        ' The file text is wrapped in brackets, so a file with one object, or with
                        ' comma-separated objects, still parses as an array.
                        mStrResponse = "[" & File.ReadAllText(sFile.FullName) & "]"
                        mJArr = JArray.Parse(mStrResponse)
                        If mJArr.Count > 0 Then
                            Dim rd = gda.ExecuteDataReader("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
                            If rd.HasRows Then
                                rd.Read()
                                ' A missing day-end comes back as 01-01-2000, which is below the
                                ' 2015 floor. In that case today's date is used instead of the day
                                ' after the last day-end.
                                If rd("dt") < "01-Jan-2015" Then
                                    ldayenddate = Format(Now, "dd-MMM-yy")
                                Else
                                    ldayenddate = rd("dt")
                                End If
                            End If
                            rd.Close()
                            For j As Integer = 0 To mJArr.Count - 1 Step 1

                                lOrdStatus = False
                                mItemString = ""
                                lAcno = mJArr(j)("CustCode")

                                lStoreId = mJArr(j)("Store_ID").ToString.ToUpper
                                ' Orders for a different Store_ID are skipped. They are not
                                ' reported and do not trigger archiving.
                                If mDeveloperID.ToUpper <> lStoreId Then
                                    Continue For
                                End If

                                ' The partner sends its own customer code, matched against
                                ' OneMGCode. lAcno is then replaced with the local account code,
                                ' which later goes into the SQL unquoted. An unmatched customer
                                ' skips the order silently.
                                mStrsql = "select * from acm with(nolock) where slcd='CL' and OneMGCode='" & Replace(lAcno, "'", "''") & "'"
                                rd = gda.ExecuteDataReader(mStrsql)
                                If Not rd.HasRows Then
                                    rd.Close()
                                    Continue For
                                End If
                                rd.Read()
                                lAcno = rd("Code").ToString()
                                rd.Close()

                                ' The order number is cut to 20 characters with quotes doubled.
                                ' Every later SQL statement uses this escaped form directly.
                                lCustOrdNo = Replace(StringExt.Truncate(mJArr(j)("OrderNo").ToString, 20), "'", "''")
                                Dim mydate As Date = mJArr(j)("OrderDate")
                                lOrderDate = mydate.ToString(DateFormat)
                                lApolloRefNo = mJArr(j)("ApolloRefNo").ToString.Trim().Replace("'", "''")
                                Dim jOrdDetail As JToken
                                ' An order without OrderDetails becomes an empty array, so
                                ' mItemString stays empty and nothing is saved.
                                jOrdDetail = If(mJArr(j)("OrderDetails"), New JArray)

                                For i As Integer = 0 To jOrdDetail.Count - 1 Step 1

                                    lItemCode = jOrdDetail(i)("Itemcode")
                                    lQty = jOrdDetail(i)("Qty")

                                    ' Item lookup also goes through OneMGCode. An unknown item
                                    ' drops only that line, with no status or log.
                                    mStrsql = "select code,isnull(Srate,0) as [Srate],isnull(Mrp,0) as [Mrp] from item with(nolock) where OneMGCode='" & Replace(lItemCode, "'", "''") & "'"
                                    rd = gda.ExecuteDataReader(mStrsql)
                                    If Not rd.HasRows Then

                                        rd.Close()
                                        Continue For
                                    End If

                                    rd.Read()
                                    lItemCode = rd("Code").ToString()
                                    lSrate = rd("Srate").ToString()
                                    lmrp = rd("Mrp").ToString()
                                    rd.Close()
                                    ' $$$$ marks where the order number goes, because the number
                                    ' is not taken until the transaction opens. lOrdRemarks is
                                    ' never assigned here, so Remarks is written empty.
                                    mItemString = mItemString & ",($$$$,'" & lCustOrdNo & "','" & lOrderDate & "','" & lSlcd & "'," & lAcno & "," & lItemCode & " ," & lQty & "," & lFreeQty & "," & lmrp & "," & lSrate & ",'" & lOrdType & "','N','" & lOrderDate & "','" & Format(Now, "hh:mm tt") & "','" & lOrdRemarks & "')"

                                Next

                                ' The duplicate check runs before the transaction and looks in
                                ' both PorderCount and PorderCountUPD. A hit clears the lines and
                                ' still sets lOrdStatus, so the file is archived as if it had been
                                ' handled.
                                mStrsql = "select ordno from PorderCount with(nolock) where OrdType='" & lOrdType & "' and CustOrdNo='" & lCustOrdNo & "' Union  select ordno from PorderCountUPD with(nolock) where OrdType='" & lOrdType & "' and CustOrdNo='" & lCustOrdNo & "' "
                                rd = gda.ExecuteDataReader(mStrsql)

                                If rd.HasRows Then
                                    rd.Close()
                                    lOrdStatus = True
                                    mItemString = ""
                                End If
                                rd.Close()


                                ''Single save order
                                If mItemString <> "" Then
                                    Try
                                        If db.State = ConnectionState.Closed Then
                                            Connect()
                                        End If

                                        DBTrans = db.BeginTransaction()
                                        ' TABLOCKX keeps the control row locked until commit or
                                        ' rollback, so two imports cannot take the same number. A
                                        ' rollback also undoes the increment.
                                        mOrdNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control with (TabLockx)", DBTrans)

                                        gda.InsertUpdateDeleteRecord("update control set maxordno=" & mOrdNo, DBTrans, 0)

                                        mItemString = mItemString.Replace("$$$$", mOrdNo)
                                        ' Lines go straight into porder without grouping, so an
                                        ' item listed twice in one order gives two porder rows.
                                        Dim istr As String = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Remarks) values " & mItemString.Substring(1)
                                        gda.InsertUpdateDeleteRecord(istr, DBTrans, 0)
                                        ' lPickFrom is always empty here and fills Remarks.
                                        ' ApolloRefNo is stored as AltOrdno.
                                        mStrsql = "insert into pordercount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate,Remarks,AltOrdno)  values(" &
                                           "" & mOrdNo & ",'" & lOrderDate & "'," & lAcno & "," & lSmanCode & ",'N','" & lOrdType & "','" & Format(Now, "hh:mm tt") & "','" & lCustOrdNo & "','" & Format(ldayenddate, "dd-MMM-yy") & "','" & Format(Now, "dd-MMM-yy") & "','" & lPickFrom & "','" & lApolloRefNo & "')"

                                        gda.InsertUpdateDeleteRecord(mStrsql, DBTrans, 0)

                                        ' The total is summed from the porder rows inserted just
                                        ' above, so this update must follow that insert inside the
                                        ' same transaction.
                                        gda.InsertUpdateDeleteRecord("update po set po.amt = isnull((select sum(qty*rate) from porder p where (po.OrdNo = p.Ordno and po.odt = p.odt)),0) from pordercount po where po.OrdNo=" & mOrdNo & " and po.odt='" & lOrderDate & "' and po.Ordtype='" & lOrdType & "'", DBTrans, 0)
                                        DBTrans.Commit()
                                        lOrdStatus = True
                                    Catch ex As Exception
                                        If Not IsDBNull(DBTrans) Then
                                            CreateTextFile("Errlog_Ord_" & lOrdType & "4_Err.txt", mStrsql & vbNewLine & lCustOrdNo & vbNewLine & ex.Message)
                                            ' After Commit or Rollback the transaction's
                                            ' Connection is Nothing. This check stops a second
                                            ' rollback when the failure comes after commit.
                                            If DBTrans IsNot Nothing AndAlso DBTrans.Connection IsNot Nothing Then DBTrans.Rollback()
                                            lOrdStatus = False
                                        End If
                                    End Try
                                End If
                                ' The upload to /ARCHIVE/SO and the delete from the FTPUrl plus
                                ' lUrl folder sit inside the order loop. They run once for each
                                ' order in the file that saved or was a duplicate.
                                If lOrdStatus Then
                                    FTPUPDOWN.UploadFileToFTP(sFile.FullName, "/ARCHIVE/SO", False)
                                    FTPUPDOWN.deletefile(FTPUPDOWN.FTPUrl & lUrl, sFile.Name, False)
                                End If

                            Next
                        End If
                    End If

                Next

            End If
            ' Imported orders still tagged N and not yet confirmed as Y are counted. The run then
            ' pauses 20 seconds while the notice shows for 25.
            lpendingcount = gda.GetRecordsCount("select count(*) from pordercount  with(nolock)  where OrdType = '" & lOrdType & "' and updatestatus <> 'Y' and tag='N'")
            If lpendingcount > 0 Then
                ShowNotify("Total " & lpendingcount & " Order Pending from " & lOrdType, 25000)
                Threading.Thread.Sleep(20000)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_Ord_" & lOrdType & "7.txt", ex.Message)

        Finally
            GC.Collect()
            GC.WaitForFullGCComplete()
            GC.Collect()
            GC.WaitForFullGCComplete()
        End Try

    End Sub

    ''' <summary>
    ''' Collects invoice lines for PROMPT orders that have sale bills and posts them as one JSON
    ''' array. Only after a successful response does it set UpdateStatus to Y on the orders that
    ''' contributed lines.
    ''' </summary>
    Private Sub InvoiceStatusPROMPT(ByVal lUrl As String)
        Dim dt As New DataTable, dT1 As New DataTable
        Dim lVno, lOrdNoList, lQuery As String, lvdt As Date
        Dim lSyncFilter As String = ""
        Dim lOrdno As Integer = 0, lBuyerId As String = "", lCustOrderNo As String = ""
        Dim lJsonStr As String = "", lOrdDate As String = ""
        Dim lSalesOrReturnBill As String
        Dim mOrdType As String = "PROMPT"
        Dim mInvAll As String = ""

        lSalesOrReturnBill = ""
        Dim lInvdate As String = ""
        ' The user id and token are escaped, because they are passed as query-string values
        ' appended to lUrl.
        Dim lSubUrl As String = String.Format("?Username={0}&Userkey={1}", Uri.EscapeDataString(mUserID), Uri.EscapeDataString(mToken))
        TimerAPI.Interval = mInterval
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_PROMPTINV1.txt", "No Internet Connectivity !!! Try later !")
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_PROMPTINV1.txt", ex.Message)
            Exit Sub
        End Try
        Try
            ' With invoice tracking on, only bills whose synctag is at least mSyncTag are sent.
            ' Otherwise only bills with NOP above zero are sent. The filter applies to the
            ' per-order bill query, not to the order list.
            If lInvoiceTracking = True Then
                lSyncFilter = " and s.synctag >=" & mSyncTag & ""
            Else
                lSyncFilter = " and s.NOP > 0  "
            End If

            ' OrdNo is converted to nvarchar to match Salepurchase1.ordno. Orders still marked P,
            ' or whose tag is not Y, are picked again on every run until they are confirmed.
            dt = gda.GetDataTable(" select distinct po.ordno,po.custordno,po.odt from pordercount Po with(nolock)  " &
               " inner join Salepurchase1 s on s.ordno = convert(nvarchar,po.OrdNo)  " &
               " where OrdType = 'PROMPT' and (Po.UpdateStatus ='P' or po.Tag <> 'Y')")

            For Each dRow As DataRow In dt.Rows
                lOrdno = dRow("ordno")
                lCustOrderNo = dRow("custordno")
                lvdt = Convert.ToDateTime(dRow("odt"))
                lOrdDate = lvdt.ToString("yyyy-MM-dd")
                ' The customer's AlterCode becomes BuyerId for every line of the bill. A customer
                ' without one sends an empty BuyerId.
                lQuery = "select s.Vno,s.Vdt,s.Vtyp,s.amt,isnull(a.AlterCode,'') as [AlterCode] from salepurchase1 s with(nolock) inner join Acm a with(nolock) on a.code=s.Acno and a.slcd='CL' where s.OrdNo='" & lOrdno & "' " & lSyncFilter
                dr = gda.ExecuteDataReader(lQuery)
                If dr.HasRows Then

                    While dr.Read()
                        lVno = dr("Vno").ToString()
                        lvdt = dr("Vdt")

                        lInvdate = lvdt.ToString(DateFormat)

                        lSalesOrReturnBill = dr("Vtyp").ToString()
                        lBuyerId = dr("AlterCode").ToString().Trim()

                        ' Style 102 gives yyyy.mm.dd, and replacing the dots gives yyyy-mm-dd.
                        ' Expiry is read as month then year: 0325 becomes 20 + 25 + - + 03 + -01,
                        ' which is 2025-03-01. Lines are matched by vtype, vno and vdt together.
                        lQuery = "select  convert(varchar,s2.vno) as [BillNumber],replace(convert(nvarchar(10),s2.vdt,102),'.','-') as [BillDate], " &
                             " convert(varchar,s2.vno) as [ChallanNumber],replace(convert(nvarchar(10),s2.vdt,102),'.','-') as [ChallanDate], " &
                             " '" & Replace(lBuyerId, "'", "''") & "' as [BuyerId],convert(nvarchar,s2.acno) as [BuyerCode],'' [Reason],s2.Itemc as [BuyerProductCode],i.UPCCode as [UPC], " &
                             " s2.itemc as [SupplierProductCode],i.name as [SupplierProductName],i.pack as [SupplierProductPack], " &
                             " isnull(s2.Mrp,0) as [mrp],s2.Batch1 as [Batch]," &
                             "case when (s2.expiry = '' or s2.expiry is null) then ''" &
                             " else '20'+right(s2.expiry,2) + '-'+left(s2.Expiry,2) + '-01' end  as [Expiry]  ," &
                             "convert(int,s2.Qty) as [Quantity],convert(int,s2.fqty) as [FreeQuantity], " &
                             " convert(decimal(18,2),s2.Ntrate) as [Rate],convert(decimal(18,2),s2.Taxamt) as [Amount], " &
                             " convert(decimal(18,2),s2.Dis) as [Discount],convert(decimal(18,2),s2.Disamt) as [Discount],0 as [AddlScheme], " &
                             " 0 as [AddlSchemeAmount],0 as [AddlDiscount],0 as [AddlDiscountAmount],0 as [DeductableBeforeDiscount], " &
                             " convert(bit,1) as [MRPInclusiveTax],'' as VATApplication,0 as [VAT],0 as [AddlTax],0 as CST, " &
                             " s2.sgst as [SGST],convert(decimal(18,2),s2.SGSTAmt) as [SGSTAmount],s2.cgst  as [CGST],convert(decimal(18,2),s2.CGSTAmt) as [CGSTAmount], " &
                             " s2.igst  as [IGST],convert(decimal(18,2),s2.iGSTAmt) as [IGSTAmount],s2.GSTCess as [Cess],convert(decimal(18,2),s2.GSTCessAmt) as [CessAmount], " &
                             " convert(decimal(18,2),s2.Taxamt) as [TaxableAmount],s2.hsncode as [HSN],0 as [BaseSchemeQuantity],0 as [BaseSchemeFreeQuantity], " &
                             " '' as [PaymentDueDate],'" & Replace(lCustOrderNo, "'", "''") & "' as [OrderNumber], " &
                             " '" & lOrdDate & "' as [OrderDate],i.barcode as [Barcode],'' as [Remarks],i.compname as [CompanyName], " &
                             " Convert(decimal(18,2),(s2.netamt+s2.taxamt)) as [NetInvoiceAmount] " &
                             " from   salepurchase2 s2  with(nolock) left join item i with(nolock) on i.code=s2.itemc " &
                             " where s2.vtype='" & lSalesOrReturnBill & "' and s2.vno=" & lVno & " and s2.Vdt='" & lInvdate & "'"

                        dT1 = gda.GetDataTable(lQuery)

                        If dT1.Rows.Count > 0 Then
                            ' A serialized DataTable is a JSON array. Dropping its outer brackets
                            ' leaves comma-separated objects, which are appended to mInvAll after
                            ' a leading comma.
                            mJsonStr = JsonConvert.SerializeObject(dT1)
                            mJsonStr = mJsonStr.Substring(1, mJsonStr.Length - 2)
                            mInvAll = mInvAll & "," & mJsonStr
                            ' The order number is added once per bill with lines. An order with
                            ' two bills appears twice, which the IN list below ignores.
                            lOrdNoList = lOrdNoList & dRow("ordno").ToString() & ","
                        End If
                        dT1.Dispose()
                    End While
                End If
                dr.Close()
            Next

            dt.Dispose()


            If Not mInvAll = "" Then
                ' If mInvAll is ,{a},{b}, Substring drops the leading comma and the final brace,
                ' giving {a},{b. Adding the brace back with the brackets yields [ {a},{b }].
                mJsonStr = "[ " & mInvAll.Substring(1, mInvAll.Length - 2) & " }]"

                mStrResponse = PostRequest(lUrl & lSubUrl, mJsonStr, "PROMPT")
                If isErrWN Then
                    CreateTextFile("InvStatus_PROMPT.json", mStrResponse & vbNewLine & mJsonStr)
                End If
                mInvAll = ""
                lJsonStr = mJsonStr
                mJsonStr = ""
            End If
            ' On an error status the method exits before marking anything, so the same orders are
            ' picked up and sent again on the next run.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_PROMPTInv_" & mStatusCode.ToString & ".txt", lJsonStr & vbNewLine & mStrResponse)
                Exit Sub
            End If

            If Not lOrdNoList = "" Then
                ' The trailing comma is removed so the list of order numbers is valid inside IN.
                lQuery = "update pordercount set UpdateStatus = 'Y' where OrdType = '" & mOrdType & "' and Ordno in (" & lOrdNoList.Substring(0, Len(lOrdNoList) - 1) & ")"
                gda.InsertUpdateDeleteRecord(lQuery, 0)
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_PROMPTInv3.txt", ex.Message)
        Finally
            dt.Dispose()
        End Try
    End Sub

End Class
