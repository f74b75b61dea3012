''' <summary>
''' Holds the xAP ini file name and group constants, the parallel per-file ini cache arrays, and the
''' plugin's log names.
''' </summary>
Module XapAppModule

    Public Const XAP_INI_MASTER_FILE As String = "branelorXap.ini"
    Public Const XAP_INI_MASTER_GROUP As String = "Interface"

    Public LastIniDate() As Date
    Public LastIniFile() As String
    Public LastIniSave() As Boolean
    Public LastIniObject() As IniTool
    Public LastIniUbound As Short

    Public PLUGIN_NAME As String
    Public PLUGIN_DEBUG As String

End Module
