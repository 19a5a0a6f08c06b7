Public Class PricingTests
    Private ReadOnly Saved As New List(Of String)
    Private ReadOnly Shown As New IO.StringWriter
    Private ReadOnly DB As New IBSDataContext
    Private ReadOnly X As New Item With {.Type = "S", .Code = "X"}

    Public Sub New()
        ' Console.SetError is process-wide, so each new test instance points it at its own writer.
        Console.SetError(Shown)
    End Sub

    ''' <summary>The plug-in as the host joins it: the host answers GetSettings with Value, or throws Fault.</summary>
    Private Function Plugin(Value As String, Optional Fault As Exception = Nothing) As clsPricing
        Dim P As New clsPricing
        AddHandler P.SettingsAction,
            Sub(s, e)
                ' The fault is thrown for gets and sets alike, before the action is looked at.
                If Fault IsNot Nothing Then Throw Fault
                If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettings Then
                    e.SettingValue = Value
                Else
                    Saved.Add(e.SettingName & ":" & e.SettingValue)
                End If
            End Sub
        Return P
    End Function

    Private Sub Row(Ref As Integer, Ledger As String, CS As String, Day As Integer, Code As String, Qty As Decimal)
        ' THSysRef joins the head to its line. The price is Ref and the net amount is Ref times
        ' Qty, so each price identifies its row: Ref 2 with Qty 4 gives price 2 and net 8. THName
        ' is padded with spaces, yet the test below expects "C1" back.
        DB.TranHeads.Add(New TranHead With {.THSysRef = Ref, .THLedger = Ledger, .THCSCode = CS, .THDate = #2026-01-01#.AddDays(Day), .THName = " " & CS & " "})
        DB.TranLines.Add(New TranLine With {.TLSysRef = Ref, .TLTranType = "S", .TLRefCode = Code, .TLQty = Qty, .TLUnitCode = "EA", .TLUnitValueF = 1, .TLUnitPriceF = Ref, .TLNetAmountF = Ref * Qty})
    End Sub

    <Fact>
    Public Sub SalesPricesAreTheCustomersLatest()
        Row(1, "S", "C1", 1, "X", 1)
        Row(2, "S", "C1", 3, "X", 4)
        Row(3, "S", "C1", 2, "X", 1)
        Row(4, "S", "C1", 9, "X", 0)
        Row(5, "S", "C2", 9, "X", 1)
        Row(6, "S", "C1", 9, "Y", 1)
        Row(7, "P", "C1", 9, "X", 1)
        ' Rows 1, 2 and 3 fit, and the test expects row 4 (quantity 0) to be left out. Row 5 has
        ' another customer, row 6 another item and row 7 the purchase ledger. Newest first, that
        ' gives row 2 (day 3), then row 3 (day 2); the limit of 2 drops row 1. The normalised
        ' price equals the price because the unit value is 1.
        Dim L = Plugin(New clsPluginSettings With {.ListLastNPrices = 2}.SerializeToXML).GetLatestPrices(DB, enumLedger.Sales, "C1", X)
        Assert.Equal({(2D, 2D), (3D, 3D)}, L.Select(Function(r) (r.TxPrice, r.TxUnitNormalisedPrice)))
        Assert.Equal("C1", L(0).CSName)
    End Sub

    <Fact>
    Public Sub PurchasePricesComeFromEverySupplier()
        Row(1, "P", "S1", 1, "X", 1)
        Row(2, "P", "S2", 2, "X", 1)
        Row(3, "S", "S1", 3, "X", 1)
        ' Empty settings give the default limit of 10. Purchase prices come from both suppliers,
        ' newest first, whatever the code passed; the sales row is left out.
        Dim L = Plugin("").GetLatestPrices(DB, enumLedger.Purchases, "S1", X)
        Assert.Equal({"S2 S2 2 2", "S1 S1 1 1"}, L.Select(Function(r) $"{r.CSCode} {r.CSName} {r.TxPrice} {r.TxUnitNormalisedPrice}"))
    End Sub

    <Fact>
    Public Sub PriceFailuresGiveAnEmptyListAndShowTheError()
        Row(1, "S", "C1", 1, "X", 1)
        Assert.Empty(Plugin("").GetLatestPrices(DB, enumLedger.Nominal, "C1", X))
        Assert.Contains("NotImplementedException", Shown.ToString)
        Assert.Contains("captured an exception", Shown.ToString)
        ' A host that answers Nothing leaves no settings to read, and this too gives an empty
        ' list.
        Assert.Empty(Plugin(Nothing).GetLatestPrices(DB, enumLedger.Sales, "C1", X))
        Assert.Contains("Could not get Settigns", Shown.ToString)
        ' Cleared so that the next check sees only what myAppException writes: its message alone,
        ' not the full exception.
        Shown.GetStringBuilder.Clear()
        Assert.Empty(Plugin("", New J2Errors.myAppException("Host busy")).GetLatestPrices(DB, enumLedger.Sales, "C1", X))
        Assert.Equal("Host busy" & Environment.NewLine, Shown.ToString)
    End Sub

    <Fact>
    Public Sub ShowUserControlFollowsEachSetting()
        Dim Names = {"ShowInSalesTransactions", "ShowInSalesDeliveryTransactions", "ShowInSalesOrderTransactions",
                     "ShowInPurchaseTransactions", "ShowInPurchaseDeliveryTransactions", "ShowInPurchaseOrderTransactions"}
        Dim Subs = {enumSubLedger.T, enumSubLedger.D, enumSubLedger.O}
        For i = 0 To 5
            Dim S As New clsPluginSettings
            ' Exactly one of the six flags is set true and the rest false.
            For Each N In Names : CallByName(S, N, CallType.Let, N = Names(i)) : Next
            Dim P = Plugin(S.SerializeToXML)
            For Each L As enumLedger In [Enum].GetValues(GetType(enumLedger))
                For Each SL As enumSubLedger In [Enum].GetValues(GetType(enumSubLedger))
                    ' i from 0 to 2 maps to Sales and i from 3 to 5 to Purchases, and i Mod 3
                    ' picks T, D or O. Q and Nominal are never shown.
                    Assert.Equal(L = If(i < 3, enumLedger.Sales, enumLedger.Purchases) AndAlso SL = Subs(i Mod 3), P.ShowUserControl(L, SL))
                Next
            Next
        Next
        ' ShowUserControl lets settings failures throw rather than returning False, and so does a
        ' plug-in with no SettingsAction handler.
        Assert.Contains("Settigns", Assert.Throws(Of Exception)(Function() Plugin(Nothing).ShowUserControl(enumLedger.Sales, enumSubLedger.T)).Message)
        Assert.Contains("not handled", Assert.Throws(Of Exception)(Function() New clsPricing().ShowUserControl(enumLedger.Sales, enumSubLedger.T)).Message)
    End Sub

    <Theory, InlineData("", True), InlineData("", False), InlineData(Nothing, True)>
    Public Sub EditSettingsSavesOnlyWhatIsConfirmed(Value As String, OK As Boolean)
        Dim P = Plugin(Value)
        AddHandler P.PropertyGridSettings,
            Sub(s, e)
                ' s is bound late; the settings are changed before the answer is given.
                s.ListLastNPrices = 3
                e.Cancel = Not OK
            End Sub
        P.EditSettings()
        ' One save under "General" is expected, and only when the settings were read and the edit
        ' confirmed.
        Assert.Equal(If(Value IsNot Nothing AndAlso OK, {"General:" & New clsPluginSettings With {.ListLastNPrices = 3}.SerializeToXML}, {}), Saved)
    End Sub

    <Fact>
    Public Sub IdentityComesFromTheSettings()
        Dim P = Plugin(New clsPluginSettings With {.Enabled = False, .SortOrder = 7}.SerializeToXML)
        Assert.False(P.Enabled)
        Assert.Equal(7, P.SortOrder)
        Dim D = Plugin("")
        ' With no stored settings the plug-in is enabled and shows for T, D and O in both ledgers.
        Assert.True(D.Enabled AndAlso {enumSubLedger.T, enumSubLedger.D, enumSubLedger.O}.All(Function(SL) D.ShowUserControl(enumLedger.Sales, SL) AndAlso D.ShowUserControl(enumLedger.Purchases, SL)))
        Assert.IsAssignableFrom(Of Drawing.Image)(P.Logo)
    End Sub
End Class
