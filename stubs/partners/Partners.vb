' STAND-IN for the partner platforms (AIOCD, C2, WN, PROMPT, KEIMD, MEDICS, MEDLEY, OG) and for
' the internet check, which can't be had here. One HTTP server (HttpListener) on the given prefix.
' Usage: mono Partners.exe FOLDER [PREFIX]   (PREFIX defaults to http://*:80/)
' FOLDER holds what a tester or test gives it:
'   AIOCD.txt   pipe-separated order lines, a header line first (BuyerCode|OrderNo|...|BatchId|...)
'   C2.json     [{"c2RefNo","orderDate","custCode","itemDetails":[{"itemCode","itemQty"}]}]
'   WN.json     [{"distributorId","invoiceNo","invoiceDate","ccode","orderLineList":[{"productId","qty"}]}]
'   <PARTNER>.auth  optional Name=Value lines: a query parameter or header of that name must have
'               that value (for WN and MEDICS, on the token request; their other calls need the token)
' An acknowledged order is taken out of its file. Every body received is appended to
' FOLDER/received/<PARTNER>.txt (AIOCD uploads decoded) for a tester to read.
' The partner is told by the host (api.smartstockist.in AIOCD, connect.liveconnect.in C2,
' pilsearch.com WN) or else by the first path segment (http://127.0.0.1/PROMPT/...).
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Serves one request at a time: Main takes each context, lets Handle build the reply text and
''' status, and sends the reply as JSON, turning any exception into a 500 whose body is the
''' exception message. Handle logs a non-empty body before any check, so refused calls are recorded
''' too. It then guards WN and MEDICS with the token kept in mTokens, and every other partner with
''' its optional .auth file. For WN and MEDICS a token call must come first, and each token call
''' issues a fresh token that replaces the last. Order data lives only in the files under mDir, read
''' on every call, so a test can rewrite them between passes.
''' </summary>
Module Partners

    Private mDir As String
    Private mTokens As New Dictionary(Of String, String)
    Private Const AiocdHeader As String = "BuyerCode|OrderNo|OrderBy|ProductCode|OrderDate|Quantity|FreeQuantity|BatchId|Remarks"

    Sub Main(ByVal args() As String)
        mDir = Path.GetFullPath(args(0))
        Directory.CreateDirectory(Path.Combine(mDir, "received"))
        Dim lListener As New HttpListener
        lListener.Prefixes.Add(If(args.Length > 1, args(1), "http://*:80/"))
        lListener.Start()
        Console.WriteLine("partner stand-in on " & lListener.Prefixes.First & " serving " & mDir)
        While True
            Dim lContext As HttpListenerContext = lListener.GetContext()
            Dim lStatus As Integer = 200, lReply As String = ""
            Try
                lReply = Handle(lContext.Request, lStatus)
            Catch ex As Exception
                lStatus = 500
                lReply = ex.Message
            End Try
            Dim lBytes As Byte() = Encoding.UTF8.GetBytes(lReply)
            lContext.Response.StatusCode = lStatus
            lContext.Response.ContentType = "application/json"
            lContext.Response.OutputStream.Write(lBytes, 0, lBytes.Length)
            lContext.Response.Close()
        End While
    End Sub

    Private Function Handle(ByVal lRequest As HttpListenerRequest, ByRef lStatus As Integer) As String
        Dim lBody As String = New StreamReader(lRequest.InputStream).ReadToEnd()
        Dim lHost As String = lRequest.Url.Host.ToLower
        Dim lPath As String = lRequest.Url.AbsolutePath
        If lHost.EndsWith("google.com") Then Return "ok"
        Dim lPartner As String = If(lHost = "api.smartstockist.in", "AIOCD", If(lHost = "connect.liveconnect.in", "C2", If(lHost = "pilsearch.com", "WN", lPath.Split("/"c)(1).ToUpper)))
        If lPartner = "AIOCD" AndAlso lBody.Contains("""Content""") Then lBody = Inflate(JObject.Parse(lBody)("Content").ToString)
        If lBody <> "" Then File.AppendAllText(Path.Combine(mDir, "received", lPartner & ".txt"), lRequest.HttpMethod & " " & lRequest.Url.PathAndQuery & vbLf & lBody & vbLf)

        Dim lIsTokenCall As Boolean = lPath.EndsWith("/oauth/token") OrElse lPath.EndsWith("/authtoken/create")
        If (lPartner = "WN" OrElse lPartner = "MEDICS") AndAlso Not lIsTokenCall Then
            Dim lGiven As String = If(lRequest.QueryString("access_token"), lRequest.QueryString("authToken"))
            If Not mTokens.ContainsKey(lPartner) OrElse lGiven <> mTokens(lPartner) Then Return Refuse(lStatus)
        ElseIf Not Authorised(lPartner, lRequest) Then
            Return Refuse(lStatus)
        End If
        If lIsTokenCall Then
            mTokens(lPartner) = Guid.NewGuid.ToString("N")
            Return If(lPartner = "WN", New JObject From {{"access_token", mTokens(lPartner)}}, New JObject From {{"data", New JObject From {{"authToken", mTokens(lPartner)}}}}).ToString
        End If

        Select Case lPartner
            Case "AIOCD"
                If lPath.EndsWith("/SalesOrders") Then Return JsonConvert.SerializeObject(Deflate(ReadOrders("AIOCD.txt", AiocdHeader)))
                If lPath.EndsWith("/ConfirmDownload") Then ForgetAiocdBatch(lRequest.QueryString("BatchID"))
                If lPath.EndsWith("/Invoices") Then Return "{""Status"":""Success""}"
                Return """Success"""
            Case "C2"
                Dim lOrders As JArray = JArray.Parse(ReadOrders("C2.json", "[]"))
                Select Case lRequest.QueryString("type")
                    Case "orderList"
                        Return New JObject From {{"response", New JObject From {{"result", New JArray(lOrders.Select(Function(o) New JObject From {{"c2RefNo", o("c2RefNo")}, {"orderDate", o("orderDate")}, {"custCode", o("custCode")}}))}}}}.ToString
                    Case "orderDownload"
                        Dim lWanted As List(Of String) = Values(lBody, "c2RefNo")
                        Return New JObject From {{"response", New JObject From {{"result", New JObject From {{"validOrders", New JArray(lOrders.Where(Function(o) lWanted.Contains(o("c2RefNo").ToString)).Select(Function(o) New JObject From {{"itemDetails", o("itemDetails")}}))}}}}}}.ToString
                    Case "orderDownloadUpdate"
                        Forget("C2.json", lOrders, "c2RefNo", Values(lBody, "c2RefNo"))
                End Select
                Return "{""response"":{""result"":""success""}}"
            Case "WN"
                Dim lOrders As JArray = JArray.Parse(ReadOrders("WN.json", "[]"))
                If lPath.Contains("/api/orders/") Then Return lOrders.ToString
                If lPath.Contains("/api/orders-response/") Then Forget("WN.json", lOrders, "invoiceNo", Values(lBody, "invoiceNo"))
                Return "{""status"":""success""}"
            Case "PROMPT", "KEIMD", "MEDICS", "MEDLEY", "OG"
                Return "{""status"":""success""}"
        End Select
        lStatus = 404
        Return "{""error"":""not found""}"
    End Function

    Private Function Refuse(ByRef lStatus As Integer) As String
        lStatus = 401
        Return "{""error"":""unauthorized""}"
    End Function

    Private Function Authorised(ByVal lPartner As String, ByVal lRequest As HttpListenerRequest) As Boolean
        Dim lFile As String = Path.Combine(mDir, lPartner & ".auth")
        If Not File.Exists(lFile) Then Return True
        For Each lLine As String In File.ReadAllLines(lFile).Where(Function(l) l.Contains("="))
            Dim lName As String = lLine.Substring(0, lLine.IndexOf("=")).Trim, lValue As String = lLine.Substring(lLine.IndexOf("=") + 1).Trim
            Dim lGiven As String = If(lRequest.QueryString(lName), lRequest.Headers(lName))
            If lGiven IsNot Nothing AndAlso lGiven <> lValue Then Return False
        Next
        Return True
    End Function

    Private Function ReadOrders(ByVal lFile As String, Optional ByVal lEmpty As String = "") As String
        Dim lPath As String = Path.Combine(mDir, lFile)
        Return If(File.Exists(lPath), File.ReadAllText(lPath), lEmpty)
    End Function

    ''' <summary>
    ''' Every value of the named key in a JSON body, at any depth.
    ''' </summary>
    Private Function Values(ByVal lBody As String, ByVal lKey As String) As List(Of String)
        Return JToken.Parse(lBody).SelectTokens("$.." & lKey).Select(Function(t) t.ToString).ToList
    End Function

    Private Sub Forget(ByVal lFile As String, ByVal lOrders As JArray, ByVal lKey As String, ByVal lDone As List(Of String))
        File.WriteAllText(Path.Combine(mDir, lFile), New JArray(lOrders.Where(Function(o) Not lDone.Contains(o(lKey).ToString))).ToString)
    End Sub

    Private Sub ForgetAiocdBatch(ByVal lBatchId As String)
        Dim lLines As String() = ReadOrders("AIOCD.txt", AiocdHeader).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If lLines.Length = 0 Then Exit Sub
        Dim lColumn As Integer = Array.IndexOf(lLines(0).Split("|"c), "BatchId")
        File.WriteAllLines(Path.Combine(mDir, "AIOCD.txt"), lLines.Where(Function(l, i) i = 0 OrElse l.Split("|"c)(lColumn) <> lBatchId))
    End Sub

    ''' <summary>
    ''' AIOCD's encoding: raw deflate, then base64.
    ''' </summary>
    Private Function Deflate(ByVal lText As String) As String
        Using lOut As New MemoryStream
            Using lZip As New DeflateStream(lOut, CompressionMode.Compress, True)
                Dim lBytes As Byte() = Encoding.ASCII.GetBytes(lText)
                lZip.Write(lBytes, 0, lBytes.Length)
            End Using
            Return Convert.ToBase64String(lOut.ToArray)
        End Using
    End Function

    Private Function Inflate(ByVal lBase64 As String) As String
        Using lZip As New DeflateStream(New MemoryStream(Convert.FromBase64String(lBase64)), CompressionMode.Decompress)
            Return New StreamReader(lZip, Encoding.ASCII).ReadToEnd()
        End Using
    End Function

End Module
