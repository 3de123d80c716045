Imports System.IO

Public Class CSquareWnTests

    ''' <summary>
    ''' lSettings is a values tuple for tpname, storeid, userid, pword, token and authtoken; buyer
    ''' 101 has altercode ALT1, which the C2 orders give as custCode, while the WN orders give code
    ''' 101 as ccode.
    ''' </summary>
    Private Sub SetUpErp(ByVal lPartner As String, ByVal lSettings As String)
        Fresh(lPartner)
        Exec("insert into tpsettings(tpname, storeid, userid, pword, token, authtoken) values " & lSettings & ";
              insert into acm(code, name, slcd, altercode) values (101, 'Chemist One', 'CL', 'ALT1');
              insert into item(code, name, srate, mrp) values (5001, 'Paracetamol', 10.5, 15)")
    End Sub

    Private Function OrderNumbers() As String
        Return String.Join(",", Rows("select custordno || ':' || ordtype || ':' || amt from pordercount order by custordno").AsEnumerable.Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Sub CSquareOrdersAreWrittenOnceAndAcknowledged()
        SetUpErp("C2", "('C2', '', 'B01', '', '', '')")
        GiveOrders("C2.auth", "c2code=B01")
        Dim lOrder As String = "{""c2RefNo"":""C2-1"",""orderDate"":""2026-12-14"",""custCode"":""ALT1"",""itemDetails"":[{""itemCode"":""5001"",""itemQty"":4}]}"
        GiveOrders("C2.json", "[" & lOrder & "]")
        Dim lForm As frmDownload = StartForm()
        RunPass(lForm)
        ' 42.00 is 4 × 10.5, the sale rate of item 5001.
        Assert.Equal("C2-1:CSquare:42.00", OrderNumbers())
        Assert.Equal("C2-1", Scalar("select porderno from porder"))
        Assert.Contains("type=orderDownloadUpdate", Received("C2"))
        Assert.Equal("[]", File.ReadAllText(Path.Combine(PartnerDir, "C2.json")))

        ' The same order again, and one that comes as two valid orders: their lines make one order.
        Dim lSplit As String = "{""c2RefNo"":""C2-2"",""orderDate"":""2026-12-14"",""custCode"":""ALT1"",""itemDetails"":[{""itemCode"":""5001"",""itemQty"":{0}}]}"
        GiveOrders("C2.json", "[" & lOrder & "," & lSplit.Replace("{0}", "1") & "," & lSplit.Replace("{0}", "2") & "]")
        RunPass(lForm)
        Assert.Equal("C2-1:4.00,C2-2:1.00,C2-2:2.00", String.Join(",", Rows("select porderno || ':' || qty from porder order by porderno, qty").AsEnumerable.Select(Function(r) r(0))))
    End Sub

    <Fact>
    Public Sub WnOrdersAreWrittenAndTheResultsPosted()
        ' userid, pword, token and authtoken hold WU, WP, CID and CSEC, the values WN.auth
        ' requires as username, password, client_id and client_secret on the token request.
        SetUpErp("WN", "('WN', '', 'WU', 'WP', 'CID', 'CSEC')")
        GiveOrders("WN.auth", "username=WU" & vbLf & "password=WP" & vbLf & "client_id=CID" & vbLf & "client_secret=CSEC")
        GiveOrders("WN.json", "[{""distributorId"":""D1"",""invoiceNo"":""WN-1"",""invoiceDate"":""2026-12-14"",""ccode"":""101"",""orderLineList"":[{""productId"":""5001"",""qty"":2}]}," &
                              "{""distributorId"":""D1"",""invoiceNo"":""WN-2"",""invoiceDate"":""2026-12-14"",""ccode"":""999"",""orderLineList"":[{""productId"":""5001"",""qty"":1}]}]")
        RunPass(StartForm())
        ' 21.00 is 2 × 10.5; WN-2's customer 999 is not in acm, so it gives no order.
        Assert.Equal("WN-1:WN:21.00", OrderNumbers())
        Dim lResults As String = Received("WN")
        ' WN-1 is reported with distributor invoice number 1, and WN-2 with 0 and a success field
        ' of 1.
        Assert.Contains("""invoiceNo"":""WN-1"",""distributorInvoiceDate"":""2026-12-14T00:00:00"",""distributorInvoiceNo"":""1""}", lResults)
        Assert.Contains("""invoiceNo"":""WN-2"",""distributorInvoiceDate"":""2026-12-14T00:00:00"",""distributorInvoiceNo"":""0"",""success"":1}", lResults)
        Assert.Equal("[]", File.ReadAllText(Path.Combine(PartnerDir, "WN.json")))
    End Sub

    <Fact>
    Public Sub WnInvoiceStatusIsPostedAndTheOrdersMarked()
        SetUpErp("WN", "('WN', '', 'WU', 'WP', 'CID', 'CSEC')")
        ' WN order 5 (tag P) is linked through ordno 5 to sale invoice S1 21, whose line has
        ' expiry 06/28.
        Exec("insert into pordercount(ordno, odt, acno, ordtype, custordno, tag) values (5, '2026-12-10', 101, 'WN', 'WN-7', 'P');
              insert into salepurchase1(vtyp, vdt, vno, acno, ordno, nop) values ('S1', '2026-12-12', 21, 101, '5', 1);
              insert into salepurchase2(vtype, vdt, vno, srlno, acno, itemc, batch1, qty, mrp, ntrate, netamt, expiry) values ('S1', '2026-12-12', 21, 1, 101, 5001, 'BX', 3, 15, 10, 30, '06/28')")
        RunPass(StartForm())
        Dim lStatus As String = Received("WN")
        Assert.Contains("POST /InComing-API/api/orders-status/WU?access_token=", lStatus)
        Assert.Contains("""invno"":""WN-7""", lStatus)
        Assert.Contains("""salesOrdDate"":""2026-12-12"",""distInvNo"":""21""", lStatus)
        ' An expiry of 06/28 must be sent as the first day of June 2028.
        Assert.Contains("""expDate"":""2028-06-01""", lStatus)
        Assert.Equal("Y", Scalar("select updatestatus from pordercount"))
    End Sub

    <Fact>
    Public Sub RefusedTokenUnknownCustomerAndErrorStatusWriteNothing()
        SetUpErp("WN", "('WN', '', 'WU', 'WP', 'CID', 'wrong')")
        GiveOrders("WN.auth", "client_secret=CSEC")
        GiveOrders("WN.json", "[{""distributorId"":""D1"",""invoiceNo"":""WN-1"",""invoiceDate"":""2026-12-14"",""ccode"":""101"",""orderLineList"":[{""productId"":""5001"",""qty"":2}]}]")
        RunPass(StartForm())
        Assert.NotNull(ErrLog("Errlog_WNORD_Info_401.txt"))
        Assert.NotNull(ErrLog("Errlog_Ord_WN3_401.txt"))

        ' C2's user id B02 does not match c2code B01; the test then switches UserType from WN to
        ' C2 in ServerDetail.txt and expects the 401 in an Errlog_Start file.
        Exec("insert into tpsettings(tpname, userid) values ('C2', 'B02')")
        GiveOrders("C2.auth", "c2code=B01")
        GiveOrders("C2.json", "[{""c2RefNo"":""C2-9"",""orderDate"":""2026-12-14"",""custCode"":""NOBODY"",""itemDetails"":[{""itemCode"":""5001"",""itemQty"":1}]}]")
        File.WriteAllText(Path.Combine(Application.StartupPath, "ServerDetail.txt"), File.ReadAllText(Path.Combine(Application.StartupPath, "ServerDetail.txt")).Replace("UserType=WN", "UserType=C2"))
        RunPass(StartForm())
        Assert.Contains("401", File.ReadAllText(Directory.GetFiles(Path.Combine(Application.StartupPath, "ErrLog"), "Errlog_Start*").Single))

        ' With the right user id the order is fetched, but its custCode NOBODY matches no
        ' altercode, so no pordercount row may appear.
        Exec("update tpsettings set userid = 'B01' where tpname = 'C2'")
        RunPass(StartForm())
        Assert.Contains("""c2RefNo"": ""C2-9"",""custCode"": ""NOBODY""", Received("C2"))
        Assert.Equal(0L, CLng(Scalar("select count(*) from pordercount")))
    End Sub

End Class
