Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs WeldaTix's own form against the stand-ins that stubs/start-standins.sh starts: a fresh ERP
''' database, the partner stand-in's folder and the FTP root, and the settings file beside the exe.
''' </summary>
Public Module Harness
    Public ReadOnly StandIns As String = If(Environment.GetEnvironmentVariable("WELDATIX_STANDINS"), "/tmp/weldatix-standins")
    Public ReadOnly PartnerDir As String = Path.Combine(StandIns, "partners")
    Public ReadOnly FtpDir As String = Path.Combine(StandIns, "ftp")
    Private Const ErpConnection As String = "Host=localhost;Database=weldatix;Username=weldatix;Password=weldatix"

    ''' <summary>
    ''' Empty ERP tables, partner folder, FTP root and ErrLog, and a ServerDetail.txt for this
    ''' partner list (extra lines such as "Access=Y" override the defaults).
    ''' </summary>
    Public Sub Fresh(ByVal lUserType As String, ParamArray lExtra() As String)
        Module1.db.Close()
        ' What frmDownload_Load sets only once in a process.
        Module1.gBranchCode = ""
        Module1.gStndUpDown = False
        Exec("drop schema public cascade; create schema public; " & File.ReadAllText(RepoFile("stubs/erp/schema.sql")))
        For Each lDir As String In {PartnerDir, FtpDir, Path.Combine(Application.StartupPath, "ErrLog")}
            If Directory.Exists(lDir) Then Directory.Delete(lDir, True)
            Directory.CreateDirectory(lDir)
        Next
        Directory.CreateDirectory(Path.Combine(PartnerDir, "received"))
        File.WriteAllLines(Path.Combine(Application.StartupPath, "ServerDetail.txt"),
            {"Server=localhost", "Database=weldatix", "UserID=weldatix", "Password=weldatix", "Access=N", "Interval=5",
             "UserType=" & lUserType, "FtpUrl=ftp://127.0.0.1/", "FtpUser=ftpuser", "FtpPassword=ftppass"}.Concat(lExtra))
    End Sub

    Private mLastForm As frmDownload

    ''' <summary>
    ''' The form as the program starts it: Show runs frmDownload_Load. It is never closed (its
    ''' FormClosing kills the process of the program's name, here the runner).
    ''' </summary>
    Public Function StartForm() As frmDownload
        ' The program has one form; an earlier test's form keeps no timer running passes beside this one.
        If mLastForm IsNot Nothing Then mLastForm.TimerAPI.Stop()
        Dim lForm As New frmDownload
        mLastForm = lForm
        ' Mono's tray icon finalizer talks to an X connection that is gone at exit, and crashes.
        ' (The runtime's GC, by reflection: WeldaTix's Mono stand-in hides System.GC here.)
        GetType(Object).Assembly.GetType("System.GC").GetMethod("SuppressFinalize").Invoke(Nothing, {lForm.NotifyIconAPI})
        lForm.Show()
        Application.DoEvents()
        Return lForm
    End Function

    ''' <summary>
    ''' One pass, as the Download button and the timer run it: the form's own DoWork handler.
    ''' </summary>
    Public Sub RunPass(ByVal lForm As frmDownload)
        GetType(frmDownload).GetMethod("BackgroundWorker1_DoWork", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lForm, {lForm.BackgroundWorker1, New DoWorkEventArgs(Nothing)})
    End Sub

    Public Sub Click(ByVal lForm As frmDownload, ByVal lHandler As String)
        GetType(frmDownload).GetMethod(lHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lForm, {lForm, EventArgs.Empty})
    End Sub

    Public Function RepoFile(ByVal lPath As String) As String
        Dim lDir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(lDir, "stubs"))
            lDir = Path.GetDirectoryName(lDir.TrimEnd("/"c))
        End While
        Return Path.Combine(lDir, lPath)
    End Function

    Public Sub Exec(ByVal lSql As String)
        Using lConn As New NpgsqlConnection(ErpConnection), lCmd As New NpgsqlCommand(lSql, lConn)
            lConn.Open()
            lCmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Rows(ByVal lSql As String) As DataTable
        Dim lTable As New DataTable
        Using lConn As New NpgsqlConnection(ErpConnection), lCmd As New NpgsqlCommand(lSql, lConn)
            lConn.Open()
            lTable.Load(lCmd.ExecuteReader())
        End Using
        Return lTable
    End Function

    Public Function Scalar(ByVal lSql As String) As Object
        Return Rows(lSql).Rows(0)(0)
    End Function

    Public Sub GiveOrders(ByVal lFile As String, ByVal lText As String)
        File.WriteAllText(Path.Combine(PartnerDir, lFile), lText)
    End Sub

    ''' <summary>
    ''' What the partner stand-in received from WeldaTix, "" when nothing.
    ''' </summary>
    Public Function Received(ByVal lPartner As String) As String
        Dim lFile As String = Path.Combine(PartnerDir, "received", lPartner & ".txt")
        Return If(File.Exists(lFile), File.ReadAllText(lFile), "")
    End Function

    Public Function ErrLog(ByVal lName As String) As String
        Dim lFile As String = Path.Combine(Application.StartupPath, "ErrLog", lName)
        Return If(File.Exists(lFile), File.ReadAllText(lFile), Nothing)
    End Function

    Public Function ErrLogNames() As String
        Return String.Join(",", Directory.GetFiles(Path.Combine(Application.StartupPath, "ErrLog")).Select(Function(f) Path.GetFileName(f)))
    End Function
End Module
