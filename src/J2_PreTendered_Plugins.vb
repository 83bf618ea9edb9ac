' Adds a deposit line to sales and purchase transactions just before tender, and parses XML
' deposit responses into a result object. When PerTendered runs, it picks a No/Ask/Yes trigger
' from the settings for the transaction's ledger and sub-ledger. It then totals the pack quantity
' of the flagged items and, once the user accepts, appends one deposit line for that total.
' Settings come from the host as XML through the SettingsAction event and are cached in _Settings.
' EditSettings reloads them and lets a PropertyGridSettings handler edit them before saving them
' back.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Reflection
Imports J2

Public Class PIPreTendered
    Implements J2BasePI.iJ2BasePI
    Implements IBSPI.IIBSPI
    Implements J2BasePI.iJ2BaseSettingsPI
    Implements IBSPI.IPreTendered
    Implements J2BasePI.iAskQuestion


    Public Event AskQuestion(ByVal sender As J2BasePI.iJ2BasePI, ByVal e As J2BasePI.PluginAskQuestionEventArgs) Implements J2BasePI.iAskQuestion.AskQuestion
    ''' <summary>
    ''' The sender is the settings object being edited. Cancel starts as True, so a handler must set
    ''' it to False for the edits to be saved.
    ''' </summary>
    Public Event PropertyGridSettings As CancelEventHandler
    Public Event SettingsAction(ByVal sender As J2BasePI.iJ2BasePI, ByVal e As J2BasePI.PluginSettingsEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.SettingsAction
    Public Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType Implements J2BasePI.iJ2BasePI.enuSettingsType
    Public Property GetSuffixName As String = "" Implements J2BasePI.iJ2BasePI.GetSuffixName

    Private _ContextMenuStrip As ContextMenuStrip = Nothing
    ''' <summary>
    ''' Cached settings shared by GetSettings, EditSettings and the trigger lookup in PerTendered;
    ''' Nothing means they have not been loaded yet.
    ''' </summary>
    Friend _Settings As clsPluginSettingsPreTendered = Nothing
    ''' <summary>
    ''' Throws when nothing handles SettingsAction, so a missing host handler fails loudly rather
    ''' than leaving settings empty. The handler fills SettingValue on the same args object, which
    ''' is how callers read the result.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs)
        If SettingsActionEvent IsNot Nothing Then
            Dim l_RaiseEvent As J2BasePI.PluginSettingsEventHandler = SettingsActionEvent
            If l_RaiseEvent IsNot Nothing Then
                l_RaiseEvent(Me, e)
            End If
        Else : Throw New Exception("Event 'SettingsAction' is not handled!")
        End If

    End Sub

    ''' <summary>
    ''' Always fetches fresh settings from the host instead of the cache, so the edits start from
    ''' the stored values. If the host returns nothing, the method quietly does nothing, unlike
    ''' GetSettings, which throws.
    ''' </summary>
    Public Sub EditSettings()
        Dim l_Settings As clsPluginSettingsPreTendered = Nothing

        Dim l_Args As New J2BasePI.PluginSettingsEventArgs() With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.Get, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(l_Args)
        If l_Args.SettingValue IsNot Nothing Then

            l_Settings = clsPluginSettingsPreTendered.DeserializeFromXML(l_Args.SettingValue)

            Dim event_args As New CancelEventArgs With {.Cancel = True}
            RaiseEvent PropertyGridSettings(l_Settings, event_args)
            If Not event_args.Cancel Then

                ' The Get args object is reused for the Save, so Plugin and SettingName "General"
                ' carry over unchanged.
                l_Args.SettingValue = l_Settings.SerializeToXML
                l_Args.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.Save
                RaiseSettingAction(l_Args)
                ' The cache is replaced only after the Save event returns, so a handler that
                ' throws leaves the old settings in use.
                _Settings = l_Settings

            End If
        End If
    End Sub

    Private ReadOnly Property Name As String Implements IBSPI.IIBSPI.Name
        Get
            Return "Fabrikam Pre-Tendered BCRS"
        End Get
    End Property

    Private Sub PluginIntialized() Implements J2BasePI.iJ2BasePI.PluginInitialized
    End Sub

    Public ReadOnly Property SortOrder As Byte Implements J2BasePI.iJ2BasePI.SortOrder
        Get
            ' Loads settings on first use, so reading SortOrder or Enabled throws if the host
            ' supplies no settings.
            GetSettings()
            Return _Settings.SortOrder
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements J2BasePI.iJ2BasePI.Enabled
        Get
            GetSettings()
            Return _Settings.Enabled
        End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements J2BasePI.iJ2BasePI.AboutAuthor
        Get
            Return "Fabrikam Development Team"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements J2BasePI.iJ2BasePI.AboutCopyright
        Get
            Return "© Fabrikam"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements J2BasePI.iJ2BasePI.AboutDescription
        Get
            Return "Fabrikam Software Pre-Tendered BCRS"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements J2BasePI.iJ2BasePI.AboutFullName
        Get
            Return "Fabrikam Software Pre-Tendered BCRS"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements J2BasePI.iJ2BasePI.AboutDate
        Get
            Return Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements J2BasePI.iJ2BasePI.AboutVersion
        Get
            Return Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements J2BasePI.iJ2BasePI.DLLFile
        Get
            Return New FileInfo(Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Public ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip Implements J2BasePI.iJ2BasePI.ContextMenuStrip
        Get
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements J2BasePI.iJ2BasePI.ToolTipText
        Get
            ' Reuses AboutDescription, so a tooltip change follows any change to the description.
            Return AboutDescription
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements J2BasePI.iJ2BasePI.UID
        Get
            Return Guid.Parse("b8f4e539-711b-46ef-a0f9-6dfe6154678e")
        End Get
    End Property

    Public ReadOnly Property Logo As Image Implements J2BasePI.iJ2BasePI.Logo
        Get
            Return My.Resources.Resources.Pre_Tendered_BCRS
        End Get
    End Property

    ''' <summary>
    ''' Any ledger or sub-ledger not matched below leaves the trigger at No, and the transaction is
    ''' left untouched. For example, a Sales transaction in the Orders sub-ledger whose
    ''' TriggerInSalesOrders is Ask goes on to count the items and ask the user.
    ''' </summary>
    Public Sub PerTendered(ByRef oTransaction As IBS_DAL.Transaction2) Implements IBSPI.IPreTendered.PerTendered
        Dim l_Trigger_Plugin As clsPluginSettingsPreTendered.enumTriggerType = clsPluginSettingsPreTendered.enumTriggerType.No

        Select Case oTransaction.Ledger
            Case IBS_DAL.enumLedger.Sales
                Select Case oTransaction.TransactionHeader.TranCodeObject.TCSubLedgerEnum
                    Case IBS_DAL.enumSubLedger.Transactions
                        l_Trigger_Plugin = _Settings.TriggerInSalesTransactions
                    Case IBS_DAL.enumSubLedger.Orders
                        l_Trigger_Plugin = _Settings.TriggerInSalesOrders
                    Case IBS_DAL.enumSubLedger.Delivery
                        l_Trigger_Plugin = _Settings.TriggerInSalesDeliveries
                End Select
            Case IBS_DAL.enumLedger.Purchases
                Select Case oTransaction.TransactionHeader.TranCodeObject.TCSubLedgerEnum
                    Case IBS_DAL.enumSubLedger.Transactions
                        l_Trigger_Plugin = _Settings.TriggerInPurchasesTransactions
                    Case IBS_DAL.enumSubLedger.Orders
                        l_Trigger_Plugin = _Settings.TriggerInPurchasesOrders
                    Case IBS_DAL.enumSubLedger.Delivery
                        l_Trigger_Plugin = _Settings.TriggerInPurchasesDeliveries
                End Select
            Case Else
        End Select
        If l_Trigger_Plugin.EqualsAny(clsPluginSettingsPreTendered.enumTriggerType.Ask, clsPluginSettingsPreTendered.enumTriggerType.Yes) Then
            Dim l_no_BCRS_Items As Integer = 0

            ' Adds Qty times the pack divisor for each line whose item filters include the
            ' LiquorServingmethod bit. Filters that are Nothing count as 0, so those lines are
            ' excluded. Example: 2 packs with a divisor of 6 add 12.
            For Each item In oTransaction.TransactionLines.Where(Function(f) f.ItemObject.ItmFilters.GetValueOrDefault.BitTest(IBS_DAL.enumItemFilters.LiquorServingmethod))
                l_no_BCRS_Items += item.Qty * IBS_DAL.ApplicationLibrary.GetPackDivisor(item.ItemObject, item.UOMLevel)
            Next

            ' Negative quantities subtract from the count, so lines that cancel each other out to
            ' zero add no deposit.
            If l_no_BCRS_Items <> 0 Then

                ' With Ask, only a DialogResult.Yes answer moves on to adding the line. Any other
                ' answer ends the method with no change and no exception.
                If l_Trigger_Plugin.Equals(clsPluginSettingsPreTendered.enumTriggerType.Ask) Then
                    Dim e As New J2BasePI.PluginAskQuestionEventArgs("Found items that need to charge BCRS containers!" & Environment.NewLine & "Would you like to add this charge to this transaction?")
                    RaiseEvent AskQuestion(Me, e)
                    If e.Result = DialogResult.Yes Then l_Trigger_Plugin = clsPluginSettingsPreTendered.enumTriggerType.Yes
                End If
                If l_Trigger_Plugin.Equals(clsPluginSettingsPreTendered.enumTriggerType.Yes) Then
                    ' The counted units become the quantity of a single new line. Its code is the
                    ' deposit code from settings, and its discount is zeroed so the deposit is
                    ' charged in full.
                    Dim newItem As New IBS_DAL.Item With {.Transaction = oTransaction, .Qty = CDec(l_no_BCRS_Items)}
                    oTransaction.TransactionLines.Add(newItem)
                    newItem.Code = GetSettings.BCRSBottleDepositCode
                    newItem.DiscAmount = 0

                    ' The total is read after the deposit line is added, is rounded to two
                    ' decimals and is shown for confirmation.
                    Dim e2 As New J2BasePI.PluginAskQuestionEventArgs("The transaction total has now changed!" & Environment.NewLine &
                                                                     $"New Total: {oTransaction.TransactionHeader.THTotValueTIF.NumRound(2).ToString}" & Environment.NewLine &
                                                                     Environment.NewLine & "Accept?")
                    RaiseEvent AskQuestion(Me, e2)
                    ' Declining takes the deposit line out again and throws, and the host is
                    ' expected to abort the save on this exception.
                    If e2.Result <> DialogResult.Yes Then
                        ' Declining removes the added line before throwing, so the transaction's
                        ' lines are as they were before the deposit was added.
                        oTransaction.TransactionLines.Remove(newItem)
                        Throw New J2.J2Errors.myAppException("Transaction saving cancelled!")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads settings once and caches them until EditSettings saves new ones. A host that returns no
    ''' value makes this throw instead of returning Nothing.
    ''' </summary>
    Private Function GetSettings() As clsPluginSettingsPreTendered

        If _Settings Is Nothing Then
            Dim l_Args As New J2BasePI.PluginSettingsEventArgs() With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.Get, .Plugin = Me, .SettingName = "General"}
            RaiseSettingAction(l_Args)
            If l_Args.SettingValue IsNot Nothing Then

                _Settings = clsPluginSettingsPreTendered.DeserializeFromXML(l_Args.SettingValue)
            Else
                Throw New Exception("Could not get Settigns for this Plugin!")
            End If
        End If
        Return _Settings
    End Function

End Class

''' <summary>
''' Holds the outcome of one XML deposit response. The flags, message and amount are filled in by
''' GetBCRSResponse.
''' </summary>
Public Class BCRSResponse
    Public Overloads Function SerializeToXML() As XElement
        Return Serialization.SerializeToXElement(Of BCRSResponse)(Me)
    End Function

    ''' <summary>
    ''' Success holds only when the httpStatusCode child is 0. A missing code defaults to 99 and
    ''' counts as a failure, taking its message from statusText or "Unknown Error". Example: a
    ''' "resp" element with httpStatusCode 0 and deposit 150 gives Success True, Value 150 and From
    ''' "resp".
    ''' </summary>
    Public Shared Function GetBCRSResponse(xResponse As XElement) As BCRSResponse
        ' "????" stays in From if parsing fails before the root name is read. VoucherNumber is not
        ' filled by this parser.
        Dim l_BCRSResponse As New BCRSResponse With {.VoucherNumber = "", .From = "????"}
        Try
            l_BCRSResponse.OrigXResponse = xResponse
            ' Single throws if the element appears more than once, and CInt throws on a
            ' non-numeric value. The Catch below turns either into Error with its message.
            l_BCRSResponse.Success = CInt(xResponse.Elements(XName.Get("httpStatusCode")).DefaultIfEmpty(<httpStatusCode>99</httpStatusCode>).Single.Value) = 0
            If Not l_BCRSResponse.Success Then
                l_BCRSResponse.Error = True
                l_BCRSResponse.ErrorMessage = xResponse.Elements(XName.Get("statusText")).DefaultIfEmpty(<statusText>Unknown Error</statusText>).Single.Value
                l_BCRSResponse.Value = 0
            Else
                ' If the deposit text fails to convert here, the result keeps Success True but
                ' also gets Error True from the Catch, so callers should check Error as well.
                l_BCRSResponse.Value = CInt(xResponse.Elements(XName.Get("deposit")).DefaultIfEmpty(<deposit>0</deposit>).Single.Value)
            End If
            ' The first item from AncestorsAndSelf is the element itself, so From is the local
            ' name of xResponse, not that of any parent.
            l_BCRSResponse.From = xResponse.AncestorsAndSelf().First.Name.LocalName

        Catch ex As Exception
            ' Catching every exception means the method always returns an object and never throws.
            ' Value keeps its last assigned value or the default 0.
            l_BCRSResponse.Error = True
            l_BCRSResponse.ErrorMessage = ex.Message
        End Try

        Return l_BCRSResponse

    End Function

    Property From As String = ""
    Property Success As Boolean = False
    Property [Error] As Boolean = False
    Property ErrorMessage As String = ""
    Property Value As Integer = 0
    Property OrigXResponse As XElement = Nothing
    Property VoucherNumber As String = ""
End Class
