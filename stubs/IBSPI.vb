' Stand-in for the host's IBSPI library, which can't be had: only the members the plug-in uses.
Namespace IBSPI
    Public Interface IIBSPI
        ReadOnly Property Name As String
        ReadOnly Property Enabled As Boolean
        ReadOnly Property Logo As Image
    End Interface

    Public Interface iPricing
        Function GetLatestPrices(DB As IBS_DAL.IBSDataContext, Ledger As enumLedger, CSCode As String, Item As IBS_DAL.Item) As List(Of (pDate As Date, TxPrice As Decimal, TxUnitCode As String, TxUnitValue As Decimal, TxUnitNormalisedPrice As Decimal, CSCode As String, CSName As String))
        Function ShowUserControl(Ledger As enumLedger, SubLedger As enumSubLedger) As Boolean
    End Interface

    ''' <summary>Each ledger carries the code that TranHead.THLedger holds.</summary>
    Public Enum enumLedger
        <Description("S")> Sales
        <Description("P")> Purchases
        <Description("N")> Nominal
    End Enum

    ''' <summary>Transaction, delivery, order and quotation entry.</summary>
    Public Enum enumSubLedger
        T
        D
        O
        Q
    End Enum
End Namespace
