' Validates deposit-coupon barcodes and redeems or cancels them against a SOAP web service,
' turning each reply into a BCRSResponse. Each public method first checks TypeCodeReference. It
' then matches the barcode against a fixed 22-digit pattern and passes the barcode and its
' five-digit value to a private worker. Each worker posts a SOAP envelope carrying a WS-Security
' username token plus the POS, store and chain values set in the constructor. It accepts the reply
' only when httpStatusCode is "0" and the returned deposit equals the coupon value. Workers never
' throw: they hand any exception back through a ByRef argument, which the caller rethrows so its
' own Catch builds the failure response.
Imports TELLERIO.DAL.DataAccess
Imports System.Xml.Linq
Imports NORVORA.J2Logs.modLog
Imports NORVORA.J2Errors
Imports System.Net
Imports System.IO
Imports System.Net.Security
Imports System.Text
Imports System.Xml
Imports System.Security
Imports System.Xml.XPath
Imports NORVORA.ErrorsExtensions
Imports NORVORA.StringExtensions
Imports NORVORA.DateTimeExtensions
Imports NORVORA.XElementExtensions
Imports TELLERIO.DAL
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions

Public Class BCRS

    ''' <summary>
    ''' Credentials and endpoint are set only through the constructor; every request is posted to
    ''' APIEndpoint, and GetSecurityHeader escapes the name and password before they go into the
    ''' header.
    ''' </summary>
    Private Property APIClientName As String = ""
    Private Property APIClientPassword As String = ""
    Private Property APIEndpoint As String = ""
    ''' <summary>
    ''' The public methods only check that this is non-empty before any request is sent; its value
    ''' is not otherwise read here.
    ''' </summary>
    Public Property TypeCodeReference As String = "@NBCRSREFUND"

    Private _APIStore As String = ""
    Public Property APIStore As String
        Get
            Return _APIStore
        End Get
        Set(value As String)
            ' Strips line feeds, carriage returns and spaces, so " 12 3" & vbCrLf becomes "123";
            ' tabs are kept, and a Nothing value throws because Replace is called on it.
            _APIStore = value.Replace(vbLf, "").Replace(vbCr, "").Replace(" ", "")
        End Set
    End Property

    Private _APIChain As String = ""
    Public Property APIChain As String
        Get
            Return _APIChain
        End Get
        Set(value As String)
            ' Same stripping as APIStore; the result is placed verbatim into the chain element of
            ' every envelope.
            _APIChain = value.Replace(vbLf, "").Replace(vbCr, "").Replace(" ", "")
        End Set
    End Property

    ''' <summary>
    ''' Sent as the POS element of every envelope.
    ''' </summary>
    Public Property APIBCRSRegistrationNumber As String = ""

    Public Sub New(ByVal APIClientName As String, ByVal APIClientPassword As String, ByVal APIEndpoint As String, ByVal APIStore As String, ByVal APIChain As String, ByVal APIBCRSRegistrationNumber As String)
        Me.APIClientName = APIClientName
        Me.APIClientPassword = APIClientPassword
        Me.APIEndpoint = APIEndpoint
        ' Store and chain are assigned through their properties so the whitespace stripping
        ' applies, which means both arguments must be non-Nothing.
        Me.APIStore = APIStore
        Me.APIChain = APIChain
        Me.APIBCRSRegistrationNumber = APIBCRSRegistrationNumber
    End Sub

    ''' <summary>
    ''' Returns a failed BCRSResponse rather than throwing. A barcode that does not fit the pattern
    ''' skips the service call and returns the default-constructed BCRSResponse unchanged. Here
    ''' ErrorMessage carries GetFullErrorMessage(True).
    ''' </summary>
    Public Function RedeemDepositCoupon(ByVal strBarCode As String) As BCRSResponse
        Dim oBCRS As New BCRSResponse()
        Dim oError As Exception = Nothing

        Try

            Trace.WriteLine("Redeeming Deposit Coupon!", "BCRS")

            If Me.TypeCodeReference.IsNullOrEmpty Then Throw New System.Exception("Type/Code Reference is not set!")

            ' Anchored pattern: "980", an 8-digit sequence, a 5-digit value and a 6-digit RVM
            ' group, with nothing else allowed. For example "980" & "00001234" & "00250" &
            ' "123456" gives Value "00250".
            Dim oRegEx As New Regex("^(?<Prefix>980)(?<Sequence>[0-9]{8})(?<Value>[0-9]{5})(?<RVM>[0-9]{6})$")

            Dim oMatch As Match = oRegEx.Match(strBarCode)

            If oMatch.Success Then

                Trace.WriteLine("Regex Match Successful", "BCRS")

                Dim strValue = oMatch.Groups("Value").Value

                Trace.WriteLine(String.Format("Validating Coupon Value: '{0}'", strValue), "BCRS")

                ' GetBCRSResponse runs before the error check. It gets whatever element the worker
                ' parsed, or Nothing if the failure came before parsing. When oError is set, the
                ' Catch replaces its result.
                oBCRS = BCRSResponse.GetBCRSResponse(Redeem2(strBarCode, strValue, oError))
                If oError IsNot Nothing Then Throw oError

            End If

        Catch ex As Exception
            ' Value 0, Success False and Error True mark every failure, including a non-"0" status
            ' or a mismatched deposit.
            oBCRS = New BCRSResponse With {.Value = 0, .Success = False, .Error = True, .ErrorMessage = ex.GetFullErrorMessage(True)}
        End Try

        Return oBCRS

    End Function

    ''' <summary>
    ''' Same rules as RedeemDepositCoupon, whose progress also goes to Trace under the "BCRS" category.
    ''' ErrorMessage holds only ex.Message, while the full chain is traced.
    ''' </summary>
    Public Function RedeemDepositCouponVFP(ByVal strBarCode As String) As BCRSResponse
        ' The raw barcode is traced before validation, so malformed codes appear in the trace too.
        Trace.WriteLine(String.Format("Redeeming Deposit Coupon '{0}' ...", strBarCode), "BCRS")
        Dim oBCRS As New BCRSResponse()
        Dim oError As Exception = Nothing

        Try

            If Me.TypeCodeReference.IsNullOrEmpty Then Throw New System.Exception("Type/Code Reference is not set!")

            Dim oRegEx As New Regex("^(?<Prefix>980)(?<Sequence>[0-9]{8})(?<Value>[0-9]{5})(?<RVM>[0-9]{6})$")

            Dim oMatch As Match = oRegEx.Match(strBarCode)

            If oMatch.Success Then

                Trace.WriteLine("Bar-code formatted correctly.", "BCRS")

                Dim strValue = oMatch.Groups("Value").Value
                Trace.WriteLine(String.Format("Coupon Value: {0}", strValue), "BCRS")

                ' Uses the VFP worker, which forces TLS 1.2 process-wide and traces the raw reply.
                oBCRS = BCRSResponse.GetBCRSResponse(Redeem2VFP(strBarCode, strValue, oError))
                If oError IsNot Nothing Then Throw oError

            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Error: '{0}' ...", ex.GetFullErrorMessage(True)), "BCRS")
            oBCRS = New BCRSResponse With {.Value = 0, .Success = False, .Error = True, .ErrorMessage = ex.Message}
        End Try

        Return oBCRS

    End Function

    ''' <summary>
    ''' Cancels a redemption with the same validation and error handling as RedeemDepositCouponVFP
    ''' but writes nothing to Trace. A non-matching barcode again returns the default BCRSResponse.
    ''' </summary>
    Public Function CancelRedeemDepositCouponVFP(ByVal strBarCode As String) As BCRSResponse
        Dim oBCRS As New BCRSResponse()
        Dim oError As Exception = Nothing

        Try

            If Me.TypeCodeReference.IsNullOrEmpty Then Throw New System.Exception("Type/Code Reference is not set!")

            Dim oRegEx As New Regex("^(?<Prefix>980)(?<Sequence>[0-9]{8})(?<Value>[0-9]{5})(?<RVM>[0-9]{6})$")

            Dim oMatch As Match = oRegEx.Match(strBarCode)

            If oMatch.Success Then

                Dim strValue = oMatch.Groups("Value").Value

                ' The five-digit value is still passed because the deposit in the cancel reply
                ' must match it too.
                oBCRS = BCRSResponse.GetBCRSResponse(CancelRedeem2VFP(strBarCode, strValue, oError))
                If oError IsNot Nothing Then Throw oError

            End If

        Catch ex As Exception
            oBCRS = New BCRSResponse With {.Value = 0, .Success = False, .Error = True, .ErrorMessage = ex.Message}
        End Try

        Return oBCRS

    End Function

    ''' <summary>
    ''' Returns the Redeem2Response element after CleanUpNS, or Nothing when the failure happens
    ''' before it is parsed. Any exception, whether from the network, the XML, the status or a
    ''' mismatch, lands in oError instead of propagating.
    ''' </summary>
    Private Function Redeem2(ByVal BarCode As String, ByVal CouponValue As String, ByRef oError As Exception) As XElement
        Redeem2 = Nothing

        'http://hovatek.com/forum/thread-25783.html

        Try

            ' Uses CreateWebRequest, so unlike Redeem2VFP no TLS setting is changed here.
            Dim request As HttpWebRequest = CreateWebRequest()

            Dim soapEnvelopeXml As XmlDocument = New XmlDocument()
            ' The barcode is digits only by the caller's pattern and credentials are escaped.
            ' Store, chain and POS are inserted verbatim, so a value containing < or & makes
            ' LoadXml throw into the Catch.
            soapEnvelopeXml.LoadXml(
                    String.Format("
                <s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">
                  <s:Header>
                    {0}
                  </s:Header>
                  <s:Body>
                    <ns1:Redeem2 xmlns:ns1=""http://www.envipco.com/POSReceiptService.wsdl"">
                      <barcode>{1}</barcode>
                      <POS>{2}</POS>
                      <store>{3}</store>
                      <chain>{4}</chain>
                    </ns1:Redeem2>
                  </s:Body>
                </s:Envelope>
                ", GetSecurityHeader(), BarCode, APIBCRSRegistrationNumber, APIStore, APIChain))

            ' Save it to the webRequest
            Using stream As IO.Stream = request.GetRequestStream()
                ' Closing the request stream at the end of this Using completes the upload before
                ' GetResponse is called.
                soapEnvelopeXml.Save(stream)
            End Using

            ' Read the response
            Using response As WebResponse = request.GetResponse()

                Using stream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream())
                    ' Body is matched by local name, ignoring case and namespace prefix, so any
                    ' SOAP envelope prefix is accepted.
                    Dim oResponse = XElement.Parse(stream.ReadToEnd).Elements.Where(Function(f) f.Name.LocalName.Equals("Body", StringComparison.InvariantCultureIgnoreCase))
                    Dim oBCRS = oResponse.DefaultIfEmpty(New XElement(XName.Get("Body", ""), "")).Elements.Where(Function(f) f.Name.LocalName.Equals("Redeem2Response", StringComparison.InvariantCultureIgnoreCase))
                    ' A missing Body or Redeem2Response becomes an empty placeholder. An
                    ' unexpected reply then has no children, httpStatusCode defaults to "99" and
                    ' the thrown message is "Unknown Error". Two Redeem2Response elements make
                    ' Single throw.
                    Redeem2 = oBCRS.DefaultIfEmpty(New XElement(XName.Get("Redeem2Response", ""), "")).Single.CleanUpNS()

                    ' Only the exact string "0" counts as success, so "00" or a missing element
                    ' ("99") fail. statusText, or "Unknown Error", becomes the exception message.
                    Dim strHTTPStatusCode As String = Redeem2.Elements.Where(Function(f) f.Name.LocalName.Equals("httpStatusCode", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("httpStatusCode", ""), "99")).Value
                    If Not strHTTPStatusCode.Equals("0") Then
                        Throw New Exception(Redeem2.Elements.Where(Function(f) f.Name.LocalName.Equals("statusText", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("statusText", ""), "Unknown Error")).Value)
                    Else
                        ' The deposit text is converted to Integer implicitly, so non-numeric text
                        ' throws a cast exception into the Catch. The fallback 999999 exceeds any
                        ' five-digit coupon value (at most 99999), so a missing deposit always
                        ' mismatches.
                        Dim intDeposit As Integer = Redeem2.Elements.Where(Function(f) f.Name.LocalName.Equals("deposit", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("deposit", ""), "999999")).Value
                        ' The comparison is numeric, so deposit "250" matches coupon "00250"
                        ' because CInt("00250") is 250.
                        If Not intDeposit.Equals(CInt(CouponValue.Trim)) Then
                            ' The deposit is read again only for the message, where a missing
                            ' element shows as "ERROR".
                            Throw New Exception(String.Format("Deposit Value '{0}' and Coupon Value '{1}' do not match!", Redeem2.Elements.Where(Function(f) f.Name.LocalName.Equals("deposit", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("deposit", ""), "ERROR")).Value.Trim, CouponValue))
                        End If
                    End If
                End Using

            End Using

        Catch ex As Exception
            oError = ex
        End Try


    End Function

    ''' <summary>
    ''' Builds the POST request used by Redeem2; the VFP workers repeat these settings inline.
    ''' </summary>
    Private Function CreateWebRequest() As HttpWebRequest

        Dim request As HttpWebRequest = CType(WebRequest.Create(Me.APIEndpoint), HttpWebRequest)
        request.Method = "POST"
        request.Headers.Add("Accept-Encoding:gzip,deflate")
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        ' The action parameter is the same fixed text for redeem and cancel; the two operations
        ' differ only in the body element of the envelope.
        request.ContentType = "application/soap+xml;charset=UTF-8;action=""someMethod"""
        Return request

    End Function

    ''' <summary>
    ''' Builds a WS-Security UsernameToken with the password sent as PasswordText.
    ''' SecurityElement.Escape turns characters such as &amp; and &lt; into entities so the envelope
    ''' still parses. The s: prefix on mustUnderstand relies on the envelope's declaration, so this
    ''' fragment parses only inside the envelope templates.
    ''' </summary>
    Private Function GetSecurityHeader() As String
        GetSecurityHeader =
                 String.Format("<wsse:Security s:mustUnderstand=""1"" xmlns:wsse=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"">
                   <wsse:UsernameToken wsu:Id=""Id"" xmlns:wsu=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"">
                     <wsse:Username>{0}</wsse:Username>
                     <wsse:Password Type=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordText"">{1}</wsse:Password>
                   </wsse:UsernameToken>
                 </wsse:Security>", SecurityElement.Escape(Me.APIClientName), SecurityElement.Escape(Me.APIClientPassword))

    End Function

    ''' <summary>
    ''' Same flow and result as Redeem2. It also traces progress, the full reply text and any error
    ''' chain, and throws myAppException for service-side failures.
    ''' </summary>
    Private Function Redeem2VFP(ByVal BarCode As String, ByVal CouponValue As String, ByRef oError As Exception) As XElement
        Redeem2VFP = Nothing

        Try

            ' These ServicePointManager settings apply to the whole process, so later connections
            ' made by any code use them, not only this request.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim request As WebRequest = WebRequest.Create(APIEndpoint)
            request.Method = "POST"
            request.Headers.Add("Accept-Encoding:gzip,deflate")
            CType(request, HttpWebRequest).AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            request.ContentType = "application/soap+xml;charset=UTF-8;action=""someMethod"""

            Trace.WriteLine("Getting Request Stream ...", "BCRS")


            Dim soapEnvelopeXml As XmlDocument = New XmlDocument()

            soapEnvelopeXml.LoadXml(String.Format("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">
                                              <s:Header>
                                                {0}
                                              </s:Header>
                                              <s:Body>
                                                <ns1:Redeem2 xmlns:ns1=""http://www.envipco.com/POSReceiptService.wsdl"">
                                                  <barcode>{1}</barcode>
                                                  <POS>{2}</POS>
                                                  <store>{3}</store>
                                                  <chain>{4}</chain>
                                                </ns1:Redeem2>
                                              </s:Body>
                                            </s:Envelope>
                                            ", GetSecurityHeader(), BarCode, APIBCRSRegistrationNumber, APIStore, APIChain))

            ' Save it to the webRequest
            Using stream As IO.Stream = request.GetRequestStream()
                soapEnvelopeXml.Save(stream)
            End Using


            ' Read the response
            Trace.WriteLine("Getting response ...", "BCRS")
            Using response As WebResponse = request.GetResponse()

                Using stream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream())
                    Dim strResponse As String = stream.ReadToEnd
                    ' The complete reply, including status text and deposit, is written to Trace
                    ' before it is checked.
                    Trace.WriteLine(String.Format("Analysing response: {0}", strResponse), "BCRS")

                    Dim oResponse = XElement.Parse(strResponse).Elements.Where(Function(f) f.Name.LocalName.Equals("Body", StringComparison.InvariantCultureIgnoreCase))
                    Dim oBCRS = oResponse.DefaultIfEmpty(New XElement(XName.Get("Body", ""), "")).Elements.Where(Function(f) f.Name.LocalName.Equals("Redeem2Response", StringComparison.InvariantCultureIgnoreCase))
                    Redeem2VFP = oBCRS.DefaultIfEmpty(New XElement(XName.Get("Redeem2Response", ""), "")).Single.CleanUpNS()

                    Dim strHTTPStatusCode As String = Redeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("httpStatusCode", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("httpStatusCode", ""), "99")).Value
                    If Not strHTTPStatusCode.Equals("0") Then
                        Throw New NORVORA.J2Errors.myAppException(Redeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("statusText", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("statusText", ""), "Unknown Error")).Value)
                    Else
                        ' The fallback is Integer.MaxValue (2147483647), which never equals a
                        ' five-digit coupon value. Both sides go through CInt, so "250" and
                        ' "00250" compare equal.
                        Dim strDeposit As String = Redeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("deposit", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("deposit", ""), Integer.MaxValue)).Value
                        If CInt(strDeposit.Trim) <> CInt(CouponValue.Trim) Then
                            ' In the message only, a missing deposit shows as "99999".
                            Throw New NORVORA.J2Errors.myAppException(String.Format("Deposit Value '{0}' and Coupon Value '{1}' do not match!", Redeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("deposit", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("deposit", ""), "99999")).Value.Trim, CouponValue))
                        End If
                    End If
                End Using

            End Using

        Catch ex As Exception
            ' The full error chain is traced here and again by RedeemDepositCouponVFP when it
            ' rethrows the same exception.
            Trace.WriteLine(String.Format("Error: {0}", ex.GetFullErrorMessage(True)), "BCRS")
            oError = ex
        End Try


    End Function

    ''' <summary>
    ''' Posts a CancelRedeem body and expects CancelRedeemResponse. It then applies the same status
    ''' and deposit checks as Redeem2, including the 999999 fallback.
    ''' </summary>
    Private Function CancelRedeem2VFP(ByVal BarCode As String, ByVal CouponValue As String, ByRef oError As Exception) As XElement
        CancelRedeem2VFP = Nothing

        ' http://stackoverflow.com/questions/11204505/how-to-get-the-error-response-string-by-calling-getresponse

        Try

            ' Unlike Redeem2VFP this does not set the TLS protocol. It uses whatever
            ' ServicePointManager currently holds, including any change Redeem2VFP made earlier in
            ' the same process.
            Dim request As WebRequest = WebRequest.Create(APIEndpoint)
            request.Method = "POST"
            request.Headers.Add("Accept-Encoding:gzip,deflate")
            CType(request, HttpWebRequest).AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            request.ContentType = "application/soap+xml;charset=UTF-8;action=""someMethod"""

            Dim soapEnvelopeXml As XmlDocument = New XmlDocument()
            soapEnvelopeXml.LoadXml(String.Format("
                <s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">
                  <s:Header>
                    {0}
                  </s:Header>
                  <s:Body>
                    <ns1:CancelRedeem xmlns:ns1=""http://www.envipco.com/POSReceiptService.wsdl"">
                      <barcode>{1}</barcode>
                      <POS>{2}</POS>
                      <store>{3}</store>
                      <chain>{4}</chain>
                    </ns1:CancelRedeem>
                  </s:Body>
                </s:Envelope>
                ", GetSecurityHeader(), BarCode, APIBCRSRegistrationNumber, APIStore, APIChain))

            ' Save it to the webRequest
            Using stream As IO.Stream = request.GetRequestStream()
                soapEnvelopeXml.Save(stream)
            End Using

            ' Read the response
            Using response As WebResponse = request.GetResponse()

                Using stream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream())

                    Dim oEnvelope = XElement.Parse(stream.ReadToEnd)

                    ' The whole parsed reply envelope is passed to WriteInfoToEventLog before any
                    ' status check, so failed cancellations are logged as well.
                    WriteInfoToEventLog(oEnvelope.ToString, 0)

                    Dim oResponse = oEnvelope.Elements.Where(Function(f) f.Name.LocalName.Equals("Body", StringComparison.InvariantCultureIgnoreCase))
                    Dim oBCRS = oResponse.DefaultIfEmpty(New XElement(XName.Get("Body", ""), "")).Elements.Where(Function(f) f.Name.LocalName.Equals("CancelRedeemResponse", StringComparison.InvariantCultureIgnoreCase))
                    CancelRedeem2VFP = oBCRS.DefaultIfEmpty(New XElement(XName.Get("CancelRedeemResponse", ""), "")).Single.CleanUpNS()

                    Dim strHTTPStatusCode As String = CancelRedeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("httpStatusCode", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("httpStatusCode", ""), "99")).Value
                    If Not strHTTPStatusCode.Equals("0") Then
                        Throw New NORVORA.J2Errors.myAppException(CancelRedeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("statusText", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("statusText", ""), "Unknown Error")).Value)
                    Else
                        ' Same implicit Integer conversion and fallback as in Redeem2: a missing
                        ' deposit never matches, and non-numeric text throws into the Catch.
                        Dim intDeposit As Integer = CancelRedeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("deposit", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("deposit", ""), "999999")).Value
                        If Not intDeposit.Equals(CInt(CouponValue.Trim)) Then
                            Throw New NORVORA.J2Errors.myAppException(String.Format("Deposit Value '{0}' and Coupon Value '{1}' do not match!", CancelRedeem2VFP.Elements.Where(Function(f) f.Name.LocalName.Equals("deposit", StringComparison.InvariantCultureIgnoreCase)).DefaultIfEmpty(New XElement(XName.Get("deposit", ""), "ERROR")).Value.Trim, CouponValue))
                        End If
                    End If
                End Using

            End Using

        Catch ex As Exception
            ' Errors are not traced here; they reach the caller only through oError.
            oError = ex
        End Try


    End Function

End Class
