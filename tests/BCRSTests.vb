Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Pre_Tendered_BCRS_PI

''' <summary>BCRS against the coupon service stand-in, started on a free loopback port.</summary>
Public Class BCRSTests

    ''' <summary>
    ''' The tests expect the service to pay 150 for this coupon.
    ''' </summary>
    Private Const Issued = "9800000000100150123456"
    ''' <summary>Issued with a recorded deposit of 100, while its barcode says 150.</summary>
    Private Const Misrecorded = "9800000000300150123456"

    ''' <summary>
    ''' Port 0 lets the system choose a free loopback port; stopping the listener releases it so the
    ''' service can bind it next.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>The service gzips its answers, as BCRS's requests accept.</summary>
    Private Shared Function StartService(Optional password As String = "secret") As BCRS
        ' Each call starts its own service on a new port, so its set of redeemed coupons starts
        ' empty and tests do not see each other's redemptions.
        Dim port = FreePort()
        Dim coupons = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "coupons.txt")
        ' The thread is a background one because the service loops forever and must not keep the
        ' test process alive.
        Call New Thread(Sub() CouponService.Main({port.ToString(), "pos", password, coupons})) With {.IsBackground = True}.Start()
        ' Waits up to 50 × 100 ms for the service to accept a connection; if it never does, the
        ' loop just ends and the calls that follow fail.
        For attempt = 1 To 50
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        ' The user and password match what the service was started with, and it answers 401 to any
        ' other pair.
        Return New BCRS("pos", password, $"http://127.0.0.1:{port}/", "STORE 01", "CHAIN01", "REG0001")
    End Function

    <Fact>
    Public Sub RedeemPaysAnIssuedCouponOnce()
        Dim bcrs = StartService()
        Dim first = bcrs.RedeemDepositCouponVFP(Issued)
        Assert.True(first.Success)
        Assert.Equal(150, first.Value)
        Dim second = bcrs.RedeemDepositCouponVFP(Issued)
        ' The service's set already holds the barcode, so it answers 409, which the response shows
        ' as Error and not Success.
        Assert.Equal({False, True}, {second.Success, second.Error})
        Assert.Equal("Coupon already redeemed", second.ErrorMessage)
    End Sub

    <Fact>
    Public Sub RedeemSendsAPasswordWithMarkupCharacters()
        ' The service parses the envelope with XElement.Load, so this passes only if the '&' and
        ' '<' arrive escaped and the password reads back unchanged.
        Assert.True(StartService("s&cret<1").RedeemDepositCouponVFP(Issued).Success)
    End Sub

    <Fact>
    Public Sub RedeemRefusesADepositThatDiffersFromTheBarcode()
        ' The service would accept this coupon; the refusal comes from comparing the deposit it
        ' returns with the value in the barcode.
        Dim response = StartService().RedeemDepositCouponVFP(Misrecorded)
        Assert.True(response.Error)
        Assert.Equal("Deposit Value '100' and Coupon Value '00150' do not match!", response.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ABarcodeOffThePatternMakesNoCall()
        ' Nothing listens at this endpoint, so a call would come back as an error.
        Dim bcrs As New BCRS("pos", "secret", $"http://127.0.0.1:{FreePort()}/", "S", "C", "R")
        Dim redeemed As BCRSResponse = Nothing
        ' One barcode is Issued with a digit added, one has its last digit removed, and one has a
        ' digit changed; none of the three should show a message box or come back as either
        ' Success or Error.
        Assert.Equal(0, ClosingBoxes(Sub() redeemed = bcrs.RedeemDepositCoupon("98000000001001501234567")))
        For Each response In {redeemed, bcrs.RedeemDepositCouponVFP("980000000010015012345"), bcrs.CancelRedeemDepositCouponVFP("9810000000100150123456")}
            Assert.Equal({False, False}, {response.Success, response.Error})
        Next
    End Sub

    <Fact>
    Public Sub CancelUndoesARedeemOnly()
        Dim bcrs = StartService()
        ' Cancelling a coupon that is not redeemed gets a 409; after a redeem the cancel succeeds
        ' and frees the coupon to be redeemed again.
        Assert.True(bcrs.CancelRedeemDepositCouponVFP(Issued).Error)
        bcrs.RedeemDepositCouponVFP(Issued)
        Dim cancelled = bcrs.CancelRedeemDepositCouponVFP(Issued)
        Assert.True(cancelled.Success)
        Assert.Equal(150, cancelled.Value)
        Assert.True(bcrs.RedeemDepositCouponVFP(Issued).Success)
    End Sub

    ''' <summary>Runs job, closing each message box it shows as a user clicking OK would; returns how many.</summary>
    Private Shared Function ClosingBoxes(job As Action) As Integer
        Dim boxes = 0
        ' A Windows Forms timer ticks only while this thread pumps messages, as a modal message
        ' box's own loop does, so the job runs on this thread and any box it opens is closed by
        ' the tick.
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form).ToList()
                                       boxes += 1
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        job()
        timer.Dispose()
        Return boxes
    End Function

    <Fact>
    Public Sub RedeemShowsNoMessageBoxAndRedeemsOnce()
        Dim bcrs = StartService()
        Dim first As BCRSResponse = Nothing, second As BCRSResponse = Nothing
        Assert.Equal(0, ClosingBoxes(Sub()
                                         first = bcrs.RedeemDepositCoupon(Issued)
                                         second = bcrs.RedeemDepositCoupon(Issued)
                                     End Sub))
        Assert.Equal({True, False}, {first.Success, first.Error})
        Assert.Equal(150, first.Value)
        Assert.Equal({False, True}, {second.Success, second.Error})
        Assert.Equal("Coupon already redeemed", second.ErrorMessage)
    End Sub

    <Fact>
    Public Sub GetBCRSResponseReadsAFailedAnswer()
        ' With a non-zero status the deposit in the answer is ignored and Value stays 0.
        Dim refused = BCRSResponse.GetBCRSResponse(<CancelRedeemResponse><httpStatusCode>409</httpStatusCode><statusText>Coupon is not redeemed</statusText><deposit>150</deposit></CancelRedeemResponse>)
        Assert.Equal({"CancelRedeemResponse", "Coupon is not redeemed", "0"}, {refused.From, refused.ErrorMessage, refused.Value.ToString()})
        Assert.Equal({False, True}, {refused.Success, refused.Error})
        ' With no httpStatusCode at all, the response is a failure with the message "Unknown
        ' Error".
        Dim noStatus = BCRSResponse.GetBCRSResponse(<Redeem2Response/>)
        Assert.Equal({"False", "True", "Unknown Error"}, {noStatus.Success.ToString(), noStatus.Error.ToString(), noStatus.ErrorMessage})
        ' A missing answer still gives a response, with From set to "????" and Error set.
        Dim nothingAtAll = BCRSResponse.GetBCRSResponse(Nothing)
        Assert.Equal({"????", "True"}, {nothingAtAll.From, nothingAtAll.Error.ToString()})
    End Sub

    <Fact>
    Public Sub SerializeToXMLCarriesTheResponse()
        ' SerializeToXML gives an element that keeps the service's answer whole under
        ' OrigXResponse.
        Dim xml = BCRSResponse.GetBCRSResponse(<Redeem2Response><httpStatusCode>0</httpStatusCode><deposit>150</deposit></Redeem2Response>).SerializeToXML()
        Assert.Equal("BCRSResponse", xml.Name.LocalName)
        Assert.Equal({"Redeem2Response", "true", "150", "150"}, {xml.Element("From").Value, xml.Element("Success").Value, xml.Element("Value").Value, xml.Element("OrigXResponse").Element("Redeem2Response").Element("deposit").Value})
    End Sub

End Class
