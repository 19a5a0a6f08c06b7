' Stand-in for the host's IBS_DAL library, which can't be had: an in-memory database context that
' holds the rows the host loads, XML-serialisable so that a host can load it from a data file.
Namespace IBS_DAL
    Public Class IBSDataContext
        Public Property TranHeads As New List(Of TranHead)
        Public Property TranLines As New List(Of TranLine)
    End Class

    Public Class TranHead
        <XmlAttribute> Public Property THSysRef As Integer
        <XmlAttribute> Public Property THLedger As String
        <XmlAttribute> Public Property THCSCode As String
        <XmlAttribute> Public Property THDate As Date
        <XmlAttribute> Public Property THName As String
    End Class

    Public Class TranLine
        <XmlAttribute> Public Property TLSysRef As Integer
        <XmlAttribute> Public Property TLTranType As String
        <XmlAttribute> Public Property TLRefCode As String
        <XmlAttribute> Public Property TLQty As Decimal
        <XmlAttribute> Public Property TLUnitCode As String
        <XmlAttribute> Public Property TLUnitValueF As Decimal
        <XmlAttribute> Public Property TLUnitPriceF As Decimal
        <XmlAttribute> Public Property TLNetAmountF As Decimal
    End Class

    Public Class Item
        Public Property Type As String
        Public Property Code As String
    End Class
End Namespace
