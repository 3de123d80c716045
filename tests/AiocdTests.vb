Imports System.IO
Public Class AiocdTests

    Private Const Header As String = "BuyerCode|OrderNo|OrderBy|ProductCode|OrderDate|Quantity|FreeQuantity|BatchId|Remarks" & vbLf
    ''' <summary>
    ''' Three lines of batch B1 for buyer 101: ORD-1 has two lines (items 5001 and 5002), ORD-2 has
    ''' one.
    ''' </summary>
    Private Const Batch1 As String = "101|ORD-1|7|5001|2026-12-14|10|1|B1|first" & vbLf & "101|ORD-1|7|5002|2026-12-14|2|0|B1|first" & vbLf & "101|ORD-2|7|5002|2026-12-14|3|0|B1|second" & vbLf

    Private Sub SetUpErp(Optional ByVal lAccess As String = "N")
        Fresh("AIOCD", "Access=" & lAccess)
        Exec("insert into tpsettings(tpname, storeid, userid, pword) values ('AIOCD', 'DEV1', 'U1', 'P1');
              insert into acm(code, name, slcd) values (101, 'Chemist One', 'CL');
              insert into item(code, name, srate, mrp) values (5001, 'Paracetamol', 10.5, 15), (5002, 'Syrup', 40, 55);
              insert into master(code, name, slcd) values (7, 'Salesman', 'SM')")
        GiveOrders("AIOCD.auth", "DeveloperID=DEV1" & vbLf & "UserID=U1" & vbLf & "Password=P1")
    End Sub

    <Fact>
    Public Sub OrdersOfOneBuyerAreWrittenOncePerOrderAndTheBatchIsConfirmed()
        SetUpErp()
        GiveOrders("AIOCD.txt", Header & Batch1)
        Dim lForm As frmDownload = StartForm()
        RunPass(lForm)

        Dim lOrders As DataTable = Rows("select custordno, ordno, sman, amt from pordercount order by custordno")
        Assert.Equal(2, lOrders.Rows.Count)
        Assert.Equal("ORD-1", lOrders.Rows(0)("custordno"))
        ' 185 is 10 × 10.5 for item 5001 plus 2 × 40 for item 5002 at their sale rates; ORD-1's
        ' free quantity of 1 adds nothing.
        Assert.Equal(185D, CDec(lOrders.Rows(0)("amt")))
        Assert.Equal(7, CInt(lOrders.Rows(0)("sman")))
        Assert.Equal("ORD-2", lOrders.Rows(1)("custordno"))
        Assert.Equal(3L, CLng(Scalar("select count(*) from porder")))
        Assert.Equal(2, CInt(Scalar("select maxordno from control")))
        Assert.Equal(Header.Trim, File.ReadAllText(Path.Combine(PartnerDir, "AIOCD.txt")).Trim)

        ' The same batch again, and a third order of the same buyer: only that one is new.
        GiveOrders("AIOCD.txt", Header & Batch1 & "101|ORD-3|7|5001|2026-12-15|1|0|B2|third" & vbLf)
        ' ORD-1 and ORD-2 arrive again; the pass must skip them and add only ORD-3's one line,
        ' giving four porder rows.
        RunPass(lForm)
        Assert.Equal("ORD-1,ORD-2,ORD-3", String.Join(",", Rows("select custordno from pordercount order by custordno").AsEnumerable.Select(Function(r) r(0))))
        Assert.Equal(4L, CLng(Scalar("select count(*) from porder")))
    End Sub

    <Fact>
    Public Sub InvoicesOfTheLastDaysAreUploadedOnceAndRecorded()
        SetUpErp()
        Dim lVdt As String = Now.AddDays(-1).ToString("yyyy-MM-dd")
        ' Order 1 of another account and partner does not belong to the invoice.
        Exec("insert into pordercount(ordno, odt, acno, ordtype, custordno) values (1, '2026-12-10', 101, 'AIOCD', 'ORD-1'), (1, '2026-12-11', 102, 'C2', 'C2-1');
              insert into salepurchase1(vtyp, vdt, vno, acno, amt, ordno) values ('S1', '" & lVdt & "', 11, 101, 120, '1'), ('P1', '" & lVdt & "', 12, 101, 50, '');
              insert into salepurchase2(vtype, vdt, vno, srlno, acno, itemc, batch, qty, mrp, ntrate, netamt) values
                ('S1', '" & lVdt & "', 11, 1, 101, 5001, 'BT1', 4, 15, 10, 40), ('S1', '" & lVdt & "', 11, 2, 101, 5002, 'BT2', 2, 55, 40, 80)")
        Dim lForm As frmDownload = StartForm()
        RunPass(lForm)

        Dim lUpload As String = Received("AIOCD")
        Assert.Contains("POST /api/SmartUploads/Invoices?DeveloperID=DEV1&UserID=U1&Password=P1", lUpload)
        ' Exactly one line for item 5001 of voucher 11 must carry MRP 15.00, batch BT1, quantity
        ' 4, free 0, rate 10.00 and net 40.00.
        Assert.Single(Text.RegularExpressions.Regex.Matches(lUpload, "(?m)^101\|[^|]+\|\|11\|\|5001\|\|\|15.00\|BT1\|[^|]*\|4\|0\|10.00\|40.00\|"))
        Assert.Matches("(?m)^101\|[^|]+\|\|11\|\|5002\|", lUpload)
        Assert.Contains("|ORD-1|10-Dec-2026|", lUpload)
        ' Purchase voucher 12 must not be uploaded.
        Assert.DoesNotContain("|12|", lUpload)
        Assert.Equal("S1:11", Scalar("select vtype || ':' || vno from invoiceexportedaiocd"))

        RunPass(lForm)
        Assert.Equal(lUpload, Received("AIOCD"))
    End Sub

    <Fact>
    Public Sub AccessModeWritesTheOrderLines()
        SetUpErp("Y")
        File.AppendAllText(Path.Combine(Application.StartupPath, "ServerDetail.txt"), "Database=C:\\Erp\\weldatix.mdb" & vbLf)
        GiveOrders("AIOCD.txt", Header & Batch1)
        Dim lForm As frmDownload = StartForm()
        RunPass(lForm)
        ' Each value is ordno:porderno:itemc:qty; both lines of ORD-1 share order number 1.
        Assert.Equal("1:ORD-1:5001:10.00,1:ORD-1:5002:2.00,2:ORD-2:5002:3.00",
                     String.Join(",", Rows("select ordno || ':' || porderno || ':' || itemc || ':' || qty from porder order by ordno, itemc").AsEnumerable.Select(Function(r) r(0))))
        Assert.Equal(Header.Trim, File.ReadAllText(Path.Combine(PartnerDir, "AIOCD.txt")).Trim)

        ' An order that can't be written (its item has no sale rate) keeps its batch unconfirmed.
        Exec("insert into item(code, name, srate) values (5003, 'No rate', null)")
        GiveOrders("AIOCD.txt", Header & "101|ORD-3|7|5003|2026-12-15|1|0|B2|third" & vbLf)
        RunPass(lForm)
        ' ORD-3 is still in the file, so no ConfirmDownload named B2.
        Assert.Contains("|ORD-3|", File.ReadAllText(Path.Combine(PartnerDir, "AIOCD.txt")))
    End Sub

    <Fact>
    Public Sub RefusedCredentialsAndUnknownBuyersOrItemsWriteNothing()
        SetUpErp()
        Exec("update tpsettings set pword = 'wrong'")
        GiveOrders("AIOCD.txt", Header & Batch1)
        Dim lForm As frmDownload = StartForm()
        RunPass(lForm)
        Assert.Contains("unauthorized", ErrLog("Errlog_AIOCD_401.txt"))
        Assert.Equal(0L, CLng(Scalar("select count(*) from porder")))

        Exec("update tpsettings set pword = 'P1'")
        ' Buyer 999 is not in acm and item 9999 is not in item, so neither line of batch B3 may
        ' become an order.
        GiveOrders("AIOCD.txt", Header & "999|ORD-9|7|5001|2026-12-14|1|0|B3|unknown buyer" & vbLf & "101|ORD-8|7|9999|2026-12-14|1|0|B3|unknown item" & vbLf)
        RunPass(StartForm())
        Assert.Equal(0L, CLng(Scalar("select count(*) from porder")))
        Assert.Equal(0L, CLng(Scalar("select count(*) from pordercount")))
    End Sub

End Class
