' A short host program that stands in for the ERP application that loads the plug-in: it does the
' host's part and no more. Its settings are files in the current folder, named after each setting.
Module Program
    ''' <summary>
    ''' Args(0) picks the command. "show" takes ledger and sub-ledger names, and "prices" takes a
    ''' data file, ledger, code, item type and item code, for example: prices data.xml Sales C1 S X.
    ''' </summary>
    Sub Main(Args As String())
        Dim P As New clsPricing
        ' The handlers are joined before any command runs, because the tests expect the plug-in to
        ' throw when no SettingsAction handler answers.
        AddHandler P.SettingsAction, AddressOf OnSettingsAction
        AddHandler P.PropertyGridSettings, AddressOf OnPropertyGridSettings

        Select Case Args(0)
            Case "about"
                For Each Line In {P.AboutFullName, P.AboutDescription, P.AboutAuthor, P.AboutCopyright, P.AboutVersion, P.AboutDate,
                                  P.DLLFile, P.UID, P.ToolTipText, $"SortOrder {P.SortOrder}", $"Enabled {P.Enabled}", $"Logo {P.Logo.Size}"}
                    Console.WriteLine(Line)
                Next
            Case "show"
                ' Enum.Parse is case-sensitive here, so names must match the members exactly, such
                ' as Sales and T.
                Console.WriteLine(P.ShowUserControl([Enum].Parse(GetType(enumLedger), Args(1)), [Enum].Parse(GetType(enumSubLedger), Args(2))))
            Case "prices"
                Dim DB As IBSDataContext
                Using R As New StreamReader(Args(1))
                    ' The file must be XmlSerializer's form of IBSDataContext: TranHeads and
                    ' TranLines elements whose fields are attributes.
                    DB = New XmlSerializer(GetType(IBSDataContext)).Deserialize(R)
                End Using
                Dim Rows = P.GetLatestPrices(DB, [Enum].Parse(GetType(enumLedger), Args(2)), Args(3), New Item With {.Type = Args(4), .Code = Args(5)})
                If Rows.Count = 0 Then Console.WriteLine("No prices.")
                For Each R In Rows
                    Console.WriteLine($"{R.pDate:yyyy-MM-dd} price {R.TxPrice} unit {R.TxUnitCode} x {R.TxUnitValue} normalised {R.TxUnitNormalisedPrice} {R.CSCode} {R.CSName}")
                Next
            Case "settings"
                P.EditSettings()
        End Select
    End Sub

    ''' <summary>
    ''' Each setting lives in a file named after it, for example General.xml. A missing file answers
    ''' an empty string, which clsPluginSettings turns into defaults.
    ''' </summary>
    Sub OnSettingsAction(sender As Object, e As PluginSettingsEventArgs)
        Dim F = e.SettingName & ".xml"
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettings Then
            e.SettingValue = If(File.Exists(F), File.ReadAllText(F), "")
        Else
            File.WriteAllText(F, e.SettingValue)
        End If
    End Sub

    ''' <summary>
    ''' sender is the settings object, and the PropertyGrid edits it in place. Any close other than
    ''' OK, including the window's close box, sets Cancel.
    ''' </summary>
    Sub OnPropertyGridSettings(sender As Object, e As CancelEventArgs)
        Using D As New Form With {.Text = "Settings"},
              OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom},
              Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            ' The grid is added first so that it docks last and fills the space the two
            ' bottom-docked buttons leave.
            D.Controls.AddRange({New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill}, OK, Cancel})
            D.AcceptButton = OK
            D.CancelButton = Cancel
            e.Cancel = D.ShowDialog <> DialogResult.OK
        End Using
    End Sub
End Module
