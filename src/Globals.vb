''' <summary>
''' Shared constants for the uninstall tool: its display name, registry key paths relative to a
''' hive, and the names of specific keys under them.
''' </summary>
Module Globals
    Public Const m_friendlyName As String = "Elneto Software Uninstall Add-Ins Tool"
    ''' <summary>
    ''' Same string as m_startFromKey; this is the key under which VB's SaveSetting stores
    ''' per-application settings for the current user.
    ''' </summary>
    Public Const m_elnetoSoftwareTree As String = "Software\VB and VBA Program Settings"
    Public Const m_outlookAddInsTree As String = "Software\Microsoft\Office\Outlook\AddIns"
    ''' <summary>
    ''' Same add-ins path under Wow6432Node, the redirected view where 32-bit programs' keys appear
    ''' on 64-bit Windows.
    ''' </summary>
    Public Const m_wow6432NodeOutlookAddInsTree As String = "Software\Wow6432Node\Microsoft\Office\Outlook\AddIns"
    Public Const m_elnetoSoftwareOriginalKeyName As String = "ElnetoSoftware.Connect"
    Public Const m_elnetoSoftwareEngineKeyName As String = "ElnetoSoftwareEngine.Connect"
    Public Const m_elnetoResiliencyKeyName As String = "ElnetoResiliency"
    'Note OK, because this location is not accessed for deletion; only for parent keys.
    Public Const m_startFromKey As String = "Software\VB and VBA Program Settings"
    Public Const m_SharedDLLsKeys As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\SharedDLLs"
    ''' <summary>
    ''' Wow6432Node view of the SharedDLLs path; the casing differs from the native path, which
    ''' doesn't matter because registry key names are case-insensitive.
    ''' </summary>
    Public Const m_SharedDLLsWowKeys As String = "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\SharedDlls"
    Public Const m_elnetoSoftwareKeyName As String = "ElnetoSoftware"
End Module
