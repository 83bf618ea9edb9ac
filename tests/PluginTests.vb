Imports System.IO
Imports HostExample
Imports Pre_Tendered_BCRS_PI

''' <summary>The plug-in's jobs, with the example's Host doing the host's part.</summary>
Public Class PluginTests

    ''' <summary>
    ''' Runs once for all the tests; the item master is a shared dictionary, so the items stay
    ''' loaded for every test.
    ''' </summary>
    Shared Sub New()
        Host.LoadItems(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "items.txt"))
    End Sub

    ''' <summary>A host whose settings were first saved through EditSettings with these pairs.</summary>
    Private Shared Function NewHost(answers As String, ParamArray settings As String()) As Host
        ' A fresh temporary folder for each host keeps saved settings from leaking between tests.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        ' The first host only saves the pairs through EditSettings; the returned host reads them
        ' back from the files and answers each question with the next line of answers.
        Call New Host(folder) With {.GridPairs = settings}.Plugin.EditSettings()
        Return New Host(folder) With {.Answers = New StringReader(answers)}
    End Function

    Private Shared Function Tender(host As Host, ledger As String, subLedger As String, ParamArray lines As String()) As IBS_DAL.Transaction2
        Dim transaction = Host.NewTransaction(ledger, subLedger, lines)
        ' Checked first so that a setting that was not saved fails here and does not silently skip
        ' the plug-in.
        Assert.True(host.Plugin.Enabled)
        host.Plugin.PerTendered(transaction)
        Return transaction
    End Function

    <Fact>
    Public Sub YesTriggerAddsOneUndiscountedDepositLineForTheContainerCount()
        Dim host = NewHost("y", "Enabled=True", "BCRSBottleDepositCode=BCRS", "TriggerInSalesTransactions=Yes")
        ' 2 cases of 6 bottles, less 1 bottle returned: 11 containers.
        Dim transaction = Tender(host, "Sales", "Transactions", "BEER33:2:1", "WATER1L:-1", "CHIPS:1")
        ' The three lines of the sale and one added deposit line.
        Assert.Equal(4, transaction.TransactionLines.Count)
        Dim deposit = transaction.TransactionLines.Last()
        Assert.Equal({"BCRS", "11", "0"}, {deposit.Code, deposit.Qty.ToString(), deposit.DiscAmount.ToString()})
        ' 18 is 2 × 6 × 1.5 for the beer, −0.8 is the returned water, 1.2 is the chips, and 1.1 is
        ' the 11-container deposit line with no discount.
        Assert.Equal(18D - 0.8D + 1.2D + 1.1D, transaction.TransactionHeader.THTotValueTIF)
    End Sub

    <Fact>
    Public Sub AskAnsweredNoLeavesTheTransactionAsItWas()
        Dim host = NewHost("n", "Enabled=True", "BCRSBottleDepositCode=BCRS", "TriggerInPurchasesOrders=Ask")
        Dim transaction = Tender(host, "Purchases", "Orders", "BEER33:1")
        Assert.Equal(1, transaction.TransactionLines.Count)
        Assert.Equal(1.5D, transaction.TransactionHeader.THTotValueTIF)
    End Sub

    <Fact>
    Public Sub DecliningTheNewTotalCancelsTheSave()
        ' The first answer agrees to add the deposit and the second declines the new total, which
        ' should throw and leave the transaction with its one original line.
        Dim host = NewHost("y" & vbLf & "n", "Enabled=True", "BCRSBottleDepositCode=BCRS", "TriggerInSalesDeliveries=Ask")
        Dim transaction = Host.NewTransaction("Sales", "Delivery", {"BEER33:1"})
        Assert.True(host.Plugin.Enabled)
        Dim ex = Assert.Throws(Of J2.J2Errors.myAppException)(Sub() host.Plugin.PerTendered(transaction))
        Assert.Equal("Transaction saving cancelled!", ex.Message)
        Assert.Equal(1, transaction.TransactionLines.Count)
    End Sub

    <Theory>
    <InlineData("Purchases", "Transactions", "BEER33:1")>
    <InlineData("Sales", "Transactions", "BEER33:1,BEER33:-1,CHIPS:3")>
    Public Sub NoTriggerOrANetZeroCountAddsNothing(ledger As String, subLedger As String, lines As String)
        ' In the first case no trigger is set for purchase transactions; in the second, 1 − 1
        ' bottles net to zero containers, so no deposit line is added.
        Dim host = NewHost("y", "Enabled=True", "BCRSBottleDepositCode=BCRS", "TriggerInSalesTransactions=Yes")
        Dim transaction = Tender(host, ledger, subLedger, lines.Split(","c))
        Assert.Equal(lines.Split(","c).Length, transaction.TransactionLines.Count)
    End Sub

    <Fact>
    Public Sub EditSettingsSavesOnlyWhenTheGridClearsCancel()
        ' With no pairs the grid cancels, so nothing is saved and SortOrder keeps its default of
        ' 0.
        Dim host = NewHost("")
        Assert.False(File.Exists(Path.Combine(host.Folder, "General.xml")))
        Assert.Equal(0, host.Plugin.SortOrder)
        host.GridPairs = {"SortOrder=7"}
        host.Plugin.EditSettings()
        ' A new host on the same folder reads 7 as well, which shows the setting was written to
        ' its file.
        Assert.Equal({7, 7}, {host.Plugin.SortOrder, New Host(host.Folder).Plugin.SortOrder})
    End Sub

    <Fact>
    Public Sub SettingsWithoutAHandlerOrAValueThrow()
        Dim plugin As New PIPreTendered
        ' Reading any setting needs a SettingsAction handler, and a handler that returns Nothing
        ' throws a different message, spelled here as the plug-in throws it.
        Assert.Equal("Event 'SettingsAction' is not handled!", Assert.Throws(Of Exception)(Function() plugin.Enabled).Message)
        AddHandler plugin.SettingsAction, Sub(sender, e) e.SettingValue = Nothing
        Assert.Equal("Could not get Settigns for this Plugin!", Assert.Throws(Of Exception)(Function() plugin.SortOrder).Message)
    End Sub

    <Fact>
    Public Sub LogoIsAnImage()
        Assert.IsAssignableFrom(Of Image)(New PIPreTendered().Logo)
    End Sub

End Class
