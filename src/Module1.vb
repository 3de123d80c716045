Imports System.IO
Imports System.Data.OleDb

Module Module1

    ''' <summary>
    ''' Connect assigns gUserType, gInterval, gFilePath, gGarrolinCode, gFromAccess and the three
    ''' Ftp globals. gAppName, gStndUpDown, gBranchCode and gEsplCode keep their initial values
    ''' unless other code sets them.
    ''' </summary>
    Public gAppName As String = ""
    Public gUserType As String = ""
    Public gInterval As Integer = 0
    Public gFilePath As String = ""
    Public gGarrolinCode As String = ""
    Public gStndUpDown As Boolean = False
    Public gFromAccess As Boolean = False
    Public gBranchCode As String = ""
    Public gEsplCode As String = ""
    Public gFtpUrl As String = ""
    Public gFtpUser As String = ""
    Public gFtpPassword As String = ""

    ''' <summary>
    ''' All callers share this one connection. Connect sets its connection string only while it is
    ''' not open, and DataAccess reopens it when it has been closed.
    ''' </summary>
    Public db As New OleDbConnection
    ''' <summary>
    ''' Stays Nothing until Connect succeeds, so DropTable and the download routines need Connect to
    ''' have run first.
    ''' </summary>
    Public gda As DataAccess

    ''' <summary>
    ''' Reads ServerDetail.txt (Key=Value lines) beside the executable, sets the globals that come
    ''' from it and opens db. A failure is logged to ErrLog\ErrlogConnect.txt and returns False.
    ''' </summary>
    Public Function Connect() As Boolean
        ' Runs before the Try, so a missing or unreadable settings file throws to Connect's caller
        ' instead of being logged and returning False.
        Dim lSettings As Dictionary(Of String, String) = ReadServerDetail()
        Try
            ' Every key read here is one of ServerDetails.SettingKeys, which ReadServerDetail
            ' pre-seeds, so a key missing from the file gives an empty string rather than
            ' KeyNotFoundException.
            gUserType = lSettings("UserType")
            ' Val reads the leading number and gives 0 for empty text, e.g. "15s" gives 15 and ""
            ' gives 0.
            gInterval = Val(lSettings("Interval"))
            gFilePath = lSettings("FilePath")
            gGarrolinCode = lSettings("GarrolinCode")
            ' Only "Y" or "y" selects the Jet provider; anything else, including empty, builds a
            ' SQLOLEDB string.
            gFromAccess = (lSettings("Access").ToUpper = "Y")
            gFtpUrl = lSettings("FtpUrl")
            gFtpUser = lSettings("FtpUser")
            gFtpPassword = lSettings("FtpPassword")

            If db.State <> ConnectionState.Open Then
                If gFromAccess Then
                    db.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & lSettings("Database") & ";User ID=" & lSettings("UserID") & ";Password=" & lSettings("Password")
                Else
                    db.ConnectionString = "Provider=SQLOLEDB;Data Source=" & lSettings("Server") & ";Initial Catalog=" & lSettings("Database") & ";User ID=" & lSettings("UserID") & ";Password=" & lSettings("Password")
                End If
                db.Open()
            End If
            gda = New DataAccess(db)
            Return True
        Catch ex As Exception
            CreateTextFile("ErrlogConnect.txt", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The settings file as a dictionary; a key that the file leaves out reads as "".
    ''' </summary>
    Public Function ReadServerDetail() As Dictionary(Of String, String)
        ' Keys match case-insensitively, so a line "server=x" overwrites the seeded Server entry
        ' instead of adding a second key.
        Dim lSettings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each lKey As String In ServerDetails.SettingKeys
            lSettings(lKey) = ""
        Next
        For Each lLine As String In File.ReadAllLines(Application.StartupPath & "\ServerDetail.txt")
            ' The key is the text before the first '=' and the value is everything after it, so a
            ' value containing '=' stays whole. Lines without '=' are ignored, and a later line
            ' with the same key wins.
            If lLine.Contains("=") Then lSettings(lLine.Substring(0, lLine.IndexOf("=")).Trim) = lLine.Substring(lLine.IndexOf("=") + 1).Trim
        Next
        Return lSettings
    End Function

    Public Sub DropTable(ByVal lTableName As String)
        Try
            ' A timeout of 0 waits without limit, and any error, such as the table not existing,
            ' is swallowed.
            gda.InsertUpdateDeleteRecord("drop table " & lTableName, 0)
        Catch ex As Exception
        End Try
    End Sub

End Module
