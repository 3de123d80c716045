Imports System.IO

''' <summary>
''' Every test here rebuilds the database, the FTP root and ErrLog through Fresh before it starts
''' the form and runs one pass. Each test then checks the ERP tables and the FTP root together.
''' </summary>
Public Class FtpTests

    ''' <summary>
    ''' One order in JSON. Its CustCode and Itemcode equal the onemgcode values SetUpMedSmart gives
    ''' customer 101 and item 5001, so the order can be mapped. The archive check compares the
    ''' archived file's text with this exact string.
    ''' </summary>
    Private Const Order As String = "{""CustCode"":""1MG-C1"",""Store_ID"":""ST1"",""OrderNo"":""MS-1"",""OrderDate"":""2026-12-14"",""ApolloRefNo"":""AP1"",""OrderDetails"":[{""Itemcode"":""1MG-I1"",""Qty"":2}]}"

    ''' <summary>
    ''' The password is a parameter so the wrong-password test can reuse this setup. Only "ftppass"
    ''' leads to a written order in these tests.
    ''' </summary>
    Private Sub SetUpMedSmart(ByVal lPassword As String)
        Fresh("MEDSMART")
        ' For this row, token holds the FTP address and pword the password. The storeid 'ST1'
        ' matches the ST1_ prefix of the order file's name.
        Exec("insert into tpsettings(tpname, token, storeid, userid, pword) values ('MEDSMART', 'ftp://127.0.0.1', 'ST1', 'ftpuser', '" & lPassword & "');
              insert into acm(code, name, slcd, onemgcode) values (101, 'Chemist One', 'CL', '1MG-C1');
              insert into item(code, name, srate, mrp, onemgcode) values (5001, 'Paracetamol', 10.5, 15, '1MG-I1')")
        ' Both SO and ARCHIVE/SO are created here. The success test expects the order file to
        ' leave SO and appear in ARCHIVE/SO.
        Directory.CreateDirectory(Path.Combine(FtpDir, "SO"))
        Directory.CreateDirectory(Path.Combine(FtpDir, "ARCHIVE", "SO"))
        File.WriteAllText(Path.Combine(FtpDir, "SO", "ST1_MEDSMART_SO_1.json"), Order)
        Dim lLocal As String = Path.Combine(Application.StartupPath, "ErrLog\MedSmartJson")
        If Directory.Exists(lLocal) Then Directory.Delete(lLocal, True)
    End Sub

    <Fact>
    Public Sub MedSmartOrderIsWrittenAndItsFileArchived()
        SetUpMedSmart("ftppass")
        RunPass(StartForm())
        ' The amount is Qty × srate = 2 × 10.5 = 21.00. The order's OrderNo goes to custordno and
        ' its ApolloRefNo to altordno.
        Assert.Equal("MS-1:AP1:21.00", Scalar("select custordno || ':' || altordno || ':' || amt from pordercount where ordtype = 'MEDSMART'"))
        Assert.Equal("5001:2.00", Scalar("select itemc || ':' || qty from porder"))
        ' Together with the next assertion, this shows the file was moved and not copied: it is
        ' gone from SO, and its text is unchanged in the archive.
        Assert.False(File.Exists(Path.Combine(FtpDir, "SO", "ST1_MEDSMART_SO_1.json")))
        Assert.Equal(Order, File.ReadAllText(Path.Combine(FtpDir, "ARCHIVE", "SO", "ST1_MEDSMART_SO_1.json")))
    End Sub

    <Fact>
    Public Sub OrderFoldersOfThisBranchAreDownloadedAndEmptied()
        Dim lLocal As String = Path.Combine(Path.GetTempPath(), "weldatix-ftp-orders")
        If Directory.Exists(lLocal) Then Directory.Delete(lLocal, True)
        Directory.CreateDirectory(lLocal)
        Fresh("FTP", "FilePath=" & lLocal, "GarrolinCode=G1")
        ' The esplcode '123' is read as "000123" (see StartTests), with branch B01. So
        ' ORD_000123_RB01 belongs to this branch, and ORD_000123_RB02 does not.
        Exec("update control set esplcode = '123', branchcode = 'B01'; insert into modulename(mcaption, mvalue) values ('STNDUPLOADDOWNLOAD', 'Y')")
        For Each lFolder As String In {"ORD_000123_RB01", "ORD_000123_RB02"}
            Directory.CreateDirectory(Path.Combine(FtpDir, lFolder))
            File.WriteAllText(Path.Combine(FtpDir, lFolder, "order1.txt"), "order of " & lFolder)
        Next
        ' A file whose download fails (its local copy can't be written) stays on the server.
        File.WriteAllText(Path.Combine(FtpDir, "ORD_000123_RB01", "order2.txt"), "second order")
        ' A directory sits where order2.txt would be written locally, so writing that local copy
        ' fails.
        Directory.CreateDirectory(Path.Combine(lLocal, "ORD_000123_RB01", "order2.txt"))
        RunPass(StartForm())
        Assert.Equal("order of ORD_000123_RB01", File.ReadAllText(Path.Combine(lLocal, "ORD_000123_RB01", "order1.txt")))
        Assert.False(File.Exists(Path.Combine(FtpDir, "ORD_000123_RB01", "order1.txt")))
        ' Only files whose download succeeded are removed from the server.
        Assert.True(File.Exists(Path.Combine(FtpDir, "ORD_000123_RB01", "order2.txt")))
        Assert.True(File.Exists(Path.Combine(FtpDir, "ORD_000123_RB02", "order1.txt")))
        ' The other branch's folder is neither downloaded nor emptied.
        Assert.False(Directory.Exists(Path.Combine(lLocal, "ORD_000123_RB02")))
        ' Each downloaded file is also kept as a copy under ErrLog/OrdDetails, in its order
        ' folder.
        Assert.True(File.Exists(Path.Combine(Application.StartupPath, "ErrLog", "OrdDetails", "ORD_000123_RB01", "order1.txt")))
    End Sub

    <Fact>
    Public Sub WrongFtpPasswordIsLoggedAndWritesNothing()
        SetUpMedSmart("wrong")
        RunPass(StartForm())
        ' A refused login leaves a log named after the partner, no order rows, and the order file
        ' still in SO.
        Assert.NotNull(ErrLog("FTPOrderDownMEDSMART.txt"))
        Assert.Equal(0L, CLng(Scalar("select count(*) from pordercount")))
        Assert.True(File.Exists(Path.Combine(FtpDir, "SO", "ST1_MEDSMART_SO_1.json")))
    End Sub

End Class
