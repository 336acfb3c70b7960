' Stand-in for the host program's library J2BasePI: the plug-in interfaces and the settings event
' that the plug-in and the example host use.
Namespace J2BasePI

    Public Interface iJ2BasePI
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As System.Drawing.Image
        ReadOnly Property Name As String
        Sub PluginInitialized()
    End Interface

    Public Delegate Sub PluginSettingsEventHandler(ByVal sender As Object, ByVal e As PluginSettingsEventArgs)

    ''' <summary>
    ''' Asks the host to load or save one setting of a plug-in; SettingValue is the setting's XML text.
    ''' </summary>
    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            Load
            Save
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As Object
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class

    Public Interface iJ2BaseSettingsPI
        Event PropertyGridSettings(ByVal sender As Object, ByVal e As CancelEventArgs)
        Event SettingsAction As PluginSettingsEventHandler
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
        Sub EditSettings()
    End Interface

    Public Interface iLogMessages
        Event LogMessage(ByVal Sender As Object, ByVal Message As String)
    End Interface

End Namespace
