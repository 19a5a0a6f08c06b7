' Supplies a host application with recent transaction prices for an item and tells it whether the
' pricing control should appear for a given ledger and sub-ledger. Settings come from the host
' through the SettingsAction event as XML. They are deserialized into clsPluginSettings and cached
' in _Settings by GetSettings, which GetLatestPrices, ShowUserControl, SortOrder and Enabled call
' first. EditSettings reads the same XML and raises PropertyGridSettings so the host can edit it,
' then writes it back only when the handler clears Cancel. A SettingsAction handler must be
' attached before any settings-dependent member runs, otherwise an exception is thrown.
Imports System.ComponentModel
Imports J2BasePI
Imports IBS_DAL
Imports NORVORA
Imports NORVORA.J2Dialogue
Imports System.IO
Imports NORVORA.J2Logs
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports NORVORA.EnumerationExtensions
Imports IBSPI

Public Class clsPricing : Implements iJ2BasePI, IIBSPI, iJ2BaseSettingsPI, iPricing
    ' Most of what pertains to property grid comes from iJ2BasePI or iJ2BaseSettingsPI interfaces.
    ''' <summary>
    ''' Property to denote the suffix name in a disambiguated methodcall
    ''' </summary>
    ''' <remarks>This is a plugin internal property.</remarks>
    Public Property GetSuffixName As String = "" Implements iJ2BasePI.GetSuffixName

    ''' <summary>
    ''' Property to denote what on type of preferneces the plugin should support to handle. See J2App_Library.enumPluginSettingsType.
    ''' </summary>
    ''' <remarks>This is a plugin internal property.</remarks>
    Public Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType = App_Library.enumPluginSettingsType.None Implements iJ2BaseSettingsPI.enuSettingsType

    Private _ContextMenuStrip As ContextMenuStrip = Nothing
    ''' <summary>
    ''' Cached settings, filled once by GetSettings when still Nothing; nothing in this class
    ''' reloads it afterwards.
    ''' </summary>
    Friend _Settings As clsPluginSettings = Nothing

    ''' <summary>
    ''' Returns at most ListLastNPrices lines for the item, newest transaction date first, skipping
    ''' zero-quantity lines. Sales lines are limited to the given customer code, while purchase
    ''' lines are not filtered by CSCode. Any exception is shown to the user rather than rethrown.
    ''' Since AddRange runs only after a query has fully materialised, a failure returns an empty
    ''' list.
    ''' </summary>
    Public Function GetLatestPrices(DB As IBS_DAL.IBSDataContext, Ledger As enumLedger,
                                    CSCode As String, Item As Item) As List(Of (pDate As Date, TxPrice As Decimal, TxUnitCode As String, TxUnitValue As Decimal, TxUnitNormalisedPrice As Decimal, CSCode As String, CSName As String)) Implements iPricing.GetLatestPrices
        Dim L As New List(Of (pDate As Date, TxPrice As Decimal, TxUnitCode As String, TxUnitValue As Decimal, TxUnitNormalisedPrice As Decimal, CSCode As String, CSName As String))

        Try
            GetSettings()

            Select Case Ledger
                Case enumLedger.Sales
                    ' The normalised price is net amount divided by quantity, so a net of 50 over
                    ' a quantity of 4 gives 12.5. The non-zero quantity condition keeps a zero
                    ' divisor out of this division.
                    Dim pRes = From o In DB.TranLines Join oTH In DB.TranHeads On o.TLSysRef Equals oTH.THSysRef
                               Where oTH.THLedger.Equals(Ledger.GetStringReference) AndAlso
                                      oTH.THCSCode.Equals(CSCode) AndAlso
                                      o.TLTranType.Equals(Item.Type) AndAlso
                                      o.TLRefCode.Equals(Item.Code) AndAlso
                                      Not o.TLQty.Equals(0D)
                               Order By oTH.THDate Descending
                               Take _Settings.ListLastNPrices
                               Select (pDate:=oTH.THDate, TxPrice:=o.TLUnitPriceF, TxUnitCode:=o.TLUnitCode, TxUnitValue:=o.TLUnitValueF, TxUnitNormalisedPrice:=(o.TLNetAmountF / o.TLQty), CSCode:=oTH.THCSCode, CSName:=oTH.THName.Trim)

                    L.AddRange(pRes.ToArray)

                Case enumLedger.Purchases
                    ' This query has no THCSCode condition, so it returns prices from any
                    ' supplier; the CSCode and CSName in each tuple identify which one.
                    Dim pRes = From o In DB.TranLines Join oTH In DB.TranHeads On o.TLSysRef Equals oTH.THSysRef
                               Where oTH.THLedger.Equals(Ledger.GetStringReference) AndAlso
                                      o.TLTranType.Equals(Item.Type) AndAlso
                                      o.TLRefCode.Equals(Item.Code) AndAlso
                                      Not o.TLQty.Equals(0D)
                               Order By oTH.THDate Descending
                               Take _Settings.ListLastNPrices
                               Select (pDate:=oTH.THDate, TxPrice:=o.TLUnitPriceF, TxUnitCode:=o.TLUnitCode, TxUnitValue:=o.TLUnitValueF, TxUnitNormalisedPrice:=(o.TLNetAmountF / o.TLQty), CSCode:=oTH.THCSCode, CSName:=oTH.THName.Trim)

                    L.AddRange(pRes.ToArray)

                Case Else
                    ' Any other ledger reaches the generic Catch below. There it is logged and
                    ' reported, and an empty list is returned.
                    Throw New NotImplementedException(String.Format("Method GetlatestPrices() is not implemented for Ledger: '{0}'.", [Enum].GetName(GetType(enumLedger), Ledger)))
            End Select
        Catch ex As J2Errors.myAppException
            ' Application exceptions show their own message without being logged, unlike the
            ' generic branch below.
            ErrorMsg(ex.Message, "", Nothing, DialogueIcon.Error)
        Catch ex As Exception
            LogError(ex, Nothing, 0)
            ErrorMsg($"Plugin '{AboutFullName}' captured an exception while{Environment.NewLine}retrieving the latest prices!", "", Nothing, DialogueIcon.Error)
        End Try

        Return L
    End Function

    ''' <summary>
    ''' Returns True only for sub-ledgers T, D and O of the Sales or Purchases ledgers whose
    ''' matching Show flag is set. Every other combination hides the control. GetSettings is called
    ''' outside any Try, so a missing settings handler or missing settings propagate to the caller.
    ''' </summary>
    Public Function ShowUserControl(Ledger As enumLedger, SubLedger As enumSubLedger) As Boolean Implements iPricing.ShowUserControl
        ' Ignore starts True, so a case that sets nothing still hides the control.
        Dim Ignore As Boolean = True

        GetSettings()

        Select Case Ledger
            Case enumLedger.Sales
                Select Case SubLedger
                    Case enumSubLedger.T : Ignore = Not _Settings.ShowInSalesTransactions
                    Case enumSubLedger.D : Ignore = Not _Settings.ShowInSalesDeliveryTransactions
                    Case enumSubLedger.O : Ignore = Not _Settings.ShowInSalesOrderTransactions
                    Case Else : Ignore = True
                End Select
            Case enumLedger.Purchases
                Select Case SubLedger
                    Case enumSubLedger.T : Ignore = Not _Settings.ShowInPurchaseTransactions
                    Case enumSubLedger.D : Ignore = Not _Settings.ShowInPurchaseDeliveryTransactions
                    Case enumSubLedger.O : Ignore = Not _Settings.ShowInPurchaseOrderTransactions
                    Case Else : Ignore = True
                End Select
            Case Else : Ignore = True
        End Select

        Return Not Ignore
    End Function

#Region "iBasePI"
    Public Event PropertyGridSettings As CancelEventHandler Implements iJ2BaseSettingsPI.PropertyGridSettings

    Public Event SettingsAction As PluginSettingsEventHandler Implements iJ2BaseSettingsPI.SettingsAction

    ''' <summary>
    ''' Passed ByRef so the caller can read what the handler writes into SettingValue. With no
    ''' handler attached this throws instead of silently leaving SettingValue empty.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub

    ''' <summary>
    ''' Round-trips the "General" settings through the host. If the host returns no value, nothing
    ''' is edited or saved.
    ''' </summary>
    Public Sub EditSettings() Implements iJ2BaseSettingsPI.EditSettings
        Dim oPluginSettings As clsPluginSettings = Nothing
        Dim SettingArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettings,
                                                             .Plugin = Me, .SettingName = "General"}

        RaiseSettingAction(SettingArgs)
        If SettingArgs.SettingValue IsNot Nothing Then
            oPluginSettings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)

            ' Cancel starts True, so settings are saved only if a PropertyGridSettings handler
            ' explicitly sets it to False; with no handler attached, nothing is written.
            Dim EA As New CancelEventArgs With {.Cancel = True}
            RaiseEvent PropertyGridSettings(oPluginSettings, EA)

            If EA.Cancel = False Then
                SettingArgs.SettingValue = oPluginSettings.SerializeToXML
                ' The same argument object is reused, so the plugin and setting name carry over
                ' and only the action and value change.
                SettingArgs.SettingAction = PluginSettingsEventArgs.enumSettingAction.SetSettings
                RaiseSettingAction(SettingArgs)
            End If
        End If
    End Sub
#End Region

    Private ReadOnly Property Name As String Implements IIBSPI.Name
        Get
            ' Always Nothing; the display name comes from AboutFullName.
            Return Nothing
        End Get
    End Property

    Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized
    End Sub

    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            ' SortOrder reads the cached settings, so it depends on the host answering the
            ' settings request.
            GetSettings()
            Return _Settings.SortOrder
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements IIBSPI.Enabled
        Get
            ' As with SortOrder, this reads the cached settings and needs a SettingsAction
            ' handler.
            GetSettings()
            Return _Settings.Enabled
        End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
        Get
            Return "NORVORA Limited Development Team"
        End Get
    End Property
    Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
        Get
            Return "© NORVORA Limited"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
        Get
            Return "NORVORA Software Client / Supplier Pricing"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
        Get
            Return "NORVORA Software Client / Supplier Pricing"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
        Get
            ' The date is the last write time of the loaded assembly file, not a value stored in
            ' the assembly.
            Return New FileInfo([Assembly].GetExecutingAssembly.Location).LastWriteTime
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
        Get
            ' Taken from the assembly name, so it follows the assembly's version attribute.
            Return [Assembly].GetExecutingAssembly.GetName.Version
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
        Get
            Return New FileInfo([Assembly].GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iJ2BasePI.ContextMenuStrip
        Get
            ' Whatever is held in _ContextMenuStrip, which starts as Nothing.
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements iJ2BasePI.ToolTipText
        Get
            ' Reuses AboutDescription, so the tooltip follows any change to that text.
            Return AboutDescription
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements iJ2BasePI.UID
        Get
            ' A fixed GUID literal, so the same identifier is returned on every load.
            Return Guid.Parse("610a6302-b8c9-4b69-8bd8-8cd88dbf12a2")
        End Get
    End Property

    Public ReadOnly Property Logo As Image Implements iJ2BasePI.Logo, IIBSPI.Logo
        Get
            Return My.Resources.Pricing_J2_Software
        End Get
    End Property

    ''' <summary>
    ''' Loads settings only while _Settings is Nothing, so the host is asked at most once per
    ''' successful load. It throws when the host returns no value, and RaiseSettingAction throws
    ''' when no handler is attached. Callers outside a Try therefore see both failures.
    ''' </summary>
    Private Sub GetSettings()
        ' Gets Settings from the Hosting Application.

        If _Settings Is Nothing Then
            Dim SettingArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettings,
                                                                 .Plugin = Me, .SettingName = "General"}

            RaiseSettingAction(SettingArgs)
            If SettingArgs.SettingValue IsNot Nothing Then
                _Settings = clsPluginSettings.DeserializeFromXML(SettingArgs.SettingValue)
            Else
                Throw New Exception("Could not get Settigns for this Plugin!")
            End If
        End If
    End Sub

End Class
