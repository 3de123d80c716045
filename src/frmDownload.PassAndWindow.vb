' Runs the periodic order and invoice synchronisation for each configured trading platform on a
' background worker, and handles the form's tray behaviour. A timer tick or the Download button
' starts BackgroundWorker1. DoWork stops the timer and may pull FTP orders first. Then, for each
' comma-separated name in gUserType, it reads that platform's tpsettings rows into shared form
' fields, checks the required values and calls the platform's import, status and invoice routines
' in a fixed order. RunWorkerCompleted restarts the timer only after an automatic pass with no
' error. The Activated, Resize and tray double-click handlers share mUpdateSettings to decide
' whether the window stays shown or hides to the tray.
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs one full pass over every platform named in gUserType; it is started either by
    ''' TimerAPI_Tick or by btnDownload_Click, never while a pass is still running.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' The timer is stopped for the whole pass so ticks cannot pile up; RunWorkerCompleted is
        ' what turns it back on.
        TimerAPI.Enabled = False
        btnDownload.Enabled = True
        btnMinimize.Enabled = True
        btnClose.Enabled = True
        Dim mIsWNPHR As Boolean = False
        ' Names are split on commas but not trimmed, so "AIOCD, PHR" yields " PHR", which matches
        ' no exact platform name below.
        Dim tpData() = gUserType.Split(",")
        DeleteOldLogFiles()
        ' FTP orders are fetched once, before the loop, and only when all four conditions hold;
        ' the FTP test is a case-insensitive substring match on the whole list.
        If gGarrolinCode <> "" And gStndUpDown = True And gUserType.ToUpper().Contains("FTP") = True And gFilePath <> "" Then
            DownloadFtpOrder()
        End If
        For Each tpName As String In tpData
            ' A platform is skipped when a manual sync is set without a manual download, and FTP
            ' is always skipped here because it was handled above. For example, with gUserType
            ' "AIOCD,FTP" only AIOCD reaches the Else branch.
            If (mManualSync = True And mManualDownload = False) Or (tpName.ToUpper = "FTP") Then
            Else
                ' After this line mManualSync is False for the rest of the pass, so every
                ' "mManualSync = False" test below holds. mUrl, mStkID and the credentials that
                ' the checks below test are cleared here. The other settings keep the previous
                ' platform's values when tpsettings has no row for this one.
                mManualSync = False
                mUrl = ""
                mStkID = ""
                mDeveloperID = ""
                mUserID = ""
                mPassword = ""

                Try
                    ' ZOMEDS and SELTEVEL match TPName with LIKE, so several rows can be read, for
                    ' example ZOMEDSOrder, ZOMEDSOrderStatus and ZOMEDSInvoice. Every other
                    ' platform needs an exact TPName. Single quotes are doubled before the name is
                    ' put into the SQL.
                    If tpName.ToUpper() = "ZOMEDS" Then
                        ' SQL Server LIKE matching, for example TPName "ZOMEDSInvoice" against
                        ' '%ZOMEDS%', lets one query return every ZOMEDS row.
                        dr = gda.ExecuteDataReader("select * from tpsettings where TPName like '%" + tpName.Replace("'", "''") + "%'")
                    ElseIf tpName.ToUpper() = "SELTEVEL" Then
                        dr = gda.ExecuteDataReader("select * from tpsettings where TPName like '%" + tpName.Replace("'", "''") + "%'")
                    Else
                        dr = gda.ExecuteDataReader("select * from tpsettings where TPName='" + tpName.Replace("'", "''") + "'")
                    End If
                    If dr.HasRows Then
                        ' Each row overwrites the shared fields, so with several matching rows the
                        ' common fields keep the values of the last row read.
                        While dr.Read()
                            mDeveloperID = dr("StoreId").ToString()
                            mUserID = dr("UserId").ToString()
                            mPassword = dr("Pword").ToString()
                            mToken = dr("Token").ToString()
                            ' mUrl and mToken both start from the Token column; some platform
                            ' branches below then set them differently.
                            mUrl = dr("Token").ToString()
                            mAuth = dr("AuthToken").ToString()
                            mAdminDbName = dr("AdminDbName").ToString()
                            ' A null StockLessPer becomes the string "0" rather than an empty
                            ' value.
                            mStockLessPer = IIf(IsDBNull(dr("StockLessPer")), "0", dr("StockLessPer").ToString())
                            If tpName.ToUpper() = "WN" Then
                                ' Each platform's isErr flag is True only when MapBy, trimmed and
                                ' upper-cased, equals "Y"; any other value, including blank, gives
                                ' False.
                                isErrWN = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            ElseIf tpName.ToUpper = "RETAILIO" Then
                                mUrlRetailio = dr("AuthToken").ToString()
                                isErrRetailio = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            ElseIf tpName.ToUpper() = "ZOMEDS" Then
                                ' Each ZOMEDS row fills only the URL field whose TPname matches
                                ' exactly, so the three URLs can come from three different rows.
                                If dr("TPname") = "ZOMEDSOrder" Then
                                    mUrlZomedsOrd = dr("AuthToken").ToString()
                                End If
                                If dr("TPname") = "ZOMEDSOrderStatus" Then
                                    mUrlZomedsOrdStatus = dr("AuthToken").ToString()
                                End If
                                If dr("TPname") = "ZOMEDSInvoice" Then
                                    mUrlZomedInvoice = dr("AuthToken").ToString()
                                End If
                            ElseIf tpName.ToUpper() = "OG" Then
                                ' For OG, the Token column is the base URL and AuthToken is the
                                ' token, which reverses the assignments made above.
                                mUrl = dr("Token").ToString()
                                mToken = dr("AuthToken").ToString()
                                mStkID = dr("StoreId").ToString()
                                isErrOG = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)

                            ElseIf tpName.ToUpper() = "PHR" Then
                                ' mIsWNPHR is set only when a PHR row exists; it is declared once
                                ' per pass, so it controls both the PHR check and the PHR call
                                ' below.
                                mIsWNPHR = True
                                mUrlPHR = dr("Token").ToString()
                                mUserID = dr("UserId").ToString()
                                mAuth = dr("AuthToken").ToString()
                                isErrPHR = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            ElseIf tpName.ToUpper() = "SELTEVEL" Then
                                mUrlSELTEVEL = dr("WebSync").ToString()
                                mToken = dr("Token").ToString()
                                mAuth = dr("AuthToken").ToString()
                                isErrSeltevel = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            ElseIf tpName.ToUpper().Trim() = "C2" Then
                                ' The C2 URLs are built from mUrlC2 plus the UserId of the current
                                ' row. For example, UserId "B01" gives a list URL ending
                                ' "B01&type=orderList&provider=ES&res_format=1".
                                mUrlC2OrdDownlist = mUrlC2 + mUserID + "&type=orderList&provider=ES&res_format=1"
                                mUrlC2Order = mUrlC2 + mUserID + "&type=orderDownload&provider=ES&res_format=1"
                                mUrlC2OrdStatus = mUrlC2 + mUserID + "&type=orderDownloadUpdate&provider=ES&res_format=1"
                            ElseIf tpName.ToUpper() = "MEDSMART" Then
                                isErrMedSmart = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            ElseIf tpName.ToUpper() = "PROMPT" Then
                                mUrlPROMPT = dr("WebSync").ToString()
                                isErrPrompt = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            ElseIf tpName.ToUpper() = "KEIMD" Then
                                isErrDORSARIO = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            ElseIf tpName.ToUpper() = "MEDICS" Then
                                isErrMedic = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                                mScopeId = dr("BranchName").ToString()
                            ElseIf tpName.ToUpper() = "MEDLEY" Then
                                isErrMEDLEY = IIf(dr("MapBy").ToString().Trim().ToUpper() = "Y", True, False)
                            End If
                        End While
                        dr.Close()
                    Else
                    End If
                Catch ex As Exception
                    ' A failure reading settings logs the message and ends the whole pass, not
                    ' just this platform. The reader and the connection are closed first.
                    CreateTextFile("Errlog.txt", ex.Message)
                    If dr IsNot Nothing Then dr.Close()
                    db.Close()
                    Exit Sub
                End Try
                If tpName.ToUpper <> "FTP" Or gGarrolinCode <> "" Then
                Else
                    If gStndUpDown = False Then
                        CreateTextFile("Errlog_" + tpName + ".txt", "FTP Settings Not Found.")
                        Continue For
                    End If
                End If
                ' AIOCD needs StoreId, UserId and Pword all non-blank; if any is missing, the
                ' error goes to Errlog_AIOCD.txt and the loop moves to the next name.
                If tpName.ToUpper <> "AIOCD" Or Not (mDeveloperID = "" Or mUserID = "" Or mPassword = "") Then
                Else
                    CreateTextFile("Errlog_" + tpName + ".txt", "UserId & Password Can't be blank.")
                    Continue For
                End If
                ' ZOMEDS needs StoreId, which is later appended to the order URL as the
                ' distributor id.
                If tpName.ToUpper <> "ZOMEDS" Or mDeveloperID <> "" Then
                Else
                    CreateTextFile("Errlog_" + tpName + ".txt", "Distributor Id Can't be blank.")
                    Continue For
                End If
                If tpName.ToUpper <> "C2" Or mUserID <> "" Then
                Else
                    CreateTextFile("Errlog_" + tpName + ".txt", "Branch Code Not Available.")
                    Continue For
                End If
                ' The PHR check applies only when a PHR row was read; then UserId, Token and
                ' AuthToken must all be non-blank. Without a row the check passes and the import
                ' below is called with an empty URL.
                If Not (tpName.ToUpper = "PHR" And mIsWNPHR = True) OrElse Not (mUserID = "" Or mUrlPHR = "" Or mAuth = "") Then
                Else
                    CreateTextFile("Errlog_" + tpName + ".txt", "PHR Details Not Available.")
                    Continue For
                End If
                ' MedSmart needs Token, StoreId, UserId and Pword, because Token, UserId and Pword
                ' become the FTP address and login.
                If tpName.ToUpper = "MEDSMART" And (mToken = "" Or mDeveloperID = "" Or mUserID = "" Or mPassword = "") Then
                    CreateTextFile("Errlog_" + tpName + ".txt", "Settings are Incomplete.")
                    Continue For
                End If
                ' The title bar shows which platform the pass is working on.
                Me.Text = gAppName + " " + tpName.ToUpper

                ' Only the first matching branch runs for a name, and each branch calls its steps
                ' in order: download orders first, then push statuses or invoices.
                If tpName.ToUpper = "AIOCD" And mManualSync = False Then
                    If gFromAccess = True Then
                        AccessOrderAIOCD()
                    Else
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Downloading Order..."
                        OrderImportAIOCD()
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Uploading Invoices..."
                        ALLInvoiceAIOCD()
                        lblUploadText.Text = ""
                        ProgressBar1.Value = 0
                    End If
                ElseIf tpName.ToUpper = "ZOMEDS" And mManualSync = False Then
                    ' StoreId is appended to the order URL taken from the ZOMEDSOrder row's
                    ' AuthToken.
                    mUrlZomedsOrd = mUrlZomedsOrd + mDeveloperID
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Downloading Order..."
                    OrderImportZOMEDS(mUrlZomedsOrd, mUrlZomedsOrdStatus)
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Uploading Invoices..."

                    InvoiceZOMEDS(mUrlZomedInvoice)
                ElseIf tpName.ToUpper = "PHR" And mManualSync = False Then
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Downloading Order..."
                    If mIsWNPHR = True Then
                        OrderImportPHR(mUrlPHR + "/Orders")
                        ' The order-status upload is skipped for trade name ELNOREL.
                        If mTradename <> "ELNOREL" Then
                            OrdStatusPHR(mUrlPHR + "/OrderProcessedStatus")
                        End If

                    Else
                        OrderImportPHR("")
                    End If
                ElseIf tpName.ToUpper = "SELTEVEL" And mManualSync = False Then
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Downloading Order..."
                    OrderImportSELTEVEL(mUrlSELTEVEL + "/ors/order")

                ElseIf tpName.ToUpper = "RETAILIO" And mManualSync = False Then
                    OrderImportRETAILIO(mUrlRetailio)
                    OrdStatusRetailio(mUrlRetailio)
                ElseIf tpName.ToUpper = "OG" And mStkID <> "" And mManualSync = False Then

                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Downloading Order..."
                    OrderImportOG(mUrl)
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Update Order Status..."
                    OrdStatusOG(mUrl & "/api/ERP_Services/UpdateOGOrderStatusAfterImport")
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Uploading Dispatch Stmt..."
                    SyncDispatchStmt_OG(mUrl & "/api/ERP_Services/PushDeliverySchedule")

                ElseIf tpName.ToUpper() = "C2" And mUserID <> "" And mManualSync = False Then
                    DownloadOrder_CSquare()
                ElseIf tpName.ToUpper = "WN" And mManualSync = False Then
                    ' WN first asks mUrlWN + "/oauth/token" for client details, and only then
                    ' downloads orders and sends invoice statuses.
                    GETClientInfo_WantedNote(mUrlWN + "/oauth/token")
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Downloading Order..."
                    OrderImportWN(mUrlWN)

                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Update Order Status..."
                    InvoiceStatusWN(mUrlWN + "")
                ElseIf tpName.ToUpper = "MEDSMART" Then
                    If Not System.IO.Directory.Exists(MedSmartDir) Then
                        System.IO.Directory.CreateDirectory(MedSmartDir)
                    End If
                    FTPUPDOWN.FTPUrl = mToken
                    FTPUPDOWN.FTPPassword = mPassword
                    FTPUPDOWN.FTPUsername = mUserID
                    ProgressBar1.Value = 0
                    lblUploadText.Text = "Please Wait Downloading Order..."
                    OrderImport_MedSmart("/SO")
                Else
                    If tpName.ToUpper = "PROMPT" And mManualSync = False Then
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Downloading Order..."
                        OrderImportPROMPT(mUrlPROMPT + "/api/v2/Sync/Orders")
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Update Order Status..."
                        InvoiceStatusPROMPT(mUrlPROMPT + "/api/v2/Sync/Invoices")

                    ElseIf tpName.ToUpper = "KEIMD" Then
                        ' KEIMD clears mToken before its calls. The AuthToken value is URL-escaped
                        ' into the key parameter, and the three invoice-detail routines all post
                        ' to the same UpdateInvoiceDetail address.
                        mToken = ""
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Downloading Order..."
                        OrderImport_DORSARIO(mUrl)
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Update Order..."
                        OrdStatus_DORSARIO(mUrl & "/UpdateOrders?key=" & Uri.EscapeDataString(mAuth) & "")
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Update Invoices..."
                        InvoiceDetails_DORSARIO(mUrl & "/UpdateInvoiceDetail?key=" & Uri.EscapeDataString(mAuth) & "")
                        InvoiceDetails_Completed_DORSARIO(mUrl & "/UpdateInvoiceDetail?key=" & Uri.EscapeDataString(mAuth) & "")
                        InvoiceDetails_DisPatched_DORSARIO(mUrl & "/UpdateInvoiceDetail?key=" & Uri.EscapeDataString(mAuth) & "")
                    ElseIf tpName.ToUpper = "MEDICS" Then
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Uploading Invoices..."
                        ' Medics invoices are uploaded only when a non-empty token comes back from
                        ' the authtoken request.
                        mAuth = GetToken_Medics(mUrl & "/authtoken/create")
                        If mAuth <> "" Then
                            InvoiceUploadMEDICS(mUrl & "/grn")
                        End If

                    ElseIf tpName.ToUpper = "MEDLEY" And mManualSync = False Then
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Downloading Order..."
                        ' MEDLEY uses the AuthToken column as its base URL.
                        OrderImportMEDLEY(mAuth + "/order/integration/es/insert-order/")
                        ProgressBar1.Value = 0
                        lblUploadText.Text = "Please Wait Update Order Status..."
                        InvoiceStatus_MEDLEY(mAuth + "/order/integration/es/order-status/")
                    End If
                End If
                ' Progress and status text are reset after every platform, whichever branch ran.
                ProgressBar1.Value = 0
                lblUploadText.Text = ""
            End If

        Next

        ' The shared connection is closed once the loop ends, if it is still open.
        If db.State = ConnectionState.Open Then
            db.Close()
        End If

    End Sub
    ''' <summary>
    ''' Progress reports arrive on the UI thread. A zero leaves the bar's visibility unchanged, and
    ''' a value above 100, such as 150, puts the bar at 1.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If e.ProgressPercentage > 0 Then
            ProgressBar1.Visible = True
        End If
        If e.ProgressPercentage > 100 Then
            ProgressBar1.Value = 1
        Else
            ProgressBar1.Value = e.ProgressPercentage
        End If
    End Sub

    ''' <summary>
    ''' The timer restarts only after a pass with no error that was not a manual sync. mError is
    ''' then cleared so the next pass starts clean.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ProgressBar1.Visible = False
        If mError = False And mManualSync = False Then
            TimerAPI.Enabled = True
        End If
        mError = False
    End Sub
    Private Sub NotifyIconAPI_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIconAPI.DoubleClick
        ' The user brings the window up: Activated and Resize leave it up until the user minimizes
        ' it again.
        mUpdateSettings = True
        Me.Show()
        Me.WindowState = FormWindowState.Normal

    End Sub
    Private Sub NotifyIconAPI_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIconAPI.MouseDoubleClick

        mUpdateSettings = True
        Me.Show()
        Me.WindowState = FormWindowState.Normal

    End Sub


    ''' <summary>
    ''' A tick is ignored while a pass is still running, so passes never overlap.
    ''' </summary>
    Private Sub TimerAPI_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerAPI.Tick
        If BackgroundWorker1.IsBusy <> True Then
            BackgroundWorker1.RunWorkerAsync()
        End If

    End Sub


    Private Sub frmDownload_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' When no settings group is visible and the user has not brought the window up from the
        ' tray (mUpdateSettings), the form goes straight to the tray. Otherwise focus moves to the
        ' first field of the visible group.
        If Gb_ZOMEDS.Visible = False And GB_Csquare.Visible = False And gbSyncType.Visible = False And Not mUpdateSettings And GB_Medics.Visible = False Then
            Me.WindowState = FormWindowState.Minimized
            frmDownload_Resize(sender, e)
        Else
            If Gb_ZOMEDS.Visible = True Then
                txt_DistIDZO.Focus()
            ElseIf GB_Csquare.Visible Then
                txtC2BranchCode.Focus()
            ElseIf GB_Medics.Visible = True Then
                txtBaseUrl_Medics.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' On close, the first running process named gAppName is killed; any exception from the lookup
    ''' or the kill is ignored.
    ''' </summary>
    Private Sub frmDownload_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim pProcess() As Process = System.Diagnostics.Process.GetProcessesByName(gAppName)
            If pProcess.Length > 0 Then
                pProcess(0).Kill()
            End If
        Catch ex As Exception

        End Try

    End Sub


    Private Sub frmDownload_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ' Minimizing shows the balloon and hides the form. 25000 is the balloon timeout in
        ' milliseconds. A window the user brought up from the tray stays shown.
        If Me.WindowState = FormWindowState.Minimized And Not mUpdateSettings Then
            ShowNotify(gAppName & " Minimized", 25000)
            Me.Hide()
        End If

    End Sub

    ''' <summary>
    ''' Closing is refused while a pass runs, and a balloon is shown for 25000 ms instead. A normal
    ''' close first writes ManualClose.txt.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        If BackgroundWorker1.IsBusy <> True Then
            CreateTextFile("ManualClose.txt", "Manual Close")
            Me.Close()
        Else
            ShowNotify("Please Wait Background Process is Running...", 25000)
        End If
    End Sub


    ''' <summary>
    ''' Clearing mUpdateSettings lets Resize hide the window to the tray.
    ''' </summary>
    Private Sub btnMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimize.Click
        mUpdateSettings = False
        Me.WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' mManualDownload lets the loop process platforms even when mManualSync is set; the click is
    ''' ignored while a pass is running.
    ''' </summary>
    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        If BackgroundWorker1.IsBusy <> True Then
            mManualDownload = True
            BackgroundWorker1.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Returns True as soon as a public web address can be opened over HTTP; any exception falls
    ''' back to the ping test.
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch
            Return CheckInternetPing()
        End Try
    End Function
    Public Function CheckInternetPing() As Boolean
        Try
            Dim BBuf As Byte() = Nothing
            Dim Sendr As New System.Net.NetworkInformation.Ping()
            Dim Address As String = "google.com"
            ' ReDim with upper bound 31 gives a 32-byte payload; the ping waits at most 1000 ms.
            ReDim BBuf(31)
            Dim options As New System.Net.NetworkInformation.PingOptions()
            Dim Replyr As System.Net.NetworkInformation.PingReply = Sendr.Send(Address, 1000, BBuf, options)
            ' Only a Success reply counts; a timeout, an unreachable host or an exception all
            ' return False.
            If Replyr.Status = System.Net.NetworkInformation.IPStatus.Success Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
