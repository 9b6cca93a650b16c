Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' Runs the built program as its own process, as a user does, on a scratch registry and home
''' folder. Needs an X display, and LD_LIBRARY_PATH pointing at the stand-in in stubs/.
''' </summary>
Public Class ProgramTests
    Implements IDisposable
    Private Const WindowTitle As String = "Elneto Software Uninstall Add-Ins Tool"
    Private Const AddInKey As String = "software/microsoft/office/outlook/addins/elnetosoftware.connect"
    ''' <summary>
    ''' A fresh random folder is made for each test, since xUnit builds a new instance per test.
    ''' HOME, the registry hives and the helper copies all sit under it, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly registryPath As String = Path.Combine(home, "registry")
    ''' <summary>
    ''' CurrentUser keys go under the HOME set in Start. LocalMachine and ClassesRoot go under the
    ''' folder that MONO_REGISTRY_PATH names.
    ''' </summary>
    Private ReadOnly currentUser As String = Path.Combine(home, ".mono/registry/CurrentUser")
    Private ReadOnly localMachine As String = Path.Combine(registryPath, "LocalMachine")
    ''' <summary>
    ''' Every process a test starts, the program and the sleep helpers alike, is recorded here so
    ''' Dispose can end any still running.
    ''' </summary>
    Private ReadOnly started As New List(Of Process)

    ''' <summary>
    ''' Ends what a failed test left running, so that its windows don't stand in the next test's way.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running As Process In started
            If Not running.HasExited Then running.Kill()
        Next
        ' The recursive delete takes the scratch registry, the home files and the copied helper
        ' executables with it.
        Directory.Delete(home, True)
    End Sub

    <Fact>
    Public Sub StartThenCancelChangesNothing()
        ' The add-in key exists beforehand, so the last assertion shows Escape left it alone
        ' rather than that it never existed.
        Key(currentUser, AddInKey)
        Dim program As Process = Start()
        PressKey(1, "Escape")
        Assert.True(program.WaitForExit(30000))
        Assert.Equal(0, program.ExitCode)
        Assert.True(Directory.Exists(Path.Combine(currentUser, AddInKey)))
    End Sub

    <Fact>
    Public Sub UninstallSaysDoneAndCloses()
        Key(currentUser, AddInKey)
        Dim program As Process = Start()
        ' The first Return goes to the form, the only window. The second waits for a second
        ' window, the completion box, and closes it, after which exit code 0 is expected.
        PressKey(1, "Return")
        PressKey(2, "Return")
        Assert.True(program.WaitForExit(30000))
        Assert.Equal(0, program.ExitCode)
        Assert.False(Directory.Exists(Path.Combine(currentUser, AddInKey)))
    End Sub

    <Fact>
    Public Sub ShowErrorMessagesShowsTheDiagnosticsInMessageBoxes()
        Key(currentUser, "software/vb and vba program settings/elnetosoftware/uninstaller", Value("ShowErrorMessages", "string", "True"))
        ' The key name {e} carries no meaning; the entry is told apart only by its DisplayName.
        Dim entry As String = Key(localMachine, "software/microsoft/windows/currentversion/uninstall/{e}", Value("DisplayName", "string", "Elneto Software Add-Ins"))
        Dim program As Process = Start("/silent")
        ' A silent run shows no window of its own: this is the box that tells of the removed Control Panel entry.
        PressKey(1, "Return")
        ' Once the first box is dismissed, the run is still going and the Uninstall entry's folder
        ' is already gone.
        Assert.False(program.HasExited)
        Assert.False(Directory.Exists(entry))
    End Sub

    <Fact>
    Public Sub SilentUninstallRemovesTheVendorsEntriesAndKeepsOthers()
        ' Most vendor keys made below have a neighbour belonging to someone else, so the test
        ' checks both removal and that nothing beyond the vendor's keys is touched.
        Key(currentUser, AddInKey)
        Key(currentUser, "software/microsoft/office/outlook/addins/other.connect")
        Key(localMachine, "software/wow6432node/microsoft/office/outlook/addins/elnetoresiliency")
        ' Only the inprocserver32 subkey is made, yet the class key above it is expected gone, so
        ' the whole class key must be deleted.
        Key(registryPath, "ClassesRoot/clsid/{54015994-c260-4197-ade7-d28db6a5a8a7}/inprocserver32")
        Key(localMachine, "software/elnetosoftware/settings")
        Dim resiliency As String = "software/microsoft/office/{0}.0/outlook/resiliency/disableditems"
        ' Version 16 holds only items under c:\elneto, and its whole DisabledItems key is expected
        ' gone. Version 15 mixes in c:\other\b.dll, so only value a should go while b stays.
        Key(currentUser, String.Format(resiliency, 16), Disabled("a", "c:\elneto\a.dll"), Disabled("b", "c:\elneto\b.dll"))
        Key(currentUser, String.Format(resiliency, 15), Disabled("a", "c:\elneto\a.dll"), Disabled("b", "c:\other\b.dll"))
        Dim settings As String = "software/vb and vba program settings/"
        ' Names sorting before and after the vendor's must survive. The Connect entry has a
        ' Settings subkey, and the whole ElnetoSoftware.Connect key is expected gone.
        For Each name As String In {"AVendor", "ElnetoSoftware.Connect/Settings", "ElnetoSoftware.LibraryDMS", "OtherVendor"}
            Key(currentUser, settings & name, Value("a", "string", "1"))
        Next
        ' Only the counter under the vendor's Common Files folder should go. x&y, written escaped
        ' by Value, checks that the rewritten values.xml still escapes it as &amp;.
        Dim sharedDlls As String = Key(localMachine, "software/microsoft/windows/currentversion/shareddlls",
            Value("C:\Windows\a.dll", "int", "1"), Value("C:\Program Files\Common Files\Elneto Software\b.dll", "int", "1"), Value("x&y", "int", "2"))
        Dim uninstall As String = "software/microsoft/windows/currentversion/uninstall/"
        ' No Uninstall key holds the vendor's entry, so it is looked for under Installer.
        Key(localMachine, uninstall & "{o}", Value("DisplayName", "string", "Other"))
        Dim products As String = "software/microsoft/windows/currentversion/installer/userdata/s-1-5-18/products/"
        ' Product keys e and o are matched by DisplayName: e, holding the vendor's name, should be
        ' removed and o kept.
        Key(localMachine, products & "e/installproperties", Value("DisplayName", "string", "ElnetoSoftware Engine"))
        Key(localMachine, products & "o/installproperties", Value("DisplayName", "string", "Other"))
        Dim trusted As String = "software/microsoft/office/16.0/word/security/trusted locations/location"
        Key(currentUser, trusted & "0", Value("Description", "string", "Other"))
        ' Location1 has no Description, and Location2 was removed by the user.
        Key(currentUser, trusted & "1")
        Key(currentUser, trusted & "3", Value("Description", "string", "Elneto Software templates"))
        Dim documents As String = Path.Combine(home, "Elneto Software")
        For Each file As String In {".local/share/ElnetoSoftware/x/a.dll", ".local/share/Programs/Common/Elneto Software/b.dll",
                                    "Elneto Software/PageSettings.xml", "Elneto Software/EmailPageSettings.xml", "Elneto Software/keep.txt"}
            ' Each file's folder is made first, since WriteAllText creates no directories.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(home, file)))
            System.IO.File.WriteAllText(Path.Combine(home, file), "")
        Next
        ' The helpers must be running before Start, so the program has processes by these names to
        ' end.
        Dim outlook As Process = Helper("outlook")
        Dim teo As Process = Helper("teo")

        Dim program As Process = Start("/silent")
        ' No key is pressed: the silent run must finish unaided within 60 seconds.
        Assert.True(program.WaitForExit(60000))
        Assert.Equal(0, program.ExitCode)

        ' The helpers sleep for 60 seconds, so exiting within 5 shows that the program ended them.
        Assert.True(outlook.WaitForExit(5000) AndAlso teo.WaitForExit(5000))
        For Each gone As String In {Path.Combine(currentUser, AddInKey), Path.Combine(localMachine, "software/wow6432node/microsoft/office/outlook/addins/elnetoresiliency"),
                                    Path.Combine(registryPath, "ClassesRoot/clsid/{54015994-c260-4197-ade7-d28db6a5a8a7}"), Path.Combine(localMachine, "software/elnetosoftware"),
                                    Path.Combine(currentUser, String.Format(resiliency, 16)), Path.Combine(currentUser, settings & "ElnetoSoftware.Connect"),
                                    Path.Combine(currentUser, settings & "ElnetoSoftware.LibraryDMS"),
                                    Path.Combine(localMachine, products & "e"), Path.Combine(currentUser, trusted & "3"), Path.Combine(home, ".local/share/ElnetoSoftware"),
                                    Path.Combine(home, ".local/share/Programs/Common/Elneto Software"), Path.Combine(documents, "PageSettings.xml"), Path.Combine(documents, "EmailPageSettings.xml")}
            ' The path is passed as the message, so a failure names the leftover key or file.
            Assert.False(Directory.Exists(gone) OrElse System.IO.File.Exists(gone), gone)
        Next
        For Each kept As String In {Path.Combine(currentUser, "software/microsoft/office/outlook/addins/other.connect"), Path.Combine(currentUser, settings & "AVendor"),
                                    Path.Combine(currentUser, settings & "OtherVendor"), Path.Combine(localMachine, uninstall & "{o}"),
                                    Path.Combine(localMachine, products & "o"), Path.Combine(currentUser, trusted & "0"), Path.Combine(documents, "keep.txt")}
            Assert.True(Directory.Exists(kept) OrElse System.IO.File.Exists(kept), kept)
        Next
        ' Value names appear quoted in values.xml, so searching for "a" with its quotes matches
        ' the name and not base64 data.
        Dim disabledItems As String = System.IO.File.ReadAllText(Path.Combine(currentUser, String.Format(resiliency, 15), "values.xml"))
        Assert.False(disabledItems.Contains("""a"""))
        Assert.Contains("""b""", disabledItems)
        Dim dlls As String = System.IO.File.ReadAllText(Path.Combine(sharedDlls, "values.xml"))
        Assert.DoesNotContain("Elneto", dlls)
        Assert.Contains("C:\Windows\a.dll", dlls)
        Assert.Contains("x&amp;y", dlls)
    End Sub

    Private Function Start(ParamArray args() As String) As Process
        ' The exe path is quoted for spaces in BaseDirectory. Args are joined unquoted, so each
        ' must be free of spaces.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "UninstallAddIns.exe") & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = registryPath
        ' MONO_IOMAP=all lets the program's Windows-style paths, with backslashes and mixed case,
        ' resolve on a case-sensitive file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        started.Add(Process.Start(info))
        Return started.Last()
    End Function

    ''' <summary>
    ''' Starts a copy of sleep under the name of a process that the uninstall must end.
    ''' </summary>
    Private Function Helper(ByVal name As String) As Process
        Dim file As String = Path.Combine(home, name)
        ' File.Copy fails when the target exists, so each name can be used once per test.
        System.IO.File.Copy("/bin/sleep", file)
        ' Run waits for chmod to finish, so the copy is executable before Process.Start runs it.
        Run("chmod", "+x " & file)
        started.Add(Process.Start(file, "60"))
        Return started.Last()
    End Function

    ''' <summary>
    ''' Waits until the program shows count windows (the form, then its message box) and presses
    ''' a key in the newest.
    ''' </summary>
    Private Shared Sub PressKey(ByVal count As Integer, ByVal keyName As String)
        For attempt As Integer = 1 To 100
            ' xdotool prints one window id per line; empty entries are dropped, so finding no
            ' window gives a length of 0.
            Dim ids() As String = Run("xdotool", "search --onlyvisible --name """ & WindowTitle & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If ids.Length >= count Then
                ' The half-second pause lets the newest window finish showing before it is focused
                ' and sent the key.
                Thread.Sleep(500)
                ' The ids are parsed as Long so the highest is picked numerically: 10 beats 9,
                ' where text comparison would pick 9.
                Run("xdotool", "windowfocus --sync " & ids.Max(Function(id) CLng(id)) & " key " & keyName)
                Return
            End If
            ' 100 tries at 300 ms each give about 30 seconds before the TimeoutException.
            Thread.Sleep(300)
        Next
        Throw New TimeoutException("No window " & count & " titled " & WindowTitle)
    End Sub

    Private Shared Function Run(ByVal fileName As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo(fileName, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using tool As Process = Process.Start(info)
            ' Output is read to the end before WaitForExit, so a tool that fills the pipe is not
            ' left blocked with no reader.
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Makes a registry key as Mono stores it: a folder with its values in values.xml.
    ''' </summary>
    Private Shared Function Key(ByVal root As String, ByVal keyPath As String, ParamArray values() As String) As String
        Dim folder As String = Path.Combine(root, keyPath)
        Directory.CreateDirectory(folder)
        ' The values are concatenated as given; with none, the file holds only an empty values
        ' element. Any existing values.xml is overwritten.
        System.IO.File.WriteAllText(Path.Combine(folder, "values.xml"), "<values>" & vbLf & String.Concat(values) & "</values>" & vbLf)
        Return folder
    End Function

    Private Shared Function Value(ByVal name As String, ByVal type As String, ByVal data As String) As String
        ' Only the name is escaped, so callers pass data and type already fit for XML, such as
        ' digits or base64.
        Return "<value name=""" & Security.SecurityElement.Escape(name) & """" & vbLf & "type=""" & type & """>" & data & "</value>" & vbLf
    End Function

    ''' <summary>
    ''' A Resiliency DisabledItems value: 12 bytes, then the add-in's path in UTF-16.
    ''' </summary>
    Private Shared Function Disabled(ByVal name As String, ByVal addInPath As String) As String
        ' New Byte(11) makes 12 zero bytes. For "c:\elneto\a.dll", 15 characters give 30 UTF-16
        ' bytes, 42 bytes in all before base64.
        Return Value(name, "bytearray", Convert.ToBase64String(New Byte(11) {}.Concat(Encoding.Unicode.GetBytes(addInPath)).ToArray()))
    End Function
End Class
