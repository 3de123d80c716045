' Holds the download form's helpers for integration settings panels, HTTP calls, error logs and
' compression. CheckTpSettings and UpdateTpSettings read the tpsettings table through gda, fill
' the text boxes, and either show one integration's settings panel or enable the form's buttons
' and start TimerAPI. PostRequest and methodRequest send a request with headers chosen by
' integration name. They leave the HTTP status in mStatusCode and the reply body in mStrResponse,
' so CheckStatusErr is meaningful only after one of them has run. Failures in the settings and
' cleanup paths go to text files under ErrLog, and DeleteOldLogFiles later removes them.
Imports System.Net
Imports System.IO
Imports System.Web
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Text
Imports System.Web.Script.Serialization

Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns true for every code of 400 or above: 400 through the Select, 500 through the later
    ''' test. It returns false for 2xx and for the 0 that both request methods set before sending.
    ''' </summary>
    Public Function CheckStatusErr() As Boolean
        Dim lStatus As Boolean
        Select Case mStatusCode
            Case 400
                lStatus = True
            Case 401
                lStatus = True
            Case 403
                lStatus = True
            Case 404
                lStatus = True
            Case 405
                lStatus = True
            Case 412
                lStatus = True
        End Select

        ' This catches codes above 400 that the Select does not list, such as 429 or 500.
        If mStatusCode > 400 Then
            lStatus = True
        End If

        Return lStatus
    End Function

    ''' <summary>
    ''' WriteAllText replaces any file with the same name. The callers name the file after the
    ''' integration type, so a later error for that type overwrites the earlier message.
    ''' </summary>
    Sub CreateTextFile(ByVal lFileName As String, ByVal lErrMessage As String)
        If (Not System.IO.Directory.Exists(Application.StartupPath + "\ErrLog")) Then
            System.IO.Directory.CreateDirectory(Application.StartupPath + "\ErrLog")
        End If

        File.WriteAllText(My.Application.Info.DirectoryPath & "\ErrLog\" & lFileName, lErrMessage)
    End Sub
    ''' <summary>
    ''' BalloonTimeout is in milliseconds. The icon is made visible first because a
    ''' hidden NotifyIcon shows no balloon.
    ''' </summary>
    Sub ShowNotify(ByVal Msg As String, Optional ByVal BalloonTimeout As Integer = 25000)
        ' A pass calls this from the worker's thread: the balloon belongs to the form's thread.
        If InvokeRequired Then
            ' Invoke is synchronous, so the worker thread waits here until the UI thread has shown
            ' the balloon.
            Invoke(New Action(Of String, Integer)(AddressOf ShowNotify), Msg, BalloonTimeout)
            Return
        End If
        NotifyIconAPI.Visible = True
        NotifyIconAPI.BalloonTipTitle = gAppName
        NotifyIconAPI.Text = gAppName
        NotifyIconAPI.BalloonTipText = Msg
        NotifyIconAPI.ShowBalloonTip(BalloonTimeout)
    End Sub
    ''' <summary>
    ''' Each panel method shows one integration group and the shared Save/Exit box, Gb_SettingCtrl.
    ''' It gives that box the group's width and left edge, then moves both buttons so they sit
    ''' centred for that width.
    ''' </summary>
    Private Sub ZomedsSettings()
        Gb_SettingCtrl.Visible = True
        Gb_ZOMEDS.Visible = True
        Gb_ZOMEDS.Width = 604
        Gb_ZOMEDS.Height = 146
        Gb_SettingCtrl.Width = 604
        Gb_SettingCtrl.Height = 47

        Gb_ZOMEDS.Location = New Point(2, 7)
        Gb_SettingCtrl.Location = New Point(2, 148)
        btn_SaveSettings.Location = New Point(263, 11)
        btn_exitSettings.Location = New Point(320, 11)
    End Sub
    ''' <summary>
    ''' The caret goes to the branch code field, so typing starts in that panel.
    ''' </summary>
    Private Sub CSquareSettings()
        Gb_SettingCtrl.Visible = True
        GB_Csquare.Visible = True
        GB_Csquare.Width = 325
        GB_Csquare.Height = 112
        Gb_SettingCtrl.Width = 325
        Gb_SettingCtrl.Height = 47

        GB_Csquare.Location = New Point(159, 12)
        Gb_SettingCtrl.Location = New Point(159, 117)
        btn_SaveSettings.Location = New Point(110, 11)
        btn_exitSettings.Location = New Point(167, 11)
        Me.txtC2BranchCode.Focus()
    End Sub
    Private Sub MedicsSettings()
        Gb_SettingCtrl.Visible = True
        GB_Medics.Visible = True
        GB_Medics.Width = 381
        GB_Medics.Height = 156
        Gb_SettingCtrl.Width = 381
        Gb_SettingCtrl.Height = 47
        GB_Medics.Location = New Point(117, 7)
        Gb_SettingCtrl.Location = New Point(117, 155)
        btn_SaveSettings.Location = New Point(137, 11)
        btn_exitSettings.Location = New Point(194, 11)
    End Sub
    ''' <summary>
    ''' Shown when CheckTpSettings is called with lLoad, so the user can pick the sync mode. Focus
    ''' starts on the auto-sync option.
    ''' </summary>
    Private Sub SyncTypeSettings()
        Gb_SettingCtrl.Visible = True
        gbSyncType.Visible = True
        gbSyncType.Width = 325
        gbSyncType.Height = 83
        Gb_SettingCtrl.Width = 325
        Gb_SettingCtrl.Height = 47
        gbSyncType.Location = New Point(159, 18)
        Gb_SettingCtrl.Location = New Point(159, 93)
        btn_SaveSettings.Location = New Point(110, 11)
        btn_exitSettings.Location = New Point(167, 11)

        rdAutoSync.Focus()
    End Sub
    ''' <summary>
    ''' Call this before showing a panel, so only one group is visible at a time. The Download,
    ''' Minimize and Close buttons stay disabled until CheckTpSettings finds the settings it needs.
    ''' </summary>
    Private Sub HideGroupBox()
        gbSyncType.Visible = False
        Gb_SettingCtrl.Visible = False
        Gb_ZOMEDS.Visible = False
        GB_Csquare.Visible = False
        GB_Medics.Visible = False

        btnDownload.Enabled = False
        btnMinimize.Enabled = False
        btnClose.Enabled = False
    End Sub
    ''' <summary>
    ''' Loads the stored settings for one integration type into the panel text boxes and shows that
    ''' type's panel; only ZOMEDS and C2 get a panel here. PHR returns True right after
    ''' HideGroupBox, so the buttons stay disabled. Any exception is written to
    ''' Errlog_&lt;type&gt;.txt and returns False.
    ''' </summary>
    Private Function UpdateTpSettings(ByVal lUtype As String) As Boolean
        Dim lReader As OleDb.OleDbDataReader
        Dim lConnected As Boolean = False

        HideGroupBox()
        Try
            If lUtype.ToUpper = "PHR" Then
                lConnected = True
                Return True
            End If

            If lUtype.ToUpper = "ZOMEDS" Then
                ' ZOMEDS keeps its settings in three rows with fixed TPName values, so it is
                ' fetched by exact names rather than by a pattern.
                lReader = gda.ExecuteDataReader("select * from tpsettings where TPName in ('ZOMEDSOrder','ZOMEDSOrderStatus','ZOMEDSInvoice') ")
            Else
                ' Other types match by substring, so "C2" matches any TPName containing C2. Each
                ' quote is doubled so that a name with an apostrophe stays inside the SQL literal.
                lReader = gda.ExecuteDataReader("select * from tpsettings where TPName like '%" & lUtype.Replace("'", "''") & "%'")
            End If

            If lReader.HasRows Then
                lConnected = False
                While lReader.Read
                    If lReader("TPname") = "ZOMEDSOrder" Then
                        txt_VenZO.Text = lReader("AuthToken").ToString
                        ' Every ZOMEDS row writes the distributor ID box, so the value from the
                        ' last row read is the one shown.
                        txt_DistIDZO.Text = lReader("StoreId").ToString
                        txt_OrdTokenZO.Text = lReader("Token").ToString
                    End If
                    If lReader("TPname") = "ZOMEDSOrderStatus" Then
                        txt_OrdStatusUrlZO.Text = lReader("AuthToken").ToString
                        txt_DistIDZO.Text = lReader("StoreId").ToString
                        txt_OrdStatusTokenZO.Text = lReader("Token").ToString
                    End If
                    If lReader("TPname") = "ZOMEDSInvoice" Then
                        txt_InvoiceUrlZO.Text = lReader("AuthToken").ToString
                        txt_DistIDZO.Text = lReader("StoreId").ToString
                        txt_InvoiceTokenZO.Text = lReader("Token").ToString
                    End If
                End While
            End If
            lReader.Close()
            If lUtype.ToUpper = "ZOMEDS" Then
                ZomedsSettings()
            ElseIf lUtype.ToUpper = "C2" Then
                CSquareSettings()
            End If
            Application.DoEvents()
            Me.Show()
            Me.WindowState = FormWindowState.Normal
            Me.BringToFront()
            Return True
        Catch ex As Exception
            CreateTextFile("Errlog_" & lUtype & ".txt", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' With lLoad, only the sync-type panel is shown and lConnected stays False, so the form is
    ''' just displayed. Otherwise each comma-separated entry of gUserType is checked in order. PHR
    ''' and FTP need no stored row. The first type without a row stops the loop, cancels the worker
    ''' and shows its panel. For example, "PHR,C2" with no C2 row opens the C2 panel and leaves the
    ''' buttons disabled.
    ''' </summary>
    Private Sub CheckTpSettings(Optional ByVal lLoad As Boolean = False)
        Dim lReader As OleDb.OleDbDataReader
        Dim lConnected As Boolean = False
        HideGroupBox()
        If lLoad Then
            SyncTypeSettings()
        Else
            ' Entries are compared as they are, untrimmed, so the split must yield the exact names
            ' the checks below expect.
            For Each lUtype As String In gUserType.Split(",")
                Try
                    If lUtype.ToUpper = "PHR" Or lUtype.ToUpper = "FTP" Then
                        lConnected = True
                        Continue For
                    End If

                    If lUtype.ToUpper = "ZOMEDS" Then
                        lReader = gda.ExecuteDataReader("select * from tpsettings where TPName in ('ZOMEDSOrder','ZOMEDSOrderStatus','ZOMEDSInvoice') ")
                    Else
                        lReader = gda.ExecuteDataReader("select * from tpsettings where TPName like '%" & lUtype.Replace("'", "''") & "%'")
                    End If

                    If lReader.HasRows = False Then
                        lReader.Close()
                        ' CancelAsync only asks BackgroundWorker1 to stop. Its own loop must check
                        ' CancellationPending to actually end.
                        Me.BackgroundWorker1.CancelAsync()
                        lConnected = False
                        If lUtype.ToUpper = "ZOMEDS" Then
                            ZomedsSettings()
                        ElseIf lUtype.ToUpper = "C2" Then
                            CSquareSettings()
                        ElseIf lUtype.ToUpper = "MEDICS" Then
                            MedicsSettings()
                        End If
                        Application.DoEvents()
                        Me.Show()
                        Me.WindowState = FormWindowState.Normal
                        Me.BringToFront()

                        Exit For
                    Else
                        lReader.Close()
                        lConnected = True
                    End If

                Catch ex As Exception
                    CreateTextFile("Errlog_" & lUtype & ".txt", ex.Message)
                End Try
            Next
        End If
        ' Reached with lConnected True only if the last type checked had its settings or needed
        ' none. The buttons are then re-enabled and TimerAPI starts firing every 5000 ms.
        If lConnected Then
            btnDownload.Enabled = True
            btnMinimize.Enabled = True
            btnClose.Enabled = True
            Switch(True, "")
            ShowNotify("Connection Established for Synchronization ! ", 25000)
            TimerAPI.Interval = 5000
            TimerAPI.Start()
            CheckForIllegalCrossThreadCalls = False
        Else
            Me.Show()
        End If


    End Sub
    ''' <summary>
    ''' Turns each row into a column-name-to-value dictionary and serializes the list as a JSON
    ''' array. A table with columns Id and Name and one row (1, "A") gives [{"Id":1,"Name":"A"}]. An
    ''' empty table gives [].
    ''' </summary>
    Public Function ConvertToJSON(ByVal dt As DataTable) As String
        Dim rows As List(Of Dictionary(Of String, Object)) = (From row As DataRow In dt.AsEnumerable() Select dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) row(col))).ToList()
        Dim serializer As JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
        Return serializer.Serialize(rows)
    End Function

    ''' <summary>
    ''' Writes a value named gAppName under the current user's Run key, so Windows starts the
    ''' program at logon. DeleteValue with False does not throw when the value is absent. The quotes
    ''' keep an executable path that contains spaces as one command.
    ''' </summary>
    Public Sub AddRegistry()
        Dim regRunKey As Microsoft.Win32.RegistryKey
        regRunKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        regRunKey.DeleteValue(gAppName, False)
        regRunKey.CreateSubKey(gAppName, Microsoft.Win32.RegistryKeyPermissionCheck.Default)
        regRunKey.SetValue(gAppName, ControlChars.Quote & Application.ExecutablePath() & ControlChars.Quote)
        regRunKey.Close()
    End Sub
    ''' <summary>
    ''' Copies the input through a DeflateStream in chunks of up to BufferSize bytes and stops when
    ''' Read returns 0. leaveOpen True keeps outputStream usable after the Using block disposes the
    ''' deflater, which writes the final block. The stream is then rewound, so the caller reads from
    ''' the first compressed byte.
    ''' </summary>
    Public Shared Function Compress(inputStream As Stream) As Stream
        Dim outputStream As MemoryStream = New MemoryStream()

        Using deflate As New System.IO.Compression.DeflateStream(outputStream, System.IO.Compression.CompressionMode.Compress, True)
            Dim buffer As Byte() = New Byte(BufferSize) {}
            Dim nRead As Integer = 1

            While nRead > 0
                nRead = inputStream.Read(buffer, 0, BufferSize)
                deflate.Write(buffer, 0, nRead)
            End While
        End Using

        outputStream.Seek(0L, SeekOrigin.Begin)
        Return outputStream
    End Function

    ''' <summary>
    ''' The reverse of Compress, with the same chunked loop. leaveOpen True leaves the caller's
    ''' inputStream open, and the result is rewound to position 0.
    ''' </summary>
    Public Shared Function Decompress(inputStream As Stream) As Stream
        Dim outputStream As MemoryStream = New MemoryStream()

        Using deflate As New System.IO.Compression.DeflateStream(inputStream, System.IO.Compression.CompressionMode.Decompress, True)
            Dim buffer As Byte() = New Byte(BufferSize) {}
            Dim nRead As Integer = 1

            While nRead > 0
                nRead = deflate.Read(buffer, 0, BufferSize)
                outputStream.Write(buffer, 0, nRead)
            End While
        End Using

        outputStream.Seek(0L, SeekOrigin.Begin)
        Return outputStream
    End Function
    ''' <summary>
    ''' Deletes .json and .txt files under ErrLog and its subfolders. The cutoff is two days ago,
    ''' passed through a DateFormat string, so it keeps only the precision that format has. A
    ''' missing ErrLog folder makes GetFiles throw, and that is swallowed, so nothing is deleted.
    ''' </summary>
    Private Sub DeleteOldLogFiles()
        Try
            Dim source As String = My.Application.Info.DirectoryPath & "\ErrLog"
            Dim FileList As New List(Of String)
            Dim FileExtList As String() = {"*.json", "*.txt"}
            Dim dtCfil As DateTime
            Dim dtLfil As DateTime
            Dim delDt As DateTime = Convert.ToDateTime(DateTime.Now.AddDays(-2).ToString(DateFormat))

            For Each Type As String In FileExtList
                FileList.AddRange(Directory.GetFiles(source, "*" & Type, SearchOption.AllDirectories).ToList())
            Next

            For Each fn As String In FileList
                dtCfil = File.GetCreationTime(fn)
                dtLfil = File.GetLastWriteTime(fn)
                Try
                    ' Either timestamp older than the cutoff is enough, so a file created three
                    ' days ago but written today is still deleted. The inner Try lets one locked
                    ' file fail without stopping the rest.
                    If dtCfil < delDt Or dtLfil < delDt Then
                        File.Delete(fn)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sends ReqString and returns the trimmed reply body, which is also kept in mStrResponse;
    ''' mStatusCode holds the status. An error reply returns its body too, with mResError set.
    ''' Exceptions other than a WebException that carries a response reach the caller.
    ''' </summary>
    Public Function PostRequest(ByVal ReqURL As String, Optional ByVal ReqString As String = "", Optional ByVal CName As String = "") As String
        Dim requestStream As Stream

        Dim responseText As StreamReader
        Dim request As HttpWebRequest

        mStatusCode = 0
        Try
            System.Net.ServicePointManager.SecurityProtocol = (SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11)

            ' For AIOCD, a non-empty body is ASCII-encoded, deflated, Base64-encoded and wrapped
            ' as {"Content":"..."}, and that wrapper is sent in place of the original text.
            If ReqString <> "" AndAlso CName = "AIOCD" Then
                Dim compressedData As Byte()
                Using inputData As New MemoryStream(Encoding.ASCII.GetBytes(ReqString))
                    Dim compressedStream As Stream = Compress(inputData)
                    ' Compress returns a MemoryStream rewound to 0, so this single Read fills the
                    ' whole array.
                    compressedData = New Byte(CInt(compressedStream.Length) - 1) {}
                    compressedStream.Read(compressedData, 0, compressedData.Length)
                End Using
                ReqString = "{""Content"":""" & Convert.ToBase64String(compressedData) & """}"
            End If

            request = CType(WebRequest.Create(ReqURL), HttpWebRequest)
            request.Timeout = 500000

            request.ContentType = "application/json"

            request.Method = "POST"
            ' RETAILIO and OG are matched case-sensitively; the remaining names are upper-cased
            ' before comparing. SELTEVEL also switches the method to PUT.
            If CName = "RETAILIO" Or CName = "OG" Then
                request.Headers.Add("source", "api-client")
                request.Headers.Add("version", "1.0.0")
                request.Headers.Add("Authorization", "Bearer " & mToken)
            Else
                If CName.ToUpper = "PHR" Then
                    request.Headers.Add("BILLINGSOFTWAREAPIKEY", mAuth)
                    request.Headers.Add("DISTRIBUTORAPIKEY", mUserID)
                ElseIf CName.ToUpper = "SELTEVEL" Then
                    request.Headers.Add("x-auth-token", mAuth)
                    request.Method = "PUT"
                ElseIf CName.ToUpper = "WN" Then
                    request.ContentType = "application/json"
                    request.Accept = "application/json"
                ElseIf CName.ToUpper = "PROMPT" Then
                    request.ContentType = "application/json"
                    request.Headers.Add("X-Developer-Id", mDeveloperID)
                    request.Headers.Add("X-Developer-Key", mAuth)
                ElseIf CName.ToUpper = "KEIMD" Then
                    request.Headers.Add("Authorization", mAuth)
                ElseIf CName.ToUpper = "MEDLEY" Then
                    request.ContentType = "application/json"
                Else
                    ' The fallback sends the token as it is, without a "Bearer " prefix, and only
                    ' when one is set.
                    If mToken <> "" Then
                        request.Headers.Add("Authorization", mToken)
                    End If
                End If
            End If

            requestStream = request.GetRequestStream()
            ' Disposing the writer flushes the body and closes the request stream. This must
            ' finish before GetResponse. The writer encodes as UTF-8.
            Using writer As StreamWriter = New StreamWriter(requestStream)
                writer.Write(ReqString)
            End Using

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                ' Only non-error statuses get here; for 4xx and 5xx, GetResponse throws a
                ' WebException, which is handled below.
                mStatusCode = response.StatusCode

                responseText = New StreamReader(response.GetResponseStream)
                Try
                    mStrResponse = responseText.ReadToEnd().Trim()
                Catch

                Finally
                    responseText.Close()
                End Try
            End Using
        Catch ex As WebException


            ' Error replies (4xx, 5xx) land here. Their body is returned just like a success body,
            ' so only CheckStatusErr on mStatusCode tells the two apart. Without a reply (timeout,
            ' refused connection) the WebException itself goes to the caller.
            If ex.Response Is Nothing Then Throw
            mStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
            mResError = True

            Dim responseServerReader As StreamReader = New StreamReader(ex.Response.GetResponseStream())
            Try
                mStrResponse = responseServerReader.ReadToEnd()
            Catch

            Finally
                responseServerReader.Close()

            End Try
        End Try
        Return mStrResponse.Trim
    End Function
    ''' <summary>
    ''' Like PostRequest, but the caller chooses the HTTP method and the reply comes back untrimmed.
    ''' Writing the body happens outside the Try, so a failure to connect there goes straight to the
    ''' caller.
    ''' </summary>
    Function methodRequest(ByVal url As String, ByVal reqString As String, Optional ByVal lReqMethod As String = "POST", Optional ByVal lUtype As String = "") As String
        mStatusCode = 0

        System.Net.ServicePointManager.SecurityProtocol = (SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12)

        Dim _formData As Byte()
        Dim _request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        _request.Method = lReqMethod

        ' OG, KEIMD and PROMPT match case-sensitively, CSquare and WN after trimming, and SELTEVEL in
        ' any case. Unmatched types post form-encoded data.
        If lUtype = "OG" Then
            _request.ContentType = "application/json"
            _request.Headers.Add("Authorization", "Bearer " & mToken)
        ElseIf lUtype = "KEIMD" Then
            _request.ContentType = "application/json"
            If mToken <> "" Then
                _request.Headers.Add("Authorization", "Bearer " & mToken)
            End If
        ElseIf lUtype.Trim = "CSquare" Then
            _request.ContentType = "application/json"
        ElseIf lUtype.Trim = "WN" Then
            _request.ContentType = "application/json"
            _request.Accept = "application/json"
        ElseIf lUtype.ToUpper = "SELTEVEL" Then
            _request.Headers.Add("x-auth-token", mAuth)
        ElseIf lUtype = "PROMPT" Then
            _request.ContentType = "application/json"
            _request.Headers.Add("X-Developer-Id", mDeveloperID)
            _request.Headers.Add("X-Developer-Key", mAuth)
        Else
            ' Unmatched types send form-encoded bodies, so reqString must already be in
            ' key=value&key=value form.
            _request.ContentType = "application/x-www-form-urlencoded"
            If mToken <> "" Then
                _request.Headers.Add("Authorization", mToken)
            End If
        End If
        _request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/43.0.2357.134 Safari/537.36"
        _request.Timeout = 600000
        ' ContentLength counts bytes, not characters: "é" is one character but two UTF-8 bytes, so
        ' the length is taken from the encoded array.
        _formData = Encoding.UTF8.GetBytes(reqString)
        _request.ContentLength = _formData.Length

        Using _stream As Stream = _request.GetRequestStream()
            _stream.Write(_formData, 0, _formData.Length)
        End Using
        If IsDBNull(_request) Then
            Throw New ArgumentNullException("request")
        End If

        Try
            Using resp As System.Net.WebResponse = _request.GetResponse()
                mStatusCode = CType(resp, System.Net.HttpWebResponse).StatusCode
                Dim responseText As StreamReader = New StreamReader(resp.GetResponseStream)
                Try
                    mStrResponse = responseText.ReadToEnd()
                Catch
                Finally
                    responseText.Close()
                End Try
            End Using
        Catch ex As System.Net.WebException
            ' As in PostRequest, a WebException without a reply is rethrown. An error reply sets
            ' mStatusCode and mResError and keeps its body.
            If ex.Response Is Nothing Then Throw
            mStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
            mResError = True

            Dim responseServerReader As StreamReader = New StreamReader(ex.Response.GetResponseStream())
            Try
                mStrResponse = responseServerReader.ReadToEnd()
            Catch

            Finally

                responseServerReader.Close()
            End Try

        End Try

        ' This is the body from either the success or the error branch; the caller separates them
        ' with CheckStatusErr.
        Return mStrResponse
    End Function
End Class
