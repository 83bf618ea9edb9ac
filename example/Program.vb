' The example's commands, each run as the host would run that job of the plug-in or of BCRS.
Imports System.IO
Imports Pre_Tendered_BCRS_PI

Public Module Program

    ''' <summary>
    ''' Printed when no command or an unknown one is given, and Main then returns 1.
    ''' </summary>
    Private Const Usage = "Commands: about | settings [Name=Value ...] | tender LEDGER SUBLEDGER CODE:QTY[:UOMLEVEL] ... |" &
                          " redeem BARCODE | redeem-vfp BARCODE | cancel-vfp BARCODE"

    ''' <summary>
    ''' Returns 0 on success, 1 for usage or any other error, and 2 when the plug-in raises
    ''' myAppException, which the host takes as a refusal to save the transaction.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        If args.Length = 0 Then Console.WriteLine(Usage) : Return 1
        ' Settings are kept as XML files in the current directory, so runs from the same folder
        ' share saved settings, while items.txt and bcrs.txt are read from beside the executable.
        Dim host As New Host(Environment.CurrentDirectory)
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Try
            Select Case args(0)
                Case "about"
                    About(host.Plugin)
                Case "settings"
                    ' With no pairs the grid handler sets Cancel, so "settings" on its own just
                    ' prints the current values.
                    host.GridPairs = args.Skip(1).ToArray()
                    host.Plugin.EditSettings()
                Case "tender"
                    ' This must run before NewTransaction: setting Item.Code looks the code up in
                    ' the item master and throws KeyNotFoundException for an unknown code, which
                    ' ends here as exit code 1.
                    Host.LoadItems(Path.Combine(here, "items.txt"))
                    Dim transaction = Host.NewTransaction(args(1), args(2), args.Skip(3))
                    ' PerTendered takes the transaction ByRef and may add lines to it, so the
                    ' listing below shows the transaction as the plug-in left it.
                    If host.Plugin.Enabled Then host.Plugin.PerTendered(transaction) Else Console.WriteLine("The plug-in is not enabled: not called.")
                    For Each line In transaction.TransactionLines
                        Console.WriteLine($"{line.Code,-8} {line.ItemObject.Description,-24} qty {line.Qty,5} level {line.UOMLevel} discount {line.DiscAmount:0.00}")
                    Next
                    ' THTotValueTIF is summed from the lines on every read as qty × price × pack
                    ' divisor − discount, so it includes any added line; for example, 2 units at
                    ' level 1 with a divisor of 6 and a price of 1.5 give 18.
                    Console.WriteLine($"THTotValueTIF: {transaction.TransactionHeader.THTotValueTIF:0.00}")
                Case "redeem", "redeem-vfp", "cancel-vfp"
                    ' Any Trace output written during the call, such as by WriteInfoToEventLog,
                    ' then appears on the console.
                    Trace.Listeners.Add(New ConsoleTraceListener)
                    ' Each line is split at its first '=', so a value may itself contain '='; a
                    ' line without '=' or a repeated name throws here, and a missing name throws
                    ' on the next line, all ending as exit code 1.
                    Dim settings = File.ReadAllLines(Path.Combine(here, "bcrs.txt")).Select(Function(l) l.Split({"="c}, 2)).ToDictionary(Function(f) f(0), Function(f) f(1))
                    Dim bcrs As New BCRS(settings("User"), settings("Password"), settings("Endpoint"), settings("Store"), settings("Chain"), settings("Registration"))
                    Dim response = If(args(0) = "redeem", bcrs.RedeemDepositCoupon(args(1)),
                                   If(args(0) = "redeem-vfp", bcrs.RedeemDepositCouponVFP(args(1)), bcrs.CancelRedeemDepositCouponVFP(args(1))))
                    Console.WriteLine(response.SerializeToXML())
                Case Else
                    Console.WriteLine(Usage) : Return 1
            End Select
        Catch ex As J2.J2Errors.myAppException
            Console.WriteLine($"The host does not save: {ex.Message}")
            Return 2
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    Private Sub About(plugin As PIPreTendered)
        Console.WriteLine($"Name: {DirectCast(plugin, IBSPI.IIBSPI).Name}")
        Console.WriteLine($"Full name: {plugin.AboutFullName}")
        Console.WriteLine($"Description: {plugin.AboutDescription}")
        Console.WriteLine($"Author: {plugin.AboutAuthor}")
        Console.WriteLine($"Copyright: {plugin.AboutCopyright}")
        Console.WriteLine($"Version: {plugin.AboutVersion}")
        Console.WriteLine($"Date: {plugin.AboutDate}")
        Console.WriteLine($"DLL file: {plugin.DLLFile}")
        Console.WriteLine($"UID: {plugin.UID}")
        Console.WriteLine($"Tool tip: {plugin.ToolTipText}")
        Console.WriteLine($"Logo: {plugin.Logo.Width}x{plugin.Logo.Height}")
        Console.WriteLine($"Enabled: {plugin.Enabled}")
        Console.WriteLine($"Sort order: {plugin.SortOrder}")
    End Sub

End Module
