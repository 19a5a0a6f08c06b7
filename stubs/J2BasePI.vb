' Stand-in for the host's J2BasePI library, which can't be had: only the members the plug-in uses.
Namespace J2BasePI
    Public Interface iJ2BasePI
        Property GetSuffixName As String
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Image
    End Interface

    Public Interface iJ2BaseSettingsPI
        Property enuSettingsType As App_Library.enumPluginSettingsType
        ''' <summary>The host shows the settings object (sender) for editing; Cancel False saves it.</summary>
        Event PropertyGridSettings As CancelEventHandler
        ''' <summary>The host gets or sets the setting named in the arguments.</summary>
        Event SettingsAction As PluginSettingsEventHandler
        Sub EditSettings()
    End Interface

    Public Class App_Library
        Public Enum enumPluginSettingsType
            None
        End Enum
    End Class

    Public Delegate Sub PluginSettingsEventHandler(sender As Object, e As PluginSettingsEventArgs)

    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            GetSettings
            SetSettings
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class
End Namespace
