' Saves, cancels and loads this form's settings. The save handler writes whichever settings group
' box is visible into the ModuleName or TPSettings tables through gda, then refreshes with
' CheckTpSettings(False). The exit handler either applies the sync choice in memory and re-enables
' the main buttons, or closes the form. On load, the form closes if another process of the same
' name is running, waits until ServerDetail.txt exists, and connects. Unless gFromAccess is set,
' it then fills the shared codes and flags from the control, ModuleName and billtrackmst tables
' before calling CheckTpSettings(False) and normalising info.PorderDet.
Imports System.Drawing.Printing
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports Microsoft.Win32

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Group-box visibility picks the branch: the sync-type box is checked first, then ZOMEDS, C2
    ''' and Medics through ElseIf, so only the first visible box is saved. A failed validation exits
    ''' before anything is written, and any exception shows its full text and closes the form.
    ''' </summary>
    Private Sub btn_SaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_SaveSettings.Click
        Dim dr As OleDb.OleDbDataReader
        Dim SQRY As String = ""
        Dim SyncTypeValue As String
        Try
            If gbSyncType.Visible = True Then
                ' Manual sync is stored as "Y" and anything else as "N"; the load routine treats
                ' only an exact "Y" as manual.
                If rdManualSync.Checked = True Then
                    SyncTypeValue = "Y"
                Else
                    SyncTypeValue = "N"
                End If

                ' HasRows decides between update and insert, so repeated saves keep rewriting a
                ' single OrdSyncType row instead of adding more.
                dr = gda.ExecuteDataReader("Select mValue from ModuleName where mCaption='OrdSyncType'")
                If dr.HasRows Then
                    gda.InsertUpdateDeleteRecord("Update ModuleName set mValue='" & SyncTypeValue & "' where mCaption='OrdSyncType' ", 0)
                Else
                    gda.InsertUpdateDeleteRecord("insert into ModuleName(mCaption,mValue) values('OrdSyncType','" & SyncTypeValue & "')", 0)
                End If
                dr.Close()
                ' mManualSync is not changed here; it is set only by the load routine and the exit
                ' button.
                gbSyncType.Visible = False
                Gb_SettingCtrl.Visible = False
            Else
                If Gb_ZOMEDS.Visible = True Then
                    ' Fields are checked top to bottom, and only the first blank one gets a
                    ' message and the focus.
                    If txt_DistIDZO.Text.Trim() = "" Then
                        MessageBox.Show("Enter Distributor ID.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txt_DistIDZO.Focus()
                        Exit Sub
                    ElseIf txt_OrdUrlZO.Text.Trim() = "" Then
                        MessageBox.Show("Enter Order URL.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txt_OrdUrlZO.Focus()
                        Exit Sub
                    ElseIf txt_OrdTokenZO.Text.Trim() = "" Then
                        MessageBox.Show("Enter Order Token.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txt_OrdTokenZO.Focus()
                        Exit Sub
                    ElseIf txt_OrdStatusUrlZO.Text.Trim() = "" Then
                        MessageBox.Show("Enter Order Status URL.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txt_OrdStatusUrlZO.Focus()
                        Exit Sub
                    ElseIf txt_OrdStatusTokenZO.Text.Trim() = "" Then
                        MessageBox.Show("Enter Order Status Token.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txt_OrdStatusTokenZO.Focus()
                        Exit Sub
                    ElseIf txt_InvoiceUrlZO.Text.Trim() = "" Then
                        MessageBox.Show("Enter Invoice URL.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txt_InvoiceUrlZO.Focus()
                        Exit Sub
                    ElseIf txt_InvoiceTokenZO.Text.Trim() = "" Then
                        MessageBox.Show("Enter Invoice Token.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txt_InvoiceTokenZO.Focus()
                        Exit Sub
                    End If

                    'Order
                    dr = gda.ExecuteDataReader("select * from tpsettings where TPName like 'ZOMEDSOrder'")
                    ' All three ZOMEDS rows (Order, OrderStatus, Invoice) share the distributor ID
                    ' as StoreId, keep the token in Token and keep the URL in AuthToken. They are
                    ' written immediately, so SQRY stays empty for this branch.
                    If dr.HasRows = True Then
                        gda.InsertUpdateDeleteRecord("Update TPSettings set StoreId='" & SqlText(txt_DistIDZO.Text.Trim()) & "',Token='" & SqlText(txt_OrdTokenZO.Text.Trim()) & "',AuthToken='" & SqlText(txt_OrdUrlZO.Text.Trim()) & "' where TPName='ZOMEDSOrder';", 0)
                    Else
                        gda.InsertUpdateDeleteRecord("insert into tpsettings(TPname,StoreId,Token,AuthToken)  values('ZOMEDSOrder','" & SqlText(txt_DistIDZO.Text.Trim()) & "','" & SqlText(txt_OrdTokenZO.Text.Trim()) & "','" & SqlText(txt_OrdUrlZO.Text.Trim()) & "')", 0)
                    End If
                    dr.Close()
                    'Order Status
                    dr = gda.ExecuteDataReader("select * from tpsettings where TPName like 'ZOMEDSOrderStatus'")
                    If dr.HasRows = True Then
                        gda.InsertUpdateDeleteRecord("Update TPSettings set StoreId='" & SqlText(txt_DistIDZO.Text.Trim()) & "',Token='" & SqlText(txt_OrdStatusTokenZO.Text.Trim()) & "',AuthToken='" & SqlText(txt_OrdStatusUrlZO.Text.Trim()) & "' where TPName='ZOMEDSOrderStatus';", 0)
                    Else
                        gda.InsertUpdateDeleteRecord("insert into tpsettings(TPname,StoreId,Token,AuthToken)  values('ZOMEDSOrderStatus','" & SqlText(txt_DistIDZO.Text.Trim()) & "','" & SqlText(txt_OrdStatusTokenZO.Text.Trim()) & "','" & SqlText(txt_OrdStatusUrlZO.Text.Trim()) & "')", 0)
                    End If
                    dr.Close()
                    'Invoice
                    dr = gda.ExecuteDataReader("select * from tpsettings where TPName like 'ZOMEDSInvoice'")
                    If dr.HasRows = True Then
                        gda.InsertUpdateDeleteRecord("Update TPSettings set StoreId='" & SqlText(txt_DistIDZO.Text.Trim()) & "',Token='" & SqlText(txt_InvoiceTokenZO.Text.Trim()) & "',AuthToken='" & SqlText(txt_InvoiceUrlZO.Text.Trim()) & "' where TPName='ZOMEDSInvoice';", 0)
                    Else
                        gda.InsertUpdateDeleteRecord("insert into tpsettings(TPname,StoreId,Token,AuthToken)  values('ZOMEDSInvoice','" & SqlText(txt_DistIDZO.Text.Trim()) & "','" & SqlText(txt_InvoiceTokenZO.Text.Trim()) & "','" & SqlText(txt_InvoiceUrlZO.Text.Trim()) & "')", 0)
                    End If
                    dr.Close()

                ElseIf GB_Csquare.Visible = True Then

                    If txtC2BranchCode.Text.Trim() = "" Then
                        MessageBox.Show("Enter Branch Code.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txtC2BranchCode.Focus()
                        Exit Sub
                    End If

                    ' The existence check and the update both take the row named exactly C2.
                    dr = gda.ExecuteDataReader("select * from tpsettings where TPName='C2'")
                    ' The C2 branch only builds SQRY here; the statement runs after the reader is
                    ' closed, in the shared block below.
                    If dr.HasRows = True Then
                        SQRY = "Update TPSettings set UserID='" & SqlText(txtC2BranchCode.Text.Trim()) & "' where TPName='C2';"
                    Else
                        SQRY = "insert into TPSettings (TPName,UserID) values('C2','" & SqlText(txtC2BranchCode.Text.ToString()) & "')"
                    End If
                    dr.Close()
                    GB_Csquare.Visible = False
                    Gb_SettingCtrl.Visible = False
                ElseIf GB_Medics.Visible = True Then
                    If txtBaseUrl_Medics.Text.Trim() = "" Then
                        MessageBox.Show("Enter Base URL.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txtBaseUrl_Medics.Focus()
                        Exit Sub
                    ElseIf txtCustId_Medics.Text.Trim() = "" Then
                        MessageBox.Show("Enter Customer ID.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txtCustId_Medics.Focus()
                        Exit Sub
                    ElseIf txtPassword_Medics.Text.Trim() = "" Then
                        MessageBox.Show("Enter Password.", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txtPassword_Medics.Focus()
                        Exit Sub
                    End If
                    ' The row key is the vendor text box value, which is not among the validated
                    ' fields.
                    dr = gda.ExecuteDataReader(String.Format("select * from tpsettings where TPName='{0}'", SqlText(txtVendor_Medics.Text.Trim())))
                    If dr.HasRows = True Then
                        ' Placeholder order: {0} vendor, {1} base URL into Token, {2} scope into
                        ' BranchName, {3} customer ID into UserId, {4} password into Pword. New
                        ' rows get MapBy 'N', and updates leave MapBy as it is.
                        SQRY = "Update TPSettings set Token='{1}',BranchName='{2}',UserId='{3}',Pword='{4}' where TPName='{0}';"
                    Else
                        SQRY = "insert into TPSettings (TPName,Token,BranchName,USERID,Pword,MapBy) values('{0}','{1}','{2}','{3}','{4}','N')"
                    End If
                    ' Formatting after the template is chosen lets the update and insert templates
                    ' share one argument list.
                    SQRY = String.Format(SQRY, SqlText(txtVendor_Medics.Text.Trim()), SqlText(txtBaseUrl_Medics.Text.Trim()), SqlText(txtScope_Medics.Text.Trim()), SqlText(txtCustId_Medics.Text.Trim()), SqlText(txtPassword_Medics.Text.Trim()))
                    dr.Close()
                End If
                ' SQRY is empty when the ZOMEDS branch already wrote its rows or when no vendor
                ' box was visible.
                If SQRY <> "" Then
                    gda.InsertUpdateDeleteRecord(SQRY, 0)
                End If
            End If
            ' Runs after every successful save, including a sync-type save.
            CheckTpSettings(False)
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With the sync box showing, the choice is applied only to mManualSync (not saved) and the
    ''' main buttons are re-enabled. Otherwise the form closes.
    ''' </summary>
    Private Sub btn_exitSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_exitSettings.Click
        If gbSyncType.Visible = True Then
            mManualSync = rdManualSync.Checked
            gbSyncType.Visible = False
            Gb_SettingCtrl.Visible = False
            btnDownload.Enabled = True
            btnMinimize.Enabled = True
            btnClose.Enabled = True
        Else
            Gb_ZOMEDS.Visible = False
            Gb_SettingCtrl.Visible = False
            Me.Close()
        End If
    End Sub

    Private Sub frmDownload_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblUploadText.Text = ""
        ' Lets the cleared label repaint before the slower startup work begins.
        Application.DoEvents()
        Try
            ' The process name serves both as the window title and as the key for the
            ' single-instance check, so a second copy closes itself. Errors here are ignored and
            ' startup continues.
            gAppName = Diagnostics.Process.GetCurrentProcess.ProcessName
            Me.Text = gAppName
            Dim lProcesses() As Process = Process.GetProcessesByName(gAppName)
            If lProcesses.Length > 1 Then
                Me.Close()
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        ' Reopens the ServerDetails dialog until the file exists, so startup cannot continue
        ' without it.
        Do While Not File.Exists(Application.StartupPath & "\ServerDetail.txt")
            ServerDetails.ShowDialog()
        Loop

        If Connect() Then
            ' Applied only when Connect succeeds. The interval is in minutes with a floor of 5,
            ' converted to milliseconds: 5 gives 5 * 60 * 1000 = 300000.
            If gInterval < 5 Then gInterval = 5
            mInterval = gInterval * 60 * 1000
        End If
        ' Only a warning; loading continues with the blank user type.
        If gUserType = "" Then
            MessageBox.Show("User Name Can't be blank.", "DorreTra", MessageBoxButtons.OK)
        End If

        mUrlC2 = "https://connect.liveconnect.in/backend/web/lclo/download?idx=100&c2code="
        mUrlWN = "http://pilsearch.com/InComing-API"

        ' Every database read below is skipped when gFromAccess is set.
        If Not gFromAccess Then
            Dim dr As OleDb.OleDbDataReader
            dr = gda.ExecuteDataReader("select * from ModuleName where mCaption = 'CENTRALSALEUNIT'")
            If dr.HasRows Then
                dr.Read()
                ' The CENTRALSALEUNIT Str1 value takes priority; control.BranchCode is used only
                ' if this leaves gBranchCode empty.
                gBranchCode = dr("Str1").ToString.ToUpper.Trim
            End If
            dr.Close()

            dr = gda.ExecuteDataReader("select * from control")
            If dr.HasRows Then
                dr.Read()
                If gBranchCode = "" Then gBranchCode = dr("BranchCode").ToString.ToUpper
                mPartnerCode = dr("KeimedCode").ToString.ToUpper
                gEsplCode = dr("ESPLCode").ToString.ToUpper.Trim
                ' Short non-empty codes are left-padded and cut to six characters. For example,
                ' "123" becomes "00000123" and then "000123", while "1234567" becomes "234567". An
                ' empty code stays empty.
                gEsplCode = IIf(Len(gEsplCode) < 6 And gEsplCode <> "", "00000" & gEsplCode, gEsplCode).ToString
                gEsplCode = Microsoft.VisualBasic.Right(gEsplCode, 6)
            End If
            dr.Close()

            ' The mere presence of a STNDUPLOADDOWNLOAD row sets gStndUpDown, whatever its value.
            ' mCentralSaleUnit keeps Str1 upper-cased but untrimmed.
            dr = gda.ExecuteDataReader("select * from modulename where mCaption in('TRADENAME','STNDUPLOADDOWNLOAD','CENTRALSALEUNIT')")
            While dr.Read
                If dr("mCaption").ToString.ToUpper = "TRADENAME" Then
                    mTradename = dr("mValue").ToString.ToUpper
                End If
                If dr("mCaption").ToString.ToUpper = "STNDUPLOADDOWNLOAD" Then
                    gStndUpDown = True
                End If
                If dr("mCaption").ToString.ToUpper = "CENTRALSALEUNIT" Then
                    mCentralSaleUnit = dr("Str1").ToString.ToUpper
                End If
            End While
            dr.Close()

            ' These reads use the form-level Me.dr rather than the local dr. If a DO row exists,
            ' invoice tracking is switched on and its Srl becomes mSyncTag; only the first row is
            ' read.
            Me.dr = gda.ExecuteDataReader("select Srl from billtrackmst where AlterCode = 'DO'")
            If Me.dr.HasRows Then
                Me.dr.Read()
                lInvoiceTracking = True
                mSyncTag = Me.dr("Srl")
            End If
            Me.dr.Close()
            ' An SO or a CO row enables store-out, and the first returned row's Srl is used.
            Me.dr = gda.ExecuteDataReader("select Srl from billtrackmst where (AlterCode = 'SO' or AlterCode = 'CO')")
            If Me.dr.HasRows Then
                Me.dr.Read()
                lStoreOut = True
                mStoreOut = Me.dr("Srl")
            End If
            Me.dr.Close()

            Me.dr = gda.ExecuteDataReader("select mValue from ModuleName where mCaption='OrdSyncType'")
            If Me.dr.HasRows Then
                Me.dr.Read()
                ' If no row exists, mManualSync keeps its current value, and the radio button
                ' below reflects that value.
                mManualSync = (Me.dr("mValue").ToString = "Y")
            End If
            Me.dr.Close()
            rdManualSync.Checked = mManualSync
        End If
        ' Runs whether or not the database reads above were performed.
        CheckTpSettings(False)

        Try
            ' Any PorderDet other than 'C' or 'Y', including null, becomes 'Y'. A failure is
            ' written to Errorlog1.txt instead of stopping the load.
            gda.InsertUpdateDeleteRecord("Update info set PorderDet='Y' where PorderDet not in('C','Y') or PorderDet is null", 0)
        Catch ex As Exception
            CreateTextFile("Errorlog1.txt", "Something went wrong " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes for use inside SQL string literals, turning O'Neil into O''Neil.
    ''' Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function
End Class
