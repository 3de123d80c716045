Imports System.IO
Public Class AiocdTests

    Private Const Header As String = "BuyerCode|OrderNo|OrderBy|ProductCode|OrderDate|Quantity|FreeQuantity|BatchId|Remarks" & vbLf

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
        Dim lBatch1 As String = "101|ORD-1|7|5001|2026-12-14|10|1|B1|first" & vbLf & "101|ORD-1|7|5002|2026-12-14|2|0|B1|first" & vbLf & "101|ORD-2|7|5002|2026-12-14|3|0|B1|second" & vbLf
        GiveOrders("AIOCD.txt", Header & lBatch1)
        Dim lForm As frmDownload = StartForm()
        RunPass(lForm)

        Dim lOrders As DataTable = Rows("select custordno, ordno, sman, amt from pordercount order by custordno")
        Assert.Equal(2, lOrders.Rows.Count)
        Assert.Equal("ORD-1", lOrders.Rows(0)("custordno"))
        Assert.Equal(185D, CDec(lOrders.Rows(0)("amt")))
        Assert.Equal(7, CInt(lOrders.Rows(0)("sman")))
        Assert.Equal("ORD-2", lOrders.Rows(1)("custordno"))
        Assert.Equal(3L, CLng(Scalar("select count(*) from porder")))
        Assert.Equal(2, CInt(Scalar("select maxordno from control")))
        Assert.Equal(Header.Trim, File.ReadAllText(Path.Combine(PartnerDir, "AIOCD.txt")).Trim)

        ' The same batch again, and a third order of the same buyer: only that one is new.
        GiveOrders("AIOCD.txt", Header & lBatch1 & "101|ORD-3|7|5001|2026-12-15|1|0|B2|third" & vbLf)
        RunPass(lForm)
        Assert.Equal("ORD-1,ORD-2,ORD-3", String.Join(",", Rows("select custordno from pordercount order by custordno").AsEnumerable.Select(Function(r) r(0))))
        Assert.Equal(4L, CLng(Scalar("select count(*) from porder")))
    End Sub

End Class
