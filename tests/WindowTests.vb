Imports System.IO

''' <summary>
''' Drives the setup panels, the tray icon and the sync type through the form's private handlers,
''' called by reflection through Click.
''' </summary>
Public Class WindowTests

    <Fact>
    Public Sub ZomedsPanelSavesItsThreeRows()
        Fresh("ZOMEDS")
        Dim lForm As frmDownload = StartForm()
        Assert.True(lForm.Gb_ZOMEDS.Visible)
        ' Distributor D1 is shared by all three rows. Each row gets its own URL and token pair.
        lForm.txt_DistIDZO.Text = "D1" : lForm.txt_OrdUrlZO.Text = "http://o/" : lForm.txt_OrdTokenZO.Text = "to"
        lForm.txt_OrdStatusUrlZO.Text = "http://s/" : lForm.txt_OrdStatusTokenZO.Text = "ts"
        lForm.txt_InvoiceUrlZO.Text = "http://i/" : lForm.txt_InvoiceTokenZO.Text = "ti"
        Click(lForm, "btn_SaveSettings_Click")
        Assert.Equal("ZOMEDSInvoice:D1:ti:http://i/,ZOMEDSOrder:D1:to:http://o/,ZOMEDSOrderStatus:D1:ts:http://s/",
                     String.Join(",", Rows("select tpname || ':' || storeid || ':' || token || ':' || authtoken from tpsettings order by tpname").AsEnumerable.Select(Function(r) r(0))))
        ' Saving the last missing partner's settings starts the timer.
        Assert.True(lForm.TimerAPI.Enabled)
    End Sub

    <Fact>
    Public Sub CSquarePanelSavesTheBranchCode()
        Fresh("C2")
        Dim lForm As frmDownload = StartForm()
        Assert.True(lForm.GB_Csquare.Visible)
        lForm.txtC2BranchCode.Text = "B01"
        Click(lForm, "btn_SaveSettings_Click")
        ' The C2 branch code is saved in userid.
        Assert.Equal("C2:B01", Scalar("select tpname || ':' || userid from tpsettings"))
    End Sub

    <Fact>
    Public Sub MedicsPanelSavesItsRow()
        Fresh("MEDICS")
        Dim lForm As frmDownload = StartForm()
        Assert.True(lForm.GB_Medics.Visible)
        lForm.txtBaseUrl_Medics.Text = "http://127.0.0.1/MEDICS" : lForm.txtScope_Medics.Text = "grn"
        lForm.txtCustId_Medics.Text = "C9" : lForm.txtPassword_Medics.Text = "pw"
        Click(lForm, "btn_SaveSettings_Click")
        ' URL goes in token, scope in branchname, customer id in userid and password in pword, and
        ' mapby defaults to N. The panel is hidden after saving.
        Assert.Equal("MEDICS:http://127.0.0.1/MEDICS:grn:C9:pw:N", Scalar("select tpname || ':' || token || ':' || branchname || ':' || userid || ':' || pword || ':' || mapby from tpsettings"))
        Assert.False(lForm.GB_Medics.Visible)
    End Sub

    <Fact>
    Public Sub ATrayDoubleClickBringsTheWindowBack()
        Fresh("AIOCD")
        Exec("insert into tpsettings(tpname, storeid, userid, pword) values ('AIOCD', 'D', 'U', 'P')")
        Dim lForm As frmDownload = StartForm()
        ' The window is hidden first so that the test can see it brought back.
        lForm.Hide()
        Click(lForm, "NotifyIconAPI_DoubleClick")
        ' The window manager reports the restore as a resize.
        Click(lForm, "frmDownload_Resize")
        Assert.True(lForm.Visible)
    End Sub

    <Fact>
    Public Sub ManualSyncIsSavedLoadedAtStartAndOnlyTheDownloadButtonRunsAPass()
        Fresh("AIOCD")
        Exec("insert into tpsettings(tpname, storeid, userid, pword) values ('AIOCD', 'D', 'U', 'P');
              insert into acm(code, name, slcd) values (101, 'Chemist', 'CL'); insert into item(code, name) values (5001, 'Tab')")
        Dim lForm As frmDownload = StartForm()
        Click(lForm, "btn_Settings_Click")
        Assert.True(lForm.gbSyncType.Visible)
        lForm.rdManualSync.Checked = True
        Click(lForm, "btn_SaveSettings_Click")
        ' Manual sync is saved as the OrdSyncType row with the value Y.
        Assert.Equal("Y", Scalar("select mvalue from modulename where mcaption = 'OrdSyncType'"))

        GiveOrders("AIOCD.txt", "BuyerCode|OrderNo|OrderBy|ProductCode|OrderDate|Quantity|FreeQuantity|BatchId|Remarks" & vbLf & "101|M-1|0|5001|2026-12-14|1|0|B1|" & vbLf)
        ' A new form starts so the saved sync type is read at start. StartForm stops the timer of
        ' the previous form.
        lForm = StartForm()
        Assert.True(lForm.rdManualSync.Checked)
        RunPass(lForm)
        ' A pass like the timer's writes no order while manual sync is set.
        Assert.Equal(0L, CLng(Scalar("select count(*) from pordercount")))

        ' The button starts the worker asynchronously, so events are pumped until it finishes and
        ' the order from AIOCD.txt has been written.
        Click(lForm, "btnDownload_Click")
        While lForm.BackgroundWorker1.IsBusy
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        End While
        Assert.Equal("M-1", Scalar("select custordno from pordercount"))
    End Sub

End Class
