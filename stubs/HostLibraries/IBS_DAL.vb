' Stand-in for the host's data layer (IBS_DAL): a transaction with its header and lines, and the
' host's item master that a line takes its item from when its code is set.
Namespace IBS_DAL

    Public Enum enumLedger
        Sales
        Purchases
    End Enum

    Public Enum enumSubLedger
        Transactions
        Orders
        Delivery
    End Enum

    <Flags>
    Public Enum enumItemFilters
        LiquorServingmethod = 4
    End Enum

    Public Class Transaction2
        Public Sub New()
            TransactionHeader = New TransactionHeader(Me)
        End Sub

        Public Property Ledger As enumLedger
        Public ReadOnly Property TransactionHeader As TransactionHeader
        Public ReadOnly Property TransactionLines As New List(Of Item)
    End Class

    Public Class TranCode
        Public Property TCSubLedgerEnum As enumSubLedger
    End Class

    Public Class TransactionHeader
        Private ReadOnly _Transaction As Transaction2

        Public Sub New(transaction As Transaction2)
            _Transaction = transaction
        End Sub

        Public Property TranCodeObject As New TranCode

        ''' <summary>The total, tax included, of the transaction's lines as they are now.</summary>
        Public ReadOnly Property THTotValueTIF As Decimal
            Get
                Return _Transaction.TransactionLines.Sum(Function(l) l.Qty * l.ItemObject.Price * ApplicationLibrary.GetPackDivisor(l.ItemObject, l.UOMLevel) - l.DiscAmount)
            End Get
        End Property
    End Class

    ''' <summary>One item of the host's item master.</summary>
    Public Class ItemObject
        ''' <summary>The host's item master by code; the host fills it.</summary>
        Public Shared ReadOnly Master As New Dictionary(Of String, ItemObject)(StringComparer.OrdinalIgnoreCase)

        Public Property Code As String
        Public Property Description As String
        ''' <summary>The price, tax included, of one single container.</summary>
        Public Property Price As Decimal
        Public Property ItmFilters As Integer?
        ''' <summary>How many single containers one unit of each level holds; level 0 is one.</summary>
        Public Property PackDivisors As Integer() = {1}
    End Class

    Public Class Item
        Public Property Transaction As Transaction2
        Public Property Qty As Decimal
        Public Property DiscAmount As Decimal
        Public Property UOMLevel As Integer
        Public Property ItemObject As ItemObject

        Private _Code As String
        ''' <summary>Setting the code takes that item from the item master.</summary>
        Public Property Code As String
            Get
                Return _Code
            End Get
            Set(value As String)
                Dim found As ItemObject = Nothing
                If Not ItemObject.Master.TryGetValue(value, found) Then Throw New KeyNotFoundException($"Item '{value}' is not in the item master!")
                ItemObject = found
                _Code = value
            End Set
        End Property
    End Class

    Public Module ApplicationLibrary
        ''' <summary>How many single containers one unit of the given level holds.</summary>
        Public Function GetPackDivisor(itemObject As ItemObject, uomLevel As Integer) As Integer
            Return itemObject.PackDivisors(uomLevel)
        End Function
    End Module

End Namespace
