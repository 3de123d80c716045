' Declares the download form's controls and the form-level fields that its members share, such as
' sync flags, endpoint URLs, tokens, one error flag per integration and the most recent JSON
' objects. Dispose frees the designer's component container and then always runs the base Form
' cleanup. The constructor builds the controls, so every other member depends on it running first.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Net.Http
Imports System.Security.Cryptography.HashAlgorithm
Imports System.Security.Cryptography

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes MyBase.Dispose run even if disposing the component container throws,
        ' so the form's own handle and resources are still released.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing True) and only
            ' when it exists; a form with no container-owned components leaves it Nothing.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents on each control field lets handlers elsewhere in the class attach with Handles
    ''' clauses; reassigning a field moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnDownload As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnMinimize As System.Windows.Forms.Button
    Friend WithEvents NotifyIconAPI As System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, while BackgroundWorker runs DoWork on a
    ''' thread-pool thread, so DoWork code must not touch these controls directly.
    ''' </summary>
    Friend WithEvents TimerAPI As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblGreen As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblRed As System.Windows.Forms.Label
    Friend WithEvents Gb_ZOMEDS As System.Windows.Forms.GroupBox
    Friend WithEvents txt_InvoiceTokenZO As System.Windows.Forms.TextBox
    Friend WithEvents txt_OrdStatusTokenZO As System.Windows.Forms.TextBox
    Friend WithEvents txt_OrdTokenZO As System.Windows.Forms.TextBox
    Friend WithEvents txt_InvoiceUrlZO As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txt_OrdStatusUrlZO As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txt_OrdUrlZO As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txt_DistIDZO As System.Windows.Forms.TextBox
    Friend WithEvents txt_VenZO As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Gb_SettingCtrl As System.Windows.Forms.GroupBox
    Friend WithEvents btn_exitSettings As System.Windows.Forms.Button
    Friend WithEvents btn_SaveSettings As System.Windows.Forms.Button
    Friend WithEvents btn_Settings As System.Windows.Forms.Button
    Friend WithEvents lblUploadText As System.Windows.Forms.Label
    Friend WithEvents GB_Csquare As System.Windows.Forms.GroupBox
    Friend WithEvents txtC2BranchCode As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtC2Vendor As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rdManualSync As System.Windows.Forms.RadioButton
    Friend WithEvents rdAutoSync As System.Windows.Forms.RadioButton
    Friend WithEvents gbSyncType As System.Windows.Forms.GroupBox
    Friend WithEvents GB_Medics As System.Windows.Forms.GroupBox
    Friend WithEvents txtVendor_Medics As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtBaseUrl_Medics As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtPassword_Medics As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtCustId_Medics As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtScope_Medics As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label

    Dim mInterval As Integer
    Dim mStrsql As String
    Dim dr As OleDbDataReader
    Dim mJsonStr As String


    Dim mStrResponse As String
    Dim mStatusCode As Integer
    Dim mResError As Boolean
    Dim mError As Boolean
    Dim mManualSync As Boolean

    ''' <summary>
    ''' Declared As Object rather than Boolean, so it starts as a boxed False and can later hold a
    ''' value of any type.
    ''' </summary>
    Dim mManualDownload As Object = False
    Dim mUpdateSettings As Boolean = False

    ''' <summary>
    ''' Format string for date text: two-digit day, abbreviated month name from the current culture,
    ''' four-digit year, joined by hyphens, for example 07-Jan-2023 under an English culture.
    ''' </summary>
    Dim DateFormat As String = "dd-MMM-yyyy"

    ''' <summary>
    ''' 16384 is 16 × 1024, and being Public Const it is fixed when compiled and visible outside the
    ''' form.
    ''' </summary>
    Public Const BufferSize As Integer = 16384

    Dim mDeveloperID As String = ""
    Dim mPassword As String = ""
    Dim mUserID As String = ""
    Dim mScopeId As String = ""

    ''' <summary>
    ''' These Public Object fields start as empty strings and can be read or replaced by any code
    ''' that holds the form instance.
    ''' </summary>
    Public mToken As Object = ""
    Public mStkID As Object = ""
    Public mUrl As Object = ""
    Public mAuthToken As Object = ""
    Public mTradename As Object = ""
    Public mWebsync As Object = ""

    Public mAuth As String = ""


    ''' <summary>
    ''' Built once, when the form instance is created, from the executable's folder. For a startup
    ''' path of C:\App it gives C:\App\ErrLog\MedSmartJson\, and the trailing backslash lets a file
    ''' name be appended directly.
    ''' </summary>
    Public MedSmartDir As String = Application.StartupPath & "\ErrLog\MedSmartJson\"


    Public mUrlZomedsOrd As String
    Public mUrlZomedsOrdStatus As String
    Public mUrlZomedInvoice As String

    Public mUrlRetailio As String

    Public mUrlC2OrdDownlist As String
    Public mUrlC2Order As String
    Public mUrlC2OrdStatus As String
    Public mUrlC2 As String

    Public mUrlWN As String
    Public mUrlPHR As String

    Public mUrlSELTEVEL As String
    Public mUrlPROMPT As String

    ''' <summary>
    ''' Each flag starts False when the form is created and is not reset by any code in this file.
    ''' </summary>
    Dim isErrOG As Boolean = False
    Dim isErrRetailio As Boolean = False
    Dim isErrSeltevel As Boolean = False
    Dim isErrWN As Boolean = False
    Dim isErrPHR As Boolean = False
    Dim isErrMedSmart As Boolean = False
    Dim isErrPrompt As Boolean = False
    Dim isErrDORSARIO As Boolean = False
    Dim isErrMedic As Boolean = False
    Dim isErrMEDLEY As Boolean = False


    Dim mAdminDbName As String = ""
    Dim mCentralSaleUnit As String = ""
    Dim mStockLessPer As Integer = 0
    Dim mPartnerCode As Integer = 0

    ''' <summary>
    ''' These Newtonsoft.Json objects live at form level, so every member that uses them shares the
    ''' same instance, and they stay Nothing until something assigns them.
    ''' </summary>
    Dim mJObj As JObject
    Dim mJArr As JArray
    Dim mJToken As JToken
    Dim mAccessToken As String

    Dim mSyncTag As String

    Dim mStoreOut As String

    Dim lInvoiceTracking As Boolean
    Dim lStoreOut As Boolean

    ''' <summary>
    ''' InitializeComponent must run before any control field is used, because every control field
    ''' is Nothing until it creates them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
