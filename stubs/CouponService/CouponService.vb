' Stand-in for the deposit-refund system's POS receipt SOAP service, which can't be had here. It
' answers Redeem2 and CancelRedeem envelopes as BCRS.vb sends them, on 127.0.0.1, for the coupons
' the machines issued (a data file: barcode and deposit in cents, one a line), and keeps which of
' them are redeemed for as long as it runs. It compresses its answer when the request accepts gzip.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text

Public Module CouponService

    ''' <summary>Arguments: port, user, password, coupon file.</summary>
    Public Sub Main(args As String())
        Dim deposits = File.ReadAllLines(args(3)).Select(Function(l) l.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)).
            Where(Function(f) f.Length = 2).ToDictionary(Function(f) f(0), Function(f) CInt(f(1)))
        Dim redeemed As New HashSet(Of String)
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"Coupon service on http://127.0.0.1:{args(0)}/ with {deposits.Count} coupons")
        Do
            Dim context = listener.GetContext()
            Try
                Dim bytes = Encoding.UTF8.GetBytes(Answer(XElement.Load(context.Request.InputStream), args(1), args(2), deposits, redeemed).ToString())
                context.Response.ContentType = "text/xml; charset=utf-8"
                Dim body = context.Response.OutputStream
                If If(context.Request.Headers("Accept-Encoding"), "").Contains("gzip") Then
                    context.Response.AddHeader("Content-Encoding", "gzip")
                    body = New GZipStream(body, CompressionMode.Compress)
                End If
                body.Write(bytes, 0, bytes.Length)
                body.Close()
            Catch ex As Exception
                context.Response.StatusCode = 500
                Console.WriteLine($"Bad request: {ex.Message}")
            End Try
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>The answer to one envelope: a refusal has a non-zero httpStatusCode that says why.</summary>
    Private Function Answer(envelope As XElement, user As String, password As String, deposits As Dictionary(Of String, Integer), redeemed As HashSet(Of String)) As XElement
        Dim soap = envelope.Name.Namespace
        Dim request = envelope.Element(soap + "Body").Elements.First()
        Dim operation = request.Name.LocalName
        Dim barcode = request.Element("barcode")?.Value
        Dim token = envelope.Descendants.FirstOrDefault(Function(e) e.Name.LocalName = "UsernameToken")
        Dim status = 0, text = "", deposit = 0
        If token Is Nothing OrElse token.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Username")?.Value <> user OrElse
           token.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Password")?.Value <> password Then
            status = 401 : text = "Invalid user or password"
        ElseIf barcode Is Nothing OrElse Not deposits.TryGetValue(barcode, deposit) Then
            status = 404 : text = $"Unknown coupon '{barcode}'"
        ElseIf operation = "Redeem2" Then
            If redeemed.Add(barcode) Then text = "Coupon redeemed" Else status = 409 : text = "Coupon already redeemed"
        ElseIf operation = "CancelRedeem" Then
            If redeemed.Remove(barcode) Then text = "Redemption cancelled" Else status = 409 : text = "Coupon is not redeemed"
        Else
            status = 400 : text = $"Unknown operation '{operation}'"
        End If
        Console.WriteLine($"{operation} {barcode}: {status} {text}")
        Dim service = request.Name.Namespace
        Return New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "s", soap.NamespaceName),
            New XElement(soap + "Body", New XElement(service + (operation & "Response"),
                New XElement(service + "httpStatusCode", status), New XElement(service + "statusText", text),
                If(status = 0, New XElement(service + "deposit", deposit), Nothing))))
    End Function

End Module
