''' <summary>
''' Status and invoice uploads: their input is what the ERP already holds for the partner's orders.
''' </summary>
Public Class UploadTests

    ''' <summary>
    ''' This is the vdt of every sale invoice. It appears in posted bodies as "2026-12-12", or as
    ''' "12/12/2026" in the MEDICS GRN.
    ''' </summary>
    Private Const Day As String = "2026-12-12"

    ''' <summary>
    ''' An order of the partner, and the sale invoice the ERP made for it (one line of item 5001).
    ''' </summary>
    Private Sub Invoiced(ByVal lOrdType As String, ByVal lOrdNo As Integer, ByVal lCustOrdNo As String, ByVal lOrderColumns As String, ByVal lOrderValues As String, Optional ByVal lSyncTag As Integer = 0)
        ' The placeholders are {0} ordtype, {1} ordno, {2} custordno, {3} synctag, and {4}/{5}
        ' extra order columns and values. The extras start with a comma so that "" leaves the base
        ' list unchanged. The voucher number is ordno followed by 0, so ordno 8 gives vno 80 and
        ' gstvno GST8. The line total is qty 3 × ntrate 10 = netamt 30 = amt 30.
        Exec(String.Format("insert into pordercount(ordno, odt, acno, ordtype, custordno{4}) values ({1}, '2026-12-10', 101, '{0}', '{2}'{5});
              insert into salepurchase1(vtyp, vdt, vno, acno, ordno, nop, gstvno, sman, amt, synctag) values ('S1', '{6}', {1}0, 101, '{1}', 1, 'GST{1}', 7, 30, {3});
              insert into salepurchase2(vtype, vdt, vno, srlno, acno, itemc, batch, batch1, qty, mrp, ntrate, netamt, hsncode, expiry) values ('S1', '{6}', {1}0, 1, 101, 5001, 'BT', 'BT', 3, 15, 10, 30, '3004', '06/28')",
              lOrdType, lOrdNo, lCustOrdNo, lSyncTag, lOrderColumns, lOrderValues, Day))
    End Sub

    ''' <summary>
    ''' A second sale invoice (number ordno & 1) for the same order.
    ''' </summary>
    Private Sub SecondInvoice(ByVal lOrdNo As Integer)
        ' For ordno 8 this gives vno 81 and GST81, and a line of 4 × 10 = 40.
        Exec(String.Format("insert into salepurchase1(vtyp, vdt, vno, acno, ordno, nop, gstvno, sman, amt, synctag) values ('S1', '{1}', {0}1, 101, '{0}', 1, 'GST{0}1', 7, 40, 0);
              insert into salepurchase2(vtype, vdt, vno, srlno, acno, itemc, batch, batch1, qty, mrp, ntrate, netamt, hsncode, expiry) values ('S1', '{1}', {0}1, 1, 101, 5001, 'BT', 'BT', 4, 15, 10, 40, '3004', '06/28')", lOrdNo, Day))
    End Sub

    ''' <summary>
    ''' The settings column order is (tpname, storeid, userid, pword, token, authtoken, websync,
    ''' branchname, mapby). Item pack '10' reappears as the MEDICS conversionFactor, and master 7 is
    ''' the sman of every invoice.
    ''' </summary>
    Private Sub SetUpErp(ByVal lUserType As String, ByVal lSettings As String)
        Fresh(lUserType)
        Exec("insert into tpsettings(tpname, storeid, userid, pword, token, authtoken, websync, branchname, mapby) values " & lSettings & ";
              insert into acm(code, name, slcd, altercode) values (101, 'Chemist One', 'CL', 'ALT1');
              insert into item(code, name, srate, mrp, pack) values (5001, 'Paracetamol', 10.5, 15, '10');
              insert into master(code, name, slcd) values (7, 'Salesman', 'SM')")
    End Sub

    Private Function Marks() As String
        ' Gives one "custordno:updatestatus" per order, in ordno order, for example "PR-1:Y".
        Return String.Join(",", Rows("select custordno || ':' || updatestatus from pordercount order by ordno").AsEnumerable.Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Sub PromptInvoiceStatusIsPostedAndTheOrderMarked()
        SetUpErp("PROMPT", "('PROMPT', 'DEVP', 'PU', '', 'PK', 'PAUTH', 'http://127.0.0.1/PROMPT', '', 'N')")
        ' The auth file lists the values the partner's server requires. They match the row's
        ' userid PU, token PK, storeid DEVP and authtoken PAUTH.
        GiveOrders("PROMPT.auth", "Username=PU" & vbLf & "Userkey=PK" & vbLf & "X-Developer-Id=DEVP" & vbLf & "X-Developer-Key=PAUTH")
        Invoiced("PROMPT", 8, "PR-1", "", "")
        SecondInvoice(8)
        RunPass(StartForm())
        Dim lBody As String = Received("PROMPT")
        Assert.Contains("POST /PROMPT/api/v2/Sync/Invoices?Username=PU&Userkey=PK", lBody)
        ' Both invoices of order 8 are posted, each exactly once: bill 80 dated 2026-12-12 and
        ' bill 81.
        Assert.Single(Text.RegularExpressions.Regex.Matches(lBody, """BillNumber"":""80"",""BillDate"":""2026-12-12"""))
        Assert.Single(Text.RegularExpressions.Regex.Matches(lBody, """BillNumber"":""81"""))
        ' The expiry '06/28' is sent as the first day of that month: 2028-06-01.
        Assert.Contains("""Expiry"":""2028-06-01""", lBody)
        Assert.Contains("""OrderNumber"":""PR-1""", lBody)
        Assert.Equal("PR-1:Y", Marks())
    End Sub

    <Fact>
    Public Sub KeimdInvoicedCompletedAndDispatchedOrdersAreSentAndMarked()
        SetUpErp("KEIMD", "('KEIMD', '', '', '', 'http://127.0.0.1/KEIMD', 'KAUTH', '', '', 'N')")
        GiveOrders("KEIMD.auth", "key=KAUTH" & vbLf & "Authorization=KAUTH")
        ' These srl values 2 and 3 equal the synctag given to K-2 and K-3 below.
        Exec("insert into billtrackmst(srl, altercode) values (2, 'SO'), (3, 'DO')")
        ' The orders start at different stages: K-1 tagged P, K-2 already Y, K-3 already C.
        Invoiced("KEIMD", 1, "K-1", ", tag", ", 'P'", 1)
        Invoiced("KEIMD", 2, "K-2", ", updatestatus", ", 'Y'", 2)
        Invoiced("KEIMD", 3, "K-3", ", updatestatus", ", 'C'", 3)
        ' K-4 has no invoice yet; K-5's invoice has no lines.
        Exec("insert into pordercount(ordno, odt, acno, ordtype, custordno, tag) values (4, '2026-12-10', 101, 'KEIMD', 'K-4', 'P'), (5, '2026-12-10', 101, 'KEIMD', 'K-5', 'P');
              insert into salepurchase1(vtyp, vdt, vno, acno, ordno, nop, gstvno) values ('S1', '2026-12-12', 50, 101, '5', 1, 'GST5')")
        RunPass(StartForm())
        Dim lBody As String = Received("KEIMD")
        ' Every posted line that starts with "[" must parse as a JSON array.
        For Each lPosted As String In lBody.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("["))
            Newtonsoft.Json.Linq.JArray.Parse(lPosted)
        Next
        Assert.Contains("""order_id"":""K-1"",""id"":"""",""Invoice_No"":""GST1"",""Invoice_date"":""2026-12-12""", lBody)
        Assert.Contains("""UpdateStatus"":""G"",""order_status"":""Invoice is Generated."",""InvoiceItemList"":[{""Invoice_No"":""GST1"",""itemcode"":5001", lBody)
        Assert.Contains("""order_id"":""K-2""", lBody)
        Assert.Contains("""order_status"":""Completed""", lBody)
        Assert.Contains("""order_id"":""K-3""", lBody)
        Assert.Contains("""order_status"":""Delivered""", lBody)
        Assert.Contains("""order_id"":""K-5""", lBody)
        ' Each order moves one step: K-1 P to Y, K-2 Y to C, K-3 C to F. K-4 has no invoice and
        ' stays N. K-5's invoice has no lines, but it is still posted and marked Y.
        Assert.Equal("K-1:Y,K-2:C,K-3:F,K-4:N,K-5:Y", Marks())
    End Sub

    <Fact>
    Public Sub MedicsGetsATokenAndUploadsTheGrn()
        ' The password 'p&w 1' contains "&" and a space. Since the auth file expects it verbatim,
        ' the test shows it reaches the token request unchanged. The scope 'grn' is kept in
        ' branchname.
        SetUpErp("MEDICS", "('MEDICS', '', 'C9', 'p&w 1', 'http://127.0.0.1/MEDICS', '', '', 'grn', 'N')")
        GiveOrders("MEDICS.auth", "scope=grn" & vbLf & "customerId=C9" & vbLf & "password=p&w 1")
        ' The item's pic 'STRIP' is expected as purchaseUOM.
        Exec("insert into modulename(mcaption, mvalue) values ('TRADENAME', 'Cynodex Life'); update item set pic = 'STRIP'")
        ' purvno 40 is expected as grnId.
        Invoiced("MEDICS", 4, "MD-1", ", tag, purvtype, purvno, purvdt", ", 'P', 'S1', 40, '" & Day & "'")
        RunPass(StartForm())
        Dim lBody As String = Received("MEDICS")
        ' authtoken starts empty. After the pass it holds the token that was obtained, and the GRN
        ' URL carries that token.
        Dim lToken As String = Scalar("select authtoken from tpsettings").ToString
        Assert.NotEqual("", lToken)
        Assert.Contains("POST /MEDICS/grn?authToken=" & lToken, lBody)
        ' The invoice date is sent as dd/MM/yyyy, and customerCode comes from the acm altercode
        ' ALT1.
        Assert.Contains("""poNumber"":""MD-1"",""grnId"":40,""invoiceNumber"":""GST4"",""invoiceDate"":""12/12/2026"",""customerCode"":""ALT1""", lBody)
        Assert.Contains("""items"":[{""poLineId"":1,""itemCode"":5001,""itemName"":""Paracetamol"",""purchaseUOM"":""STRIP"",""conversionFactor"":""10""", lBody)
        Assert.Equal("MD-1:Y", Marks())
    End Sub

    <Fact>
    Public Sub MedleyInvoiceStatusIsPostedAndTheOrderMarked()
        SetUpErp("MEDLEY", "('MEDLEY', '', '', '', 'MTOKEN', 'http://127.0.0.1/MEDLEY', '', '', 'N')")
        Invoiced("MEDLEY", 6, "ML-1", ", tag", ", 'P'")
        SecondInvoice(6)
        RunPass(StartForm())
        Dim lBody As String = Received("MEDLEY")
        ' Each of the two invoices adds one ML-1 entry. MedleyId is taken from the token column,
        ' MTOKEN.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(lBody, """MedleyOrderId"" :""ML-1""").Count)
        Assert.Contains("POST /MEDLEY/order/integration/es/order-status/", lBody)
        Assert.Contains("{""MedleyId"" :""MTOKEN"",""ProcessedOrders"": [ {""MedleyOrderId"" :""ML-1"",""items"": [ {""OrderNo"":""6"",""VendorCode"":""101"",""itemcode"":""5001""", lBody)
        ' The hsncode '3004' is sent as a number, not a string.
        Assert.Contains("""hsncode"":3004", lBody)
        Assert.Equal("ML-1:Y", Marks())
    End Sub

    <Fact>
    Public Sub OgDispatchStatementIsPushedAndMarked()
        SetUpErp("OG", "('OG', '55', '', '', 'http://127.0.0.1/OG', 'OGT', '', '', 'N')")
        GiveOrders("OG.auth", "Authorization=Bearer OGT")
        Exec("insert into salepurchase1(vtyp, vdt, vno, acno, gstvno) values ('S1', '" & Day & "', 51, 101, 'GST51');
              insert into dispatchstmt(vtype, vdt, vno, acno, sman, finalised, tagdt, tagno) values
                ('S1', '" & Day & "', 51, 101, 7, 'Y', '2026-12-13', 'T1'), ('S1', '" & Day & "', 52, 101, 7, 'N', '2026-12-13', 'T2')")
        RunPass(StartForm())
        ' Only finalised row 51 is sent. StockistID 55 comes from storeid, and Invoice_no comes
        ' from the salepurchase1 voucher 51.
        Assert.Contains("[{""StockistID"":55,""Delivery_doc_no"":""T1"",""ErpchemistID"":101,""Package_count"":""1"",""DeliveryStatus"":""Not Delivered"",""ErpsalesmanID"":7,""Delivery_date"":""2026-12-13"",""Invoice_no"":""GST51""}]", Received("OG"))
        ' coalesce makes row 52's null syncmark show as empty: only the sent row is marked O.
        Assert.Equal("51:O,52:", String.Join(",", Rows("select vno || ':' || coalesce(syncmark, '') from dispatchstmt order by vno").AsEnumerable.Select(Function(r) r(0))))
    End Sub

    <Fact>
    Public Sub ErrorStatusesLeaveTheOrdersUnmarkedAndARefusedTokenUploadsNothing()
        ' All four partners run in one pass. Three are refused through their auth files below, and
        ' MEDLEY's URL points to NOWHERE, which is expected to answer 404.
        SetUpErp("PROMPT,KEIMD,MEDICS,MEDLEY", "('PROMPT', 'DEVP', 'PU', '', 'PK', 'PAUTH', 'http://127.0.0.1/PROMPT', '', 'N'),
              ('KEIMD', '', '', '', 'http://127.0.0.1/KEIMD', 'KAUTH', '', '', 'N'), ('MEDICS', '', 'C9', 'pw', 'http://127.0.0.1/MEDICS', '', '', 'grn', 'N'),
              ('MEDLEY', '', '', '', 'MTOKEN', 'http://127.0.0.1/NOWHERE', '', '', 'N')")
        GiveOrders("PROMPT.auth", "Userkey=other")
        GiveOrders("KEIMD.auth", "Authorization=other")
        GiveOrders("MEDICS.auth", "password=other")
        Invoiced("PROMPT", 1, "PR-1", "", "")
        Invoiced("KEIMD", 2, "K-1", ", tag", ", 'P'")
        Invoiced("MEDICS", 3, "MD-1", ", tag, purvtype, purvno, purvdt", ", 'P', 'S1', 30, '" & Day & "'")
        Invoiced("MEDLEY", 4, "ML-1", ", tag, remarks", ", 'P', ''")
        RunPass(StartForm())
        Assert.Equal("PR-1:N,K-1:N,MD-1:N,ML-1:N", Marks())
        ' The log names carry the HTTP status of each failure.
        Assert.NotNull(ErrLog("Errlog_PROMPTInv_401.txt"))
        Assert.NotNull(ErrLog("Errlog_KEIMDStatus_401.txt"))
        Assert.NotNull(ErrLog("Errlog_Medic_Token_401.txt"))
        Assert.NotNull(ErrLog("InvStatus_MEDLEY404.txt"))
        ' When the MEDICS token is refused, no GRN is posted.
        Assert.Equal("", Received("MEDICS"))
    End Sub

    <Fact>
    Public Sub APartnerThatDoesNotAnswerIsLoggedWithTheConnectionError()
        ' Port 9 is used so the connection is expected to be refused, and each failure is logged
        ' with the exception text.
        SetUpErp("MEDLEY,MEDICS", "('MEDLEY', '', '', '', 'MTOKEN', 'http://127.0.0.1:9/MEDLEY', '', '', 'N'), ('MEDICS', '', 'C9', 'pw', 'http://127.0.0.1:9/MEDICS', '', '', 'grn', 'N')")
        Invoiced("MEDLEY", 6, "ML-1", ", tag", ", 'P'")
        RunPass(StartForm())
        Assert.Contains("WebException", ErrLog("Errlog_Medic_Token.txt"))
        Assert.Contains("refused", ErrLog("InvStatus_MEDLEYLast.txt"))
        Assert.Equal("ML-1:N", Marks())
    End Sub

End Class
