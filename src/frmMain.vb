' Removes the installed traces of a family of mail-client add-ins. It ends their running
' processes, deletes their registry keys and values, drops their Control Panel uninstall entries,
' unregisters and deletes their DLLs and folders, and removes trusted-location entries. The
' uninstall button handler drives the whole run in a fixed order: processes first, registry
' cleanup next, files and folders last. Any command-line argument makes the form run that handler
' hidden during load and then close itself. The flag m_showErrorMessages is read once at load. It
' gates every message routed through MyMsgBox, and it switches the file and DLL methods between
' stopping at an error and resuming past it.
Option Strict Off
Option Explicit On
Friend Class frmMain
	Inherits System.Windows.Forms.Form

#Region " Private data "

    ''' <summary>
    ''' Set only in frmMain_Load. When False, MyMsgBox shows nothing, and the file and DLL methods
    ''' use Resume Next instead of jumping to their handlers.
    ''' </summary>
    Dim m_showErrorMessages As Boolean

#End Region

#Region " Private methods for loading and invoking DLLs "

    ''' <summary>
    ''' Used only by APIInvoke, which loads a DLL by path, looks up an export by name, calls it and
    ''' frees the module. Auto lets LoadLibrary marshal the path in the platform's string form;
    ''' GetProcAddress, declared without Auto, receives an ANSI export name.
    ''' </summary>
    Private Declare Auto Function LoadLibrary Lib "kernel32" (ByVal dllPath As String) As IntPtr
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal moduleHandle As IntPtr, ByVal procName As String) As IntPtr
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal moduleHandle As IntPtr) As Integer
    ''' <summary>
    ''' Matches a parameterless export returning an Integer; APIInvoke calls it through
    ''' DynamicInvoke and discards the returned code.
    ''' </summary>
    Private Delegate Function DLLSelfUnregister() As Integer

#End Region

#Region " Registry constants "

    ''' <summary>
    ''' These are the Win32 predefined root handle values. DeleteKey compares against them only to
    ''' choose the matching managed root, while CRegistry.OpenKey receives them unchanged.
    ''' </summary>
    Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Const HKEY_CURRENT_USER As Integer = &H80000001
    Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    ''' <summary>
    ''' Passed to CRegistry.OpenKey in both value-cleanup methods, so that they can list and delete
    ''' values.
    ''' </summary>
    Const KEY_ALL_ACCESS As Integer = &H3F

#End Region

    ''' <summary>
    ''' Handles the form's Load event: it reads the message setting and then either shows the idle
    ''' state or starts a silent run.
    ''' </summary>
    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        ' GetSetting returns the default "False" when nothing is stored, and with Option Strict
        ' Off the string is converted to Boolean, so a stored "True" turns messages on. If the
        ' conversion fails, Resume Next leaves the flag at False.
        Me.m_showErrorMessages = GetSetting("ElnetoSoftware", "Uninstaller", "ShowErrorMessages", "False")
        Me.Text = "Elneto Software Uninstall Add-Ins Tool"
        ' Any argument, whatever its text, starts a silent run. The form is hidden before the
        ' handler runs, which later suppresses the closing "Done." box.
        If My.Application.CommandLineArgs.Count > 0 Then
            Me.Visible = False
            cmdUninstall_Click(Me, New EventArgs())
        Else
            If Me.m_showErrorMessages Then
                lblProgress.Text = "Ready (showing error messages)"
            Else
                lblProgress.Text = "Ready"
            End If
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The order of steps matters: processes that could hold the keys or files are ended first,
    ''' registry cleanup follows, and file deletion comes last. Resume Next lets each step run even
    ''' if an earlier one raised an error.
    ''' </summary>
    Private Sub cmdUninstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUninstall.Click
        On Error Resume Next
        lblProgress.Text = "Checking for running executables..."
        ' All work runs on the UI thread, so DoEvents is what lets the new label text paint before
        ' the next long step.
        Application.DoEvents()
        DetectAndExitOutlookProcesses()

        lblProgress.Text = "Cleaning registry entries..."
        Application.DoEvents()
        ' Each add-in key is tried under both HKCU and HKLM, first in the native view and then
        ' under Wow6432Node. DeleteKey passes over a key that does not exist.
        Dim fullKeyName As String = "Software\Microsoft\Office\Outlook\AddIns\ElnetoSoftware.Connect"
        DeleteKey(fullKeyName, HKEY_CURRENT_USER)
        DeleteKey(fullKeyName, HKEY_LOCAL_MACHINE)
        fullKeyName = "Software\Microsoft\Office\Outlook\AddIns\ElnetoSoftwareEngine.Connect"
        DeleteKey(fullKeyName, HKEY_CURRENT_USER)
        DeleteKey(fullKeyName, HKEY_LOCAL_MACHINE)
        fullKeyName = "Software\Microsoft\Office\Outlook\AddIns\ElnetoResiliency"
        DeleteKey(fullKeyName, HKEY_CURRENT_USER)
        DeleteKey(fullKeyName, HKEY_LOCAL_MACHINE)

        fullKeyName = "Software\Wow6432Node\Microsoft\Office\Outlook\AddIns\ElnetoSoftware.Connect"
        DeleteKey(fullKeyName, HKEY_CURRENT_USER)
        DeleteKey(fullKeyName, HKEY_LOCAL_MACHINE)
        fullKeyName = "Software\Wow6432Node\Microsoft\Office\Outlook\AddIns\ElnetoSoftwareEngine.Connect"
        DeleteKey(fullKeyName, HKEY_CURRENT_USER)
        DeleteKey(fullKeyName, HKEY_LOCAL_MACHINE)
        fullKeyName = "Software\Wow6432Node\Microsoft\Office\Outlook\AddIns\ElnetoResiliency"
        DeleteKey(fullKeyName, HKEY_CURRENT_USER)
        DeleteKey(fullKeyName, HKEY_LOCAL_MACHINE)

        ' Named arguments only; the order of the two parameters is the reverse of the earlier
        ' calls.
        DeleteKey(hkeyWanted:=HKEY_CURRENT_USER, fullKeyName:="SOFTWARE\Classes\ElnetoSoftwareEngine.Connect\CLSID")
        DeleteKey(hkeyWanted:=HKEY_CURRENT_USER, fullKeyName:="SOFTWARE\Microsoft\Office\16.0\Outlook\Addins\ElnetoSoftwareEngine.Connect")


        ' In "...\CLSID" paths, DeleteKey removes only the CLSID child, and the key above it
        ' stays. Registry names are case-insensitive, so the lower-case GUID spelling used below
        ' reaches the same key as this one.
        DeleteKey(hkeyWanted:=HKEY_CLASSES_ROOT, fullKeyName:="ElnetoSoftwareEngine.Connect\CLSID")
        DeleteKey(hkeyWanted:=HKEY_CLASSES_ROOT, fullKeyName:="CLSID\{54015994-C260-4197-ADE7-D28DB6A5A8A7}")
        DeleteKey(hkeyWanted:=HKEY_CLASSES_ROOT, fullKeyName:="Wow6432Node\ElnetoSoftwareEngine.Connect\CLSID")
        DeleteKey(hkeyWanted:=HKEY_CLASSES_ROOT, fullKeyName:="WOW6432Node\CLSID\{54015994-C260-4197-ADE7-D28DB6A5A8A7}")

        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\WOW6432Node\ElnetoSoftware")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\ElnetoSoftware")

        ' Mirror copies of the same add-in and class keys, kept under the ClickToRun
        ' REGISTRY\MACHINE tree in HKLM.
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\Outlook\Addins\ElnetoSoftwareEngine.Connect")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Classes\CLSID\{54015994-c260-4197-ade7-d28db6a5a8a7}")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Classes\ElnetoSoftwareEngine.Connect\CLSID")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\Outlook\Addins\ElnetoResiliency")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\Outlook\Addins\ElnetoSoftwareEngine.Connect")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Classes\Wow6432Node\CLSID\{54015994-c260-4197-ade7-d28db6a5a8a7}")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Classes\Wow6432Node\ElnetoSoftwareEngine.Connect\CLSID")
        DeleteKey(hkeyWanted:=HKEY_LOCAL_MACHINE, fullKeyName:="SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\Outlook\Addins\ElnetoResiliency")
        ' Clears the add-ins' entries from each version's DisabledItems list under HKCU.
        DeleteResiliencyValue()

        ' Removes the per-user settings keys, including the one frmMain_Load read. The flag
        ' already held in memory is not affected.
        DeleteElnetoSoftwareKeys()
        DeleteElnetoSoftwareSharedDLLsKeys()

        ' Uninstall entries are tried in three places, and each later place is searched only if
        ' the earlier ones removed nothing.
        DeleteControlPanelEntries()

        lblProgress.Text = "Deleting files and folders..."
        Application.DoEvents()
        UnregisterAndDeleteFilesAndFolders()

        lblProgress.Text = "Done"
        Application.DoEvents()
        ' In a silent run the form is hidden, so the completion box is skipped and the form just
        ' closes.
        If Me.Visible Then
            MsgBox("Done.", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
        End If

        Me.Close()
        Exit Sub
ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName)
    End Sub

    ''' <summary>
    ''' Names are given without the .exe extension, as GetProcessesByName expects. Each call handles
    ''' its own errors, so one failure does not stop the later names. The function returns the
    ''' default False, and the individual results are not combined.
    ''' </summary>
    Function DetectAndExitOutlookProcesses() As Boolean
        On Error GoTo ErrorOccurred

        DetectAndExitProcess("outlook")
        DetectAndExitProcess("tutis") 'The workflow designer process
        DetectAndExitProcess("printhelperex")
        DetectAndExitProcess("teoengine")
        DetectAndExitProcess("teo")
        DetectAndExitProcess("upgradeinstaller")

        Exit Function
ErrorOccurred:
        MyMsgBox("Error occurred. Reason: " & Err.Description, MsgBoxStyle.OkOnly, "DetectOutlook")
    End Function

    ''' <summary>
    ''' Returns True once at least one process with the name exists, even if ending it then fails.
    ''' Kill ends the process at once, without waiting for it to exit and without any save prompt.
    ''' </summary>
    Private Function DetectAndExitProcess(ByVal processExeName As String) As Boolean

        On Error GoTo ErrorOccurred
        DetectAndExitProcess = False
        ' When no process matches, GetProcessesByName returns an empty array, so the loop body
        ' never runs and the result stays False.
        Dim prcs() As Process = System.Diagnostics.Process.GetProcessesByName(processExeName)
        If prcs IsNot Nothing Then
            ' The loop counts from 1, so the array index is processIdx - 1. For example, two
            ' matches give indices 0 and 1.
            For processIdx As Integer = 1 To prcs.GetLength(0)
                DetectAndExitProcess = True
                Dim prc As Process = prcs(processIdx - 1)
                If prc IsNot Nothing Then
                    prc.Kill()
                    prc.Close()
                    prc = Nothing
                End If
            Next
        End If


        Exit Function
ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "DetectAndExitProcess")
    End Function

    ''' <summary>
    ''' Deletes one key together with everything below it, relative to the chosen root. Errors are
    ''' ignored, such as a missing key or lack of write access to HKLM or HKCR.
    ''' </summary>
    Private Sub DeleteKey(ByVal fullKeyName As String, ByVal hkeyWanted As Integer)

        On Error Resume Next

        Dim reg As Microsoft.Win32.RegistryKey
        Dim writableMode As Boolean = True
        ' For "Software\Microsoft\Office\Outlook\AddIns\X", the parent "...\AddIns" is opened
        ' writable and the tree "X" is deleted from it. The path helpers work here because registry
        ' paths also use backslashes.
        Dim parentKeyName As String = System.IO.Path.GetDirectoryName(fullKeyName)
        ' For example, "CLSID\{...}" gives parent "CLSID" and leaf "{...}", so only that one class
        ' key is removed.
        Dim leafKeyName As String = System.IO.Path.GetFileName(fullKeyName)

        'open key based on root key constant
        If hkeyWanted = HKEY_CURRENT_USER Then
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(parentKeyName, writableMode)
        ElseIf hkeyWanted = HKEY_LOCAL_MACHINE Then
            reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(parentKeyName, writableMode)
        ElseIf hkeyWanted = HKEY_CLASSES_ROOT Then
            reg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(parentKeyName, writableMode)
        Else
            ' Any root value not matched above falls back to HKCU.
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(parentKeyName, writableMode)
        End If

        'Key found. Delete it from registry
        If Not reg Is Nothing Then
            ' DeleteSubKeyTree raises an error when the leaf is absent. Resume Next passes it, and
            ' Err.Clear drops it so that it does not linger in Err.
            reg.DeleteSubKeyTree(leafKeyName)
            Err.Clear()
            reg.Close()
        End If
        reg = Nothing

        Exit Sub
ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "Elneto Software Uninstall Add-Ins Tool")
    End Sub

    'Deletes values of the form:
    '   HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\SharedDLLs
    '   C:\Windows\System32\mxok17uddf.dll
    Private Sub DeleteElnetoSoftwareSharedDLLsKeys()
        On Error Resume Next
        ' Re-sets the same window title as frmMain_Load does.
        Me.Text = "Elneto Software Uninstall Add-Ins Tool"
        Dim reg As New CRegistry
        Dim useKey As Integer
        Dim entries() As String
        Dim i As Integer

		'64-bit, 32-bit, and PA platforms
        useKey = reg.OpenKey("SOFTWARE\Microsoft\Windows\CurrentVersion\SharedDLLs", HKEY_LOCAL_MACHINE, KEY_ALL_ACCESS)
        If useKey = 0 Then
            entries = reg.GetValueNames()
            For i = 0 To entries.Length - 1
                If entries(i).Contains("\Common Files\Elneto Software") Then
                    ' The message appears before the delete and only when messages are on; it has
                    ' a single OK button and its answer is not read.
                    MyMsgBox("Deleted Vaule Name: " & entries(i), MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName)
                    reg.DeleteValue(entries(i))
                End If
            Next
        End If
        reg = Nothing

		'64-bit, 32-bit, and not PA platforms
        reg = New CRegistry()
        useKey = reg.OpenKey("SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\SharedDlls", HKEY_LOCAL_MACHINE, KEY_ALL_ACCESS)
        If useKey = 0 Then
            entries = reg.GetValueNames()
            For i = 0 To entries.Length - 1
                If entries(i).Contains("\Common Files\Elneto Software") Then
                    MyMsgBox("Delete Vaule Name: " & entries(i), MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName)
                    reg.DeleteValue(entries(i))
                End If
            Next
        End If
        reg = Nothing

        Exit Sub
ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName)
    End Sub

    'Deletes values of the form:
    '   HKCU\Software\VB and VBA Program Settings\ElnetoSoftware.Connect
    '   HKCU\Software\VB and VBA Program Settings\ElnetoSoftware.ConnectEx
    '   HKCU\Software\VB and VBA Program Settings\ElnetoSoftware.JunkMailFiltering
    '   HKCU\Software\VB and VBA Program Settings\ElnetoSoftware.JunkMailFilteringEx
    '   HKCU\Software\VB and VBA Program Settings\ElnetoSoftware.LibraryDMS
    Private Sub DeleteElnetoSoftwareKeys()
        On Error Resume Next
        Me.Text = "Elneto Software Uninstall Add-Ins Tool"
        Dim reg As New CRegistry
        Dim useKey As Integer
        Dim ret As String

		'64-bit, 32-bit, and PA platforms
        useKey = reg.OpenKey("Software\VB and VBA Program Settings", HKEY_CURRENT_USER, KEY_ALL_ACCESS)
        If useKey = 0 Then
            ' After a delete the walk restarts from FindFirst instead of continuing with FindNext.
            ' A non-matching name advances with FindNext, and the loop ends when an empty name
            ' comes back.
            ret = reg.FindFirst()
            While ret <> ""
                If Strings.Left(ret, Len("ElnetoSoftware")) = "ElnetoSoftware" Then
                    reg.DeleteKey(ret)
                    ret = reg.FindFirst()
                Else
                    ret = reg.FindNext()
                End If
            End While
        End If
        reg = Nothing

        Exit Sub

ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName)
    End Sub


    ''' <summary>
    ''' Covers versions 11.0, 12.0, 14.0, 15.0 and 16.0 under HKCU. The WOW6432Node copies are tried
    ''' only when the process is 64-bit (IntPtr.Size = 8). Returns True after every path has been
    ''' tried; the per-path results are dropped.
    ''' </summary>
    Function DeleteResiliencyValue() As Boolean
        On Error Resume Next
        Dim keyPath As String

        keyPath = "Software\Microsoft\Office\11.0\Outlook\Resiliency"
        DeleteSpecificResiliencyValue(keyPath)

        keyPath = "Software\Microsoft\Office\12.0\Outlook\Resiliency"
        DeleteSpecificResiliencyValue(keyPath)

        keyPath = "Software\Microsoft\Office\14.0\Outlook\Resiliency"
        DeleteSpecificResiliencyValue(keyPath)

        keyPath = "Software\Microsoft\Office\15.0\Outlook\Resiliency"
        DeleteSpecificResiliencyValue(keyPath)

        keyPath = "Software\Microsoft\Office\16.0\Outlook\Resiliency"
        DeleteSpecificResiliencyValue(keyPath)

        If IntPtr.Size = 8 Then
            keyPath = "Software\WOW6432Node\Microsoft\Office\11.0\Outlook\Resiliency"
            DeleteSpecificResiliencyValue(keyPath)

            keyPath = "Software\WOW6432Node\Microsoft\Office\12.0\Outlook\Resiliency"
            DeleteSpecificResiliencyValue(keyPath)

            keyPath = "Software\WOW6432Node\Microsoft\Office\14.0\Outlook\Resiliency"
            DeleteSpecificResiliencyValue(keyPath)

            keyPath = "Software\WOW6432Node\Microsoft\Office\15.0\Outlook\Resiliency"
            DeleteSpecificResiliencyValue(keyPath)

            keyPath = "Software\WOW6432Node\Microsoft\Office\16.0\Outlook\Resiliency"
            DeleteSpecificResiliencyValue(keyPath)
        End If

        DeleteResiliencyValue = True
        Exit Function

ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ResetAddIn.DeleteResiliencyKey")
        Exit Function
    End Function

    ''' <summary>
    ''' Opens "&lt;keyPath&gt;\DisabledItems" writable and decodes each binary value. It deletes any
    ''' value whose text contains "elneto", then removes the DisabledItems key itself if every value
    ''' went. Returns False when the key is missing or holds no values.
    ''' </summary>
    Private Function DeleteSpecificResiliencyValue(ByVal keyPath As String) As Boolean
        On Error Resume Next
        Dim reg As Microsoft.Win32.RegistryKey
        Dim valueNames() As String
        Dim valueName As String
        Dim i As Integer
        Dim rawValue() As Byte
        Dim str As String
        Dim valueCount As Integer

        Dim regDisabledItems As Microsoft.Win32.RegistryKey
        regDisabledItems = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath & "\DisabledItems", True)

        Dim deletedCount As Integer
        If Not regDisabledItems Is Nothing Then
            ' The count is taken before any deletion, so the comparison further down can tell
            ' whether every value was removed.
            valueCount = regDisabledItems.ValueCount
            If regDisabledItems.ValueCount > 0 Then
                valueNames = regDisabledItems.GetValueNames
                deletedCount = 0
                For i = 0 To valueNames.GetLength(0) - 1
                    valueName = valueNames(i)
                    rawValue = regDisabledItems.GetValue(valueName, "")
                    ' The first 12 bytes of the value are skipped, and the rest is read as UTF-16.
                    ' For example, a 40-byte value leaves 28 bytes, which decode to 14 characters.
                    str = System.Text.Encoding.Unicode.GetString(rawValue, 12, rawValue.GetLength(0) - 12)
                    If str <> "" Then
                        ' String.Contains is case-sensitive, so only a lower-case "elneto" in the
                        ' decoded text causes a delete.
                        If str.Contains("elneto") Then
                            deletedCount = deletedCount + 1
                            regDisabledItems.DeleteValue(valueName)
                        End If
                    End If
                Next
                ' The child handle is flushed and closed before its parent is reopened to delete
                ' it.
                regDisabledItems.Flush()
                regDisabledItems.Close()
                regDisabledItems = Nothing

                'If all values have been deleted, remove the DisabledItems key
                If deletedCount = valueCount Then
                    reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, True)
                    If Not reg Is Nothing Then
                        reg.DeleteSubKey("DisabledItems")
                        reg.Flush()
                        reg.Close()
                        reg = Nothing
                    End If
                End If
            Else
                regDisabledItems.Close()
            End If
        End If

        ' True when at least one value was deleted.
        DeleteSpecificResiliencyValue = (deletedCount <> 0)
        Exit Function

ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "ResetAddIn.DeleteSpecificRegistryValue")
        Exit Function
    End Function

    ''' <summary>
    ''' Deletes the whole DisabledItems subkey under each version's Resiliency key without looking
    ''' at its values. The result comes only from the last version whose Resiliency key opened, and
    ''' stays False if none opened.
    ''' </summary>
    Function DeleteResiliencyKey() As Boolean
        On Error Resume Next
        Dim keyPath As String
        Dim regResiliency As Microsoft.Win32.RegistryKey
        Dim ret As Boolean

        keyPath = "Software\Microsoft\Office\11.0\Outlook\Resiliency"
        regResiliency = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not regResiliency Is Nothing Then
            ret = DeleteSpecificResiliencyKey(regResiliency)
            regResiliency = Nothing
        End If

        keyPath = "Software\Microsoft\Office\12.0\Outlook\Resiliency"
        regResiliency = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not regResiliency Is Nothing Then
            ret = DeleteSpecificResiliencyKey(regResiliency)
            regResiliency = Nothing
        End If

        keyPath = "Software\Microsoft\Office\14.0\Outlook\Resiliency"
        regResiliency = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not regResiliency Is Nothing Then
            ret = DeleteSpecificResiliencyKey(regResiliency)
            regResiliency = Nothing
        End If

        keyPath = "Software\Microsoft\Office\15.0\Outlook\Resiliency"
        regResiliency = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not regResiliency Is Nothing Then
            ret = DeleteSpecificResiliencyKey(regResiliency)
            regResiliency = Nothing
        End If

        keyPath = "Software\Microsoft\Office\16.0\Outlook\Resiliency"
        regResiliency = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not regResiliency Is Nothing Then
            ret = DeleteSpecificResiliencyKey(regResiliency)
            regResiliency = Nothing
        End If

        DeleteResiliencyKey = ret
        Exit Function

ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "ResetAddIn.DeleteResiliencyKey")
        Exit Function
    End Function

    ''' <summary>
    ''' DeleteSubKey raises an error when DisabledItems does not exist, which sends control to the
    ''' handler and returns False. On success the passed key is flushed and closed here, so the
    ''' caller must not use it afterwards.
    ''' </summary>
    Private Function DeleteSpecificResiliencyKey(ByVal registryKey As Microsoft.Win32.RegistryKey) As Boolean
        On Error GoTo ErrorOccurred

        DeleteSpecificResiliencyKey = False
        ' atLine records the last step reached, for the error message only.
        Dim atLine As Integer = 2
        Dim subkeyName As String = "DisabledItems"
        atLine = 4
        registryKey.DeleteSubKey(subkeyName)
        registryKey.Flush()
        registryKey.Close()
        Return True

ErrorOccurred:
        MyMsgBox("Error occurred at line " & atLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "DeleteResiliencyKey")
        Exit Function
    End Function

#Region " Deleting Control Panel Entries "

    ''' <summary>
    ''' Searches the 32-bit Uninstall view first, then the native one, then the Windows Installer
    ''' UserData tree. Each later search runs only when the earlier ones removed nothing.
    ''' </summary>
    Private Sub DeleteControlPanelEntries()
        Dim ret As Boolean
        ret = DeleteControlPanelEntriesWin10("SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall")
        If Not ret Then
            ret = DeleteControlPanelEntriesWin10("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        End If
        If Not ret Then
            DeleteControlPanelEntriesWindowsServer()
        End If
    End Sub

    'This works for Windows 8.1 and Windows 10
    Private Function DeleteControlPanelEntriesWin10(ByVal keyName As String) As Boolean
        On Error Resume Next

        Dim atLine As Integer
        Dim regRoot As Microsoft.Win32.RegistryKey
        Dim subkeyNames() As String
        Dim subkeyIdx As Integer
        Dim subkeyPath As String
        Dim displayName As String
        Dim regSubkey As Microsoft.Win32.RegistryKey
        Dim ret As Boolean = False

        regRoot = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyName, True)
        subkeyNames = regRoot.GetSubKeyNames()
        For subkeyIdx = subkeyNames.GetLowerBound(0) To subkeyNames.GetUpperBound(0)
            subkeyPath = subkeyNames(subkeyIdx)
            regSubkey = regRoot.OpenSubKey(subkeyPath)
            If Not regSubkey Is Nothing Then
                ' A missing DisplayName comes back as Nothing, and concatenating it with "" yields
                ' an empty string, so the Contains checks below still run.
                displayName = regSubkey.GetValue("DisplayName") & ""
                ' The child is closed before its tree is deleted through regRoot.
                regSubkey.Close()
                regSubkey.Dispose()
                regSubkey = Nothing
                If displayName.Contains("ElnetoSoftware") Or displayName.Contains("Elneto Software") Then
                    regRoot.DeleteSubKeyTree(subkeyPath)
                    ret = True
                    MyMsgBox("Successfully removed " & displayName & " from Control Panel", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
                End If
            End If
        Next
        regRoot.Close()
        regRoot.Dispose()
        regRoot = Nothing

        Return ret
ErrorOccurred:
        MyMsgBox("Error occurred at line " & atLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "DeleteControlPanelEntriesWin10")
        Exit Function
    End Function

    'This works for Windows 2012 server
    Private Function DeleteControlPanelEntriesWindowsServer() As Boolean
        On Error Resume Next

        Dim atLine As Integer
        Dim regKeyName As String
        Dim regRoot As Microsoft.Win32.RegistryKey
        Dim firstLevelSubkeyNames() As String
        Dim firstLevelSubkeyIdx As Integer
        Dim firstLevelSubkeyPath As String
        Dim secondLevelSubkeyNames() As String
        Dim secondLevelSubkeyIdx As Integer
        Dim secondLevelSubkeyPath As String
        Dim displayName As String
        Dim regFirstLevelSubkey As Microsoft.Win32.RegistryKey
        Dim regSecondLevelSubkey As Microsoft.Win32.RegistryKey
        Dim ret As Boolean = False

        regKeyName = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData"
        regRoot = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(regKeyName, True)
        firstLevelSubkeyNames = regRoot.GetSubKeyNames()
        For firstLevelSubkeyIdx = firstLevelSubkeyNames.GetLowerBound(0) To firstLevelSubkeyNames.GetUpperBound(0)
            firstLevelSubkeyPath = firstLevelSubkeyNames(firstLevelSubkeyIdx)
            If Not firstLevelSubkeyPath Is Nothing Then
                ' Products is opened writable, because the matching product key is deleted through
                ' this handle.
                regFirstLevelSubkey = regRoot.OpenSubKey(firstLevelSubkeyPath & "\Products", True)
                secondLevelSubkeyNames = regFirstLevelSubkey.GetSubKeyNames()
                For secondLevelSubkeyIdx = secondLevelSubkeyNames.GetLowerBound(0) To secondLevelSubkeyNames.GetUpperBound(0)
                    secondLevelSubkeyPath = secondLevelSubkeyNames(secondLevelSubkeyIdx)
                    regSecondLevelSubkey = regFirstLevelSubkey.OpenSubKey(secondLevelSubkeyPath & "\InstallProperties")
                    If Not regSecondLevelSubkey Is Nothing Then
                        displayName = regSecondLevelSubkey.GetValue("DisplayName") &
                        "" 'Concatentate with "" as a way of convert Object to String
                        regSecondLevelSubkey.Close()
                        regSecondLevelSubkey.Dispose()
                        regSecondLevelSubkey = Nothing
                        If displayName.Contains("ElnetoSoftware") Or displayName.Contains("Elneto Software") Then
                            regFirstLevelSubkey.DeleteSubKeyTree(secondLevelSubkeyPath)
                            ret = True
                            MyMsgBox("Successfully removed " & displayName & " from Control Panel", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
                        End If
                    End If
                Next
                regFirstLevelSubkey.Close()
                regFirstLevelSubkey.Dispose()
                regFirstLevelSubkey = Nothing
            End If
        Next
        regRoot.Close()
        regRoot.Dispose()
        regRoot = Nothing

        Return ret
ErrorOccurred:
        MyMsgBox("Error occurred at line " & atLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "DeleteControlPanelEntries")
        Exit Function
    End Function

#End Region

#Region " Deleting files and folders "

    ''' <summary>
    ''' Each candidate folder is first emptied by UnregisterAndDeleteDLLs and then removed
    ''' recursively. With messages on, the first error jumps to the handler, which skips the
    ''' remaining folders and the trusted-location cleanup. With messages off, each failing step is
    ''' simply passed over.
    ''' </summary>
    Private Sub UnregisterAndDeleteFilesAndFolders()
        If Me.m_showErrorMessages Then
            On Error GoTo ErrorOccurred
        Else
            On Error Resume Next
        End If

        Dim fn As String
        ' The atLine numbers are labels for the error message, not positions; 20, 24 and 26 are
        ' shared by two blocks.
        Dim atLine As Integer = 2
        Dim elnetoSoftwareFolder As String
        Dim specialFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
        'Common Files
        elnetoSoftwareFolder = specialFolder & "\Elneto Software\"
        atLine = 3
        If System.IO.Directory.Exists(elnetoSoftwareFolder) = True Then
            atLine = 4
            UnregisterAndDeleteDLLs(elnetoSoftwareFolder)
            atLine = 6
            System.IO.Directory.Delete(elnetoSoftwareFolder, True)
        End If
        atLine = 100
        ' Only a 64-bit process needs this second folder. In a 32-bit process, CommonProgramFiles
        ' already resolves to the x86 folder.
        If IntPtr.Size = 8 Then
            specialFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86)
            elnetoSoftwareFolder = specialFolder & "\Elneto Software\"
            If System.IO.Directory.Exists(elnetoSoftwareFolder) = True Then
                atLine = 102
                UnregisterAndDeleteDLLs(elnetoSoftwareFolder)
                atLine = 104
                System.IO.Directory.Delete(elnetoSoftwareFolder, True)
            End If
        End If

        'C:\Users\***\AppData\Local\Programs\Common\Elneto Software
        atLine = 20
        specialFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        elnetoSoftwareFolder = specialFolder & "\Programs\Common\Elneto Software\"
        If System.IO.Directory.Exists(elnetoSoftwareFolder) = True Then
            atLine = 24
            UnregisterAndDeleteDLLs(elnetoSoftwareFolder)
            atLine = 26
            System.IO.Directory.Delete(elnetoSoftwareFolder, True)
        End If

        'C:\Users\***\Documents\Elneto Software\PageSettings.xml
        'C:\Users\***\Documents\Elneto Software\EmailPageSettings
        atLine = 30
        ' Only the two settings files are deleted here; the Documents folder and any other files
        ' in it are kept.
        specialFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        elnetoSoftwareFolder = specialFolder & "\Elneto Software\"
        If System.IO.Directory.Exists(elnetoSoftwareFolder) = True Then
            atLine = 32
            fn = elnetoSoftwareFolder & "PageSettings.xml"
            If System.IO.File.Exists(fn) = True Then
                System.IO.File.Delete(fn)
            End If
            atLine = 34
            fn = elnetoSoftwareFolder & "EmailPageSettings.xml"
            If System.IO.File.Exists(fn) = True Then
                System.IO.File.Delete(fn)
            End If
        End If

        'C:\Users\***\AppData\Local\ElnetoSoftware
        atLine = 20
        specialFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        elnetoSoftwareFolder = specialFolder & "\ElnetoSoftware\"
        If System.IO.Directory.Exists(elnetoSoftwareFolder) = True Then
            atLine = 24
            UnregisterAndDeleteDLLs(elnetoSoftwareFolder)
            atLine = 26
            System.IO.Directory.Delete(elnetoSoftwareFolder, True)
        End If

        'Remove the trusted folder locations
        RemoveTrustedFolderLocation("15", "Word")
        RemoveTrustedFolderLocation("15", "Excel")
        RemoveTrustedFolderLocation("15", "Powerpoint")
        RemoveTrustedFolderLocation("16", "Word")
        RemoveTrustedFolderLocation("16", "Excel")
        RemoveTrustedFolderLocation("16", "Powerpoint")

        Exit Sub
ErrorOccurred:
        MyMsgBox("Error occurred at line " & atLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "UnregisterAndDeleteFilesAndFolders")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Opens the product's Trusted Locations key under HKCU and scans its subkeys for a Description
    ''' containing the vendor name. The first match is deleted with its tree. Returns True whether
    ''' or not a match was found. A missing key makes GetSubKeyNames fail, and the handler then
    ''' closes what is open and returns False.
    ''' </summary>
    Private Function RemoveTrustedFolderLocation(ByVal olVersion As String, ByVal msOfficeProduct As String) As Boolean
        On Error GoTo ErrorOccurred
        RemoveTrustedFolderLocation = False
        'olVersion (Office version) should be "15" for Office 2013.
        'msOfficeProduct (one of Word, Excel, or Powerpoint).

        Dim trustedLocationsRegKey As Microsoft.Win32.RegistryKey
        Dim thisTrustedLocationRegKey As Microsoft.Win32.RegistryKey
        Dim trustedLocationsRegKeyPath As String = ""

        Dim atLine As Integer = 2
        Dim locationIdx As Integer
        Dim removed As Boolean = False

        'First, get valid location names (Location<nn>)
        trustedLocationsRegKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & olVersion & ".0\" & msOfficeProduct & "\Security\Trusted Locations", True)
        ' The subkeys are taken by name, so a gap left in the Location numbers is passed over. At
        ' most one matching location is removed per call.
        Dim locationNames() As String = trustedLocationsRegKey.GetSubKeyNames()
        For locationIdx = 0 To locationNames.Length - 1
            trustedLocationsRegKeyPath = "Software\Microsoft\Office\" & olVersion & ".0\" & msOfficeProduct & "\Security\Trusted Locations\" & locationNames(locationIdx)
            atLine = 4
            ' Each location is reopened by its full path from HKCU instead of through
            ' trustedLocationsRegKey.
            thisTrustedLocationRegKey = My.Computer.Registry.CurrentUser.OpenSubKey(trustedLocationsRegKeyPath, True)
            atLine = 6
            ' A location without a Description reads as an empty string.
            Dim locationDescription As String = thisTrustedLocationRegKey.GetValue("Description", "").ToString()
            If (locationDescription.Contains("Elneto Software")) Then
                removed = True
                atLine = 8
                thisTrustedLocationRegKey.Close()
                ' Exit For leaves locationIdx at the matching index, which the delete below
                ' relies on.
                Exit For
            End If
            thisTrustedLocationRegKey.Close()
        Next

        If (removed = True) Then
            atLine = 12
            ' The whole location subkey is deleted through the parent handle, after the child
            ' handle was closed in the loop.
            trustedLocationsRegKey.DeleteSubKeyTree(locationNames(locationIdx))
        End If

        atLine = 14
        trustedLocationsRegKey.Close()
        Return True


ErrorOccurred:
        If Not thisTrustedLocationRegKey Is Nothing Then thisTrustedLocationRegKey.Close()
        If Not trustedLocationsRegKey Is Nothing Then trustedLocationsRegKey.Close()
        MyMsgBox("Error occurred at line " & atLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "RemoveTrustedFoldeRLocation")
        Err.Clear()
        Exit Function
    End Function

    ''' <summary>
    ''' Lists only the files at the top level of the folder, skipping hidden and system files. Each
    ''' .dll is unregistered, and then every listed file is deleted. The return value reflects only
    ''' the last DLL's unregistration.
    ''' </summary>
    Private Function UnregisterAndDeleteDLLs(ByVal elnetoSoftwareFolder As String) As Boolean
        If Me.m_showErrorMessages Then
            On Error GoTo ErrorOccurred
        Else
            On Error Resume Next
        End If
        Dim dirInfo As System.IO.DirectoryInfo
        Dim fileInfoArr() As System.IO.FileInfo
        Dim fileInfo As System.IO.FileInfo
        Dim fn As String
        Dim atLine As Integer = 2
        UnregisterAndDeleteDLLs = False

        atLine = 4
        dirInfo = New System.IO.DirectoryInfo(elnetoSoftwareFolder)
        fileInfoArr = dirInfo.GetFiles("*.*")
        For Each fileInfo In fileInfoArr
            atLine = 6
            If ((fileInfo.Attributes And (System.IO.FileAttributes.Directory Or System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System)) = 0) Then
                atLine = 8
                fn = fileInfo.FullName
                ' The name is lowered first, so for example "X.DLL" also counts as a DLL.
                If fn.ToLower().EndsWith(".dll") Then
                    atLine = 10
                    lblProgress.Text = "Unregistering " & fn
                    ' Refresh repaints the form at once, because no message loop runs during this
                    ' work.
                    Me.Refresh()
                    UnregisterAndDeleteDLLs = UnregisterDLL(fn)
                End If

                atLine = 12
                lblProgress.Text = "Deleting " & fn
                Me.Refresh()
                System.IO.File.Delete(fn)
            End If
        Next fileInfo

        Exit Function
ErrorOccurred:
        ' Reached only when messages are on, since otherwise Resume Next is in effect, so using
        ' plain MsgBox here matches MyMsgBox.
        MsgBox("Error occurred processing file '" & fn & "' at line " & atLine & ".  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "RegistryUninstall.UnregisterAndDeleteDLL")
        Err.Clear()
        Exit Function
    End Function

    ''' <summary>
    ''' True means the DllUnregisterServer export was found and called; the DLL's own Integer result
    ''' is not checked.
    ''' </summary>
    Private Function UnregisterDLL(ByVal dllFullPath As String) As Boolean
        Return APIInvoke(dllFullPath, "DllUnregisterServer", GetType(DLLSelfUnregister))
    End Function

    ''' <summary>
    ''' LoadLibrary runs the DLL's load code in this process, and the module must match the process
    ''' bitness to load. A DLL that does not load, or that lacks the export, gives False without any
    ''' message.
    ''' </summary>
    Private Function APIInvoke(ByVal dllFullPath As String, ByVal methodName As String, ByVal DelegateFunctionType As System.Type) As Boolean

        If Me.m_showErrorMessages Then
            On Error GoTo ErrorOccurred
        Else
            On Error Resume Next
        End If

        APIInvoke = False

        Dim dllModuleHandle As IntPtr = LoadLibrary(dllFullPath)
        If dllModuleHandle <> IntPtr.Zero Then
            Dim procAddress As IntPtr = GetProcAddress(dllModuleHandle, methodName)
            If procAddress <> IntPtr.Zero Then
                Dim delegateObj As [Delegate] = System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(procAddress, DelegateFunctionType)
                delegateObj.DynamicInvoke()
                APIInvoke = True
                delegateObj = Nothing
            End If

            ' The module is released whether or not the export was found.
            FreeLibrary(dllModuleHandle)
            ' After the module is freed, unused interop wrappers and garbage are collected before
            ' the caller deletes the file.
            System.Runtime.InteropServices.Marshal.CleanupUnusedObjectsInCurrentContext()
            System.GC.Collect()
        End If
        Exit Function

ErrorOccurred:
        MyMsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "RegistryUninstall.APIInvoke(" & dllFullPath & ")")
        Err.Clear()
        ' Frees the module on the error path too, but only if it had loaded.
        If dllModuleHandle <> IntPtr.Zero Then
            FreeLibrary(dllModuleHandle)
        End If
        Exit Function
    End Function

#End Region

#Region " Private helper methods "

    ''' <summary>
    ''' The single gate for optional messages: nothing is shown unless the setting was on at load.
    ''' Callers sometimes pass OkCancel, but the answer is never read.
    ''' </summary>
    Private Sub MyMsgBox(ByVal msg As String, ByVal btns As MsgBoxStyle, ByVal title As String)
        If Me.m_showErrorMessages Then
            MsgBox(msg, btns, title)
        End If
    End Sub

#End Region

End Class
