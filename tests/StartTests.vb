''' <summary>
''' Start-up tests: the form reads the ERP's control settings, then either goes to the tray with the
''' timer on or stops at the setup panel of a partner that has no tpsettings row.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartReadsTheErpSettingsAndGoesToTheTrayWhenEveryPartnerIsSetUp()
        Fresh("AIOCD")
        ' '123' becomes "000123" and 'b02' becomes "B02".
        Exec("update control set esplcode = '123', branchcode = 'b02'; insert into tpsettings(tpname, storeid, userid, pword) values ('AIOCD', 'D', 'U', 'P')")
        Dim lForm As frmDownload = StartForm()
        Assert.Equal("000123", Module1.gEsplCode)
        Assert.Equal("B02", Module1.gBranchCode)
        Assert.True(lForm.TimerAPI.Enabled)
        Assert.Equal("Connected", lForm.Label2.Text)
        Assert.Equal("", ErrLogNames())
    End Sub

    <Fact>
    Public Sub StartShowsTheSetupPanelOfTheFirstPartnerWithoutSettings()
        Fresh("AIOCD,C2")
        ' C2 gets no row, so its panel is shown and the timer stays off.
        Exec("insert into tpsettings(tpname, storeid, userid, pword) values ('AIOCD', 'D', 'U', 'P')")
        Dim lForm As frmDownload = StartForm()
        Assert.True(lForm.GB_Csquare.Visible)
        Assert.False(lForm.TimerAPI.Enabled)
    End Sub

End Class
