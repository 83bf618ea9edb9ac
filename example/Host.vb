' A short example that does the part of the host program, which can't be had here: it creates the
' plug-in, answers its events as the host does, and calls its jobs and BCRS.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports Pre_Tendered_BCRS_PI

''' <summary>The host's side of the plug-in: its settings store, property grid and questions.</summary>
Public Class Host
    Public ReadOnly Plugin As New PIPreTendered
    ''' <summary>The folder where each setting is kept in an XML file of its name.</summary>
    Public ReadOnly Folder As String
    ''' <summary>The Name=Value pairs the property grid sets; with none, nothing is saved.</summary>
    Public GridPairs As String() = {}
    ''' <summary>Where the user's answers to the plug-in's questions come from.</summary>
    Public Answers As TextReader = Console.In

    Public Sub New(folder As String)
        Me.Folder = folder
        AddHandler Plugin.SettingsAction, AddressOf OnSettingsAction
        AddHandler Plugin.AskQuestion, AddressOf OnAskQuestion
        AddHandler Plugin.PropertyGridSettings, AddressOf OnPropertyGridSettings
    End Sub

    Private Sub OnSettingsAction(sender As J2BasePI.iJ2BasePI, e As J2BasePI.PluginSettingsEventArgs)
        Dim file = Path.Combine(Folder, e.SettingName & ".xml")
        If e.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.Save Then
            IO.File.WriteAllText(file, e.SettingValue)
        Else
            e.SettingValue = If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End If
    End Sub

    Private Sub OnAskQuestion(sender As J2BasePI.iJ2BasePI, e As J2BasePI.PluginAskQuestionEventArgs)
        Console.WriteLine(e.Question & " [y/n]")
        Dim answer = If(Answers.ReadLine(), "").Trim().ToLowerInvariant()
        e.Result = If(answer = "y" OrElse answer = "yes", DialogResult.Yes, DialogResult.No)
    End Sub

    ''' <summary>Stands in for the host's property grid: sets each pair as a grid would.</summary>
    Private Sub OnPropertyGridSettings(sender As Object, e As CancelEventArgs)
        Dim properties = TypeDescriptor.GetProperties(sender)
        For Each pair In GridPairs
            Dim parts = pair.Split({"="c}, 2)
            Dim descriptor = properties.Find(parts(0), True)
            If descriptor Is Nothing OrElse parts.Length < 2 Then Throw New ArgumentException($"Not a setting: '{pair}'")
            descriptor.SetValue(sender, descriptor.Converter.ConvertFromInvariantString(parts(1)))
        Next
        For Each descriptor As PropertyDescriptor In properties
            Console.WriteLine($"{descriptor.Name} = {descriptor.GetValue(sender)}")
        Next
        e.Cancel = GridPairs.Length = 0
    End Sub

    ''' <summary>Fills the host's item master from an items file.</summary>
    Public Shared Sub LoadItems(file As String)
        For Each line In IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#"))
            Dim f = line.Split(";"c)
            IBS_DAL.ItemObject.Master(f(0)) = New IBS_DAL.ItemObject With {
                .Code = f(0), .Description = f(1), .Price = Decimal.Parse(f(2), CultureInfo.InvariantCulture),
                .ItmFilters = If(f(3) = "", CType(Nothing, Integer?), CInt(f(3))), .PackDivisors = f(4).Split(","c).Select(Function(d) CInt(d)).ToArray()}
        Next
    End Sub

    ''' <summary>A transaction of lines CODE:QTY[:UOMLEVEL] taken from the item master.</summary>
    Public Shared Function NewTransaction(ledger As String, subLedger As String, lines As IEnumerable(Of String)) As IBS_DAL.Transaction2
        Dim transaction As New IBS_DAL.Transaction2 With {.Ledger = [Enum].Parse(GetType(IBS_DAL.enumLedger), ledger, True)}
        transaction.TransactionHeader.TranCodeObject.TCSubLedgerEnum = [Enum].Parse(GetType(IBS_DAL.enumSubLedger), subLedger, True)
        For Each line In lines
            Dim f = line.Split(":"c)
            Dim item As New IBS_DAL.Item With {.Transaction = transaction, .Qty = Decimal.Parse(f(1), CultureInfo.InvariantCulture), .UOMLevel = If(f.Length > 2, CInt(f(2)), 0)}
            item.Code = f(0)
            transaction.TransactionLines.Add(item)
        Next
        Return transaction
    End Function

End Class
