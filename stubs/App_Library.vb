' Stand-in for the host program's library App_Library: only the members that the plug-in uses.
Namespace App_Library

    Public Enum enumPluginSettingsType
        [Default] = 0
    End Enum

End Namespace
