Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The plug-in's settings, edited in the host's property grid and kept by the host as the XML
''' of SerializeToXML.
''' </summary>
Public Class clsPluginSettingsPreTendered

    Public Enum enumTriggerType
        No
        Ask
        Yes
    End Enum

    Public Property SortOrder As Byte
    Public Property Enabled As Boolean
    Public Property BCRSBottleDepositCode As String = ""
    Public Property TriggerInSalesTransactions As enumTriggerType = enumTriggerType.No
    Public Property TriggerInSalesOrders As enumTriggerType = enumTriggerType.No
    Public Property TriggerInSalesDeliveries As enumTriggerType = enumTriggerType.No
    Public Property TriggerInPurchasesTransactions As enumTriggerType = enumTriggerType.No
    Public Property TriggerInPurchasesOrders As enumTriggerType = enumTriggerType.No
    Public Property TriggerInPurchasesDeliveries As enumTriggerType = enumTriggerType.No

    Public Function SerializeToXML() As String
        Return J2.Serialization.SerializeToXElement(Me).ToString()
    End Function

    ''' <summary>The settings in value, or the defaults when value is empty.</summary>
    Public Shared Function DeserializeFromXML(value As String) As clsPluginSettingsPreTendered
        If String.IsNullOrEmpty(value) Then Return New clsPluginSettingsPreTendered
        Using reader As New StringReader(value)
            Return CType(New XmlSerializer(GetType(clsPluginSettingsPreTendered)).Deserialize(reader), clsPluginSettingsPreTendered)
        End Using
    End Function

End Class
