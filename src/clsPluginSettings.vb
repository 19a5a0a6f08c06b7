''' <summary>
''' The plug-in's settings, which the host keeps as XML under the setting name "General".
''' </summary>
Public Class clsPluginSettings
    Public Property Enabled As Boolean = True
    Public Property SortOrder As Byte
    ''' <summary>How many prices GetLatestPrices returns at most.</summary>
    Public Property ListLastNPrices As Integer = 10
    Public Property ShowInSalesTransactions As Boolean = True
    Public Property ShowInSalesDeliveryTransactions As Boolean = True
    Public Property ShowInSalesOrderTransactions As Boolean = True
    Public Property ShowInPurchaseTransactions As Boolean = True
    Public Property ShowInPurchaseDeliveryTransactions As Boolean = True
    Public Property ShowInPurchaseOrderTransactions As Boolean = True

    Public Function SerializeToXML() As String
        Using W As New IO.StringWriter
            Call New XmlSerializer(GetType(clsPluginSettings)).Serialize(W, Me)
            Return W.ToString
        End Using
    End Function

    ''' <summary>
    ''' A host that has never stored these settings answers with an empty string: that gives the defaults.
    ''' </summary>
    Public Shared Function DeserializeFromXML(xml As String) As clsPluginSettings
        If xml = "" Then Return New clsPluginSettings
        Using R As New IO.StringReader(xml)
            Return New XmlSerializer(GetType(clsPluginSettings)).Deserialize(R)
        End Using
    End Function
End Class
