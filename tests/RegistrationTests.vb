Imports System.IO

''' <summary>
''' Jobs behind the registration check: with no ModuleName row for them (none is ever made), a pass
''' reaches the check, logs the message, writes and sends nothing, and goes on.
''' </summary>
Public Class RegistrationTests

    ''' <summary>
    ''' Each case gives three things: the UserType list, tpsettings rows in the column order
    ''' (tpname, storeid, userid, token, authtoken, websync), and the ErrLog files expected to hold
    ''' the message. MEDLEY closes every list, so each case also shows that the pass went on past
    ''' the first refused job.
    ''' </summary>
    <Theory>
    <InlineData("SELTEVEL,MEDLEY", "('SELTEVEL', '', '', 'T', 'A', 'http://127.0.0.1/SELTEVEL')", "ErrlogREGISMEDIB.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("ZOMEDS,MEDLEY", "('ZOMEDSOrder', 'D1', '', 'T', 'http://127.0.0.1/ZOMEDS/', ''), ('ZOMEDSOrderStatus', 'D1', '', 'T', 'http://127.0.0.1/ZOMEDS', ''), ('ZOMEDSInvoice', 'D1', '', 'T', 'http://127.0.0.1/ZOMEDS', '')", "ErrlogREGISZOMED.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("RETAILIO,MEDLEY", "('RETAILIO', '', '', 'T', 'http://127.0.0.1/RETAILIO', '')", "ErrlogREGISRETLO.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("OG,MEDLEY", "('OG', '55', '', 'http://127.0.0.1/OG', 'T', '')", "ErrlogREGISOG.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("PHR,MEDLEY", "('PHR', '', 'U', 'http://127.0.0.1/PHR', 'A', '')", "ErrlogPHR.txt,ErrlogREGISPHR.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("PHR,MEDLEY", "('NONE', '', '', '', '', '')", "ErrlogREGISPHR.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("PROMPT,MEDLEY", "('PROMPT', '', 'PU', 'PK', 'A', 'http://127.0.0.1/PROMPT')", "ErrlogREGISPROMPT.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("KEIMD,MEDLEY", "('KEIMD', '', '', 'http://127.0.0.1/KEIMD', 'K', '')", "ErrlogREGISKEI.txt,ErrlogREGISKEIMD.txt,ErrlogREGISMEDLEY.txt")>
    <InlineData("MEDLEY", "('MEDLEY', '', '', 'T', 'http://127.0.0.1/MEDLEY', '')", "ErrlogREGISMEDLEY.txt")>
    Public Sub APassStopsAtTheCheckAndGoesOn(ByVal lUserType As String, ByVal lSettings As String, ByVal lLogs As String)
        Fresh(lUserType)
        ' Customer 101 with an altercode exists so that a job has a customer to work on.
        Exec("insert into tpsettings(tpname, storeid, userid, token, authtoken, websync) values " & lSettings & ";
              insert into acm(code, name, slcd, altercode) values (101, 'Chemist One', 'CL', 'ALT1')")
        RunPass(StartForm())
        For Each lLog As String In lLogs.Split(","c)
            ' Equal, not Contains: each log holds the message and nothing else.
            Assert.Equal("You are not Registered with DorreTra.", ErrLog(lLog))
        Next
        ' Both counts are added, so one zero proves that neither table got a row.
        Assert.Equal(0L, CLng(Scalar("select count(*) from porder")) + CLng(Scalar("select count(*) from pordercount")))
        ' An empty received folder means no job sent anything to the partner.
        Assert.Empty(Directory.GetFiles(Path.Combine(PartnerDir, "received")))
    End Sub

End Class
