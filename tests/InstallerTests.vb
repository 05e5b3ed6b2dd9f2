' Runs the built ATPluginInstaller.exe as its own process on a fresh copy of the stand-in device
' from stubs/ (registry under a scratch MONO_REGISTRY_PATH, layout files in /Windows) and reads
' what it wrote. The tests share that device, so they run one at a time.
Public Class InstallerTests

    ''' <summary>
    ''' Folder the test assembly runs from; it holds ATPluginInstaller.exe, MyPlugin.xml and the
    ''' registry and Windows folders that each test starts from.
    ''' </summary>
    Private Shared ReadOnly AppFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Scratch registry root handed to the program as MONO_REGISTRY_PATH, where each key is a
    ''' folder holding a values.xml file.
    ''' </summary>
    Private Shared ReadOnly RegistryFolder As String = Path.Combine(Path.GetTempPath(), "ATPluginInstallerTests")
    ''' <summary>
    ''' Read once; each test builds its variant plugin file from this text with string Replace.
    ''' </summary>
    Private Shared ReadOnly Example As String = File.ReadAllText(Path.Combine(AppFolder, "MyPlugin.xml"))

    ''' <summary>
    ''' Key paths below RegistryFolder, written as the lower-case folder names that the assertions
    ''' read.
    ''' </summary>
    Private Const CHome = "LocalMachine/software/microsoft/chome"
    Private Const DefaultSettings = "LocalMachine/security/chome/defaultsettings"
    ''' <summary>
    ''' What ReadLayout gives before any install: the comment Clock, then the layers ClockExpanded
    ''' and ClockCondensed with their heights.
    ''' </summary>
    Private Const OtherLayout = "Clock ClockExpanded=120 ClockCondensed=40"

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from fresh copies of both
    ''' folders; CopyFolder first deletes what the previous test left.
    ''' </summary>
    Public Sub New()
        CopyFolder(Path.Combine(AppFolder, "registry"), RegistryFolder)
        CopyFolder(Path.Combine(AppFolder, "Windows"), "/Windows")
    End Sub

    <Fact>
    Public Sub InstallAddsThePluginToTheRegistryAndBothLayouts()
        ' The plugin file has position 1, so Plugins gains MyPlugin at its end while Order puts it
        ' after Clock, the entry at index 0.
        Run("-i", Example)

        Dim values = ReadValues(CHome)
        Assert.Equal("Clock;Calendar;Weather;MyPlugin", values("Plugins"))
        Assert.Equal("<Extensibility Order=""Clock;MyPlugin;Calendar;Weather"" />", values("ExtensibilityXML"))
        Assert.Equal(values("ExtensibilityXML"), values("DefaultXML"))
        Assert.Empty(ReadValues(DefaultSettings))
        Assert.False(Directory.Exists(Path.Combine(RegistryFolder, DefaultSettings, "myplugin")))
        ' The plugin layers get a different expanded height per orientation: 160 in 480x800 and
        ' 120 in 800x480.
        Assert.Equal(OtherLayout & " MyPlugin MyPluginExpanded=160 MyPluginCondensed=40", ReadLayout("480x800"))
        Assert.Equal(OtherLayout & " MyPlugin MyPluginExpanded=120 MyPluginCondensed=40", ReadLayout("800x480"))
    End Sub

    <Fact>
    Public Sub UninstallTakesThePluginOutAgain()
        Run("-i", Example)
        ' A subkey and a default setting are added so the test can check that uninstall removes
        ' the subkey and clears the Theme value.
        Directory.CreateDirectory(Path.Combine(RegistryFolder, CHome, "myplugin"))
        File.WriteAllText(Path.Combine(RegistryFolder, CHome, "myplugin", "values.xml"), "<values><value name=""Size"" type=""string"">2</value></values>")
        File.WriteAllText(Path.Combine(RegistryFolder, DefaultSettings, "values.xml"), "<values><value name=""Theme"" type=""string"">Light</value></values>")
        ' The entry in Plugins gets spaces around it, as after a hand edit.
        File.WriteAllText(Path.Combine(RegistryFolder, CHome, "values.xml"), File.ReadAllText(Path.Combine(RegistryFolder, CHome, "values.xml")).Replace(";MyPlugin<", "; MyPlugin <"))

        Run("-u", Example)

        Dim values = ReadValues(CHome)
        ' The padded entry still matches, so entries must be compared after trimming spaces.
        Assert.Equal("Clock;Calendar;Weather", values("Plugins"))
        Assert.Equal("<Extensibility Order=""Clock;Calendar;Weather"" />", values("ExtensibilityXML"))
        Assert.Equal(values("ExtensibilityXML"), values("DefaultXML"))
        Assert.False(Directory.Exists(Path.Combine(RegistryFolder, CHome, "myplugin")))
        Assert.Empty(ReadValues(DefaultSettings))
        Assert.Equal(OtherLayout, ReadLayout("480x800"))
        Assert.Equal(OtherLayout, ReadLayout("800x480"))
    End Sub

    ''' <summary>
    ''' The cases are, in order: no plugin file, an empty name, no position, and a position that is
    ''' not a number.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, Nothing)>
    <InlineData("<name>MyPlugin</name>", "")>
    <InlineData("<position>1</position>", "")>
    <InlineData("<position>1</position>", "<position>first</position>")>
    Public Sub ABadPluginFileShowsAMessageAndChangesNothing(ByVal part As String, ByVal replacement As String)
        ' With no part to replace, the plugin file is missing.
        Dim plugin = If(part Is Nothing, Nothing, Example.Replace(part, replacement))
        ' Snapshot to compare the whole file text afterwards, not just the parsed values.
        Dim before = File.ReadAllText(Path.Combine(RegistryFolder, CHome, "values.xml"))

        Run("-i", plugin, True)

        Assert.Equal(before, File.ReadAllText(Path.Combine(RegistryFolder, CHome, "values.xml")))
        Assert.Equal(OtherLayout, ReadLayout("480x800"))
    End Sub

    <Fact>
    Public Sub AReinstallMovesTheEntryAndAPositionPastTheEndAppends()
        Run("-i", Example)
        ' Position 9 lies past the four entries, so MyPlugin is moved to the end of Order and is
        ' not added a second time.
        Run("-i", Example.Replace("<position>1</position>", "<position>9</position>"))

        Dim values = ReadValues(CHome)
        Assert.Equal("Clock;Calendar;Weather;MyPlugin", values("Plugins"))
        Assert.Equal("<Extensibility Order=""Clock;Calendar;Weather;MyPlugin"" />", values("ExtensibilityXML"))
        Assert.Equal(OtherLayout & " MyPlugin MyPluginExpanded=160 MyPluginCondensed=40", ReadLayout("480x800"))
    End Sub

    <Fact>
    Public Sub EmptyValuesGetThePluginAloneAndTheTemplateTakesASecondPlugin()
        ' Both values are present but empty, and DefaultXML is absent until the program writes it.
        File.WriteAllText(Path.Combine(RegistryFolder, CHome, "values.xml"), "<values><value name=""Plugins"" type=""string""></value><value name=""ExtensibilityXML"" type=""string""></value></values>")

        Run("-i", Example)
        Assert.Equal("MyPlugin", ReadValues(CHome)("Plugins"))

        ' Every MyPlugin in the file becomes Other, and position 0 puts Other first in Order while
        ' Plugins still appends it.
        Run("-i", Example.Replace("MyPlugin", "Other").Replace("<position>1</position>", "<position>0</position>"))

        Dim values = ReadValues(CHome)
        Assert.Equal("MyPlugin;Other", values("Plugins"))
        Assert.Matches("Order=""Other;MyPlugin""", values("ExtensibilityXML"))
        Assert.Equal(values("ExtensibilityXML"), values("DefaultXML"))
    End Sub

    ' Writes the plugin file (or deletes it when pluginXml is Nothing) beside the .exe under a name
    ' holding a space, runs the program with it and, when a message is expected, closes the message.
    Private Shared Sub Run(ByVal switch As String, ByVal pluginXml As String, Optional ByVal expectMessage As Boolean = False)
        ' The name is not quoted on the command line below, so it reaches the program as the two
        ' arguments My and Plugin.xml.
        Dim pluginFile = Path.Combine(AppFolder, "My Plugin.xml")
        ' Clears any file left by an earlier run; for the missing-file case it stays deleted.
        File.Delete(pluginFile)
        If (pluginXml IsNot Nothing) Then File.WriteAllText(pluginFile, pluginXml)

        Dim info = New ProcessStartInfo("mono", String.Format("""{0}"" {1} My Plugin.xml", Path.Combine(AppFolder, "ATPluginInstaller.exe"), switch))
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = RegistryFolder
        ' Makes Mono ignore case and accept backslashes in file paths, so Windows-style paths in
        ' the program reach the files under /Windows.
        info.EnvironmentVariables("MONO_IOMAP") = "all"

        Using program = Process.Start(info)
            If (expectMessage) Then
                ' xdotool waits with --sync until a visible window named ATPluginInstaller
                ' appears, and timeout ends it after 30 seconds.
                Dim search = New ProcessStartInfo("timeout", "30 xdotool search --sync --onlyvisible --name ATPluginInstaller")
                search.UseShellExecute = False
                search.RedirectStandardOutput = True
                Dim window = Process.Start(search).StandardOutput.ReadLine()
                ' An empty line means the search was cut off before any window appeared.
                Assert.False(String.IsNullOrEmpty(window), "No message was shown.")
                ' Pressing Return in the window closes the message so the program can go on and
                ' exit.
                Process.Start("xdotool", "key --window " & window & " Return").WaitForExit()
            End If

            ' A message box that was not expected would block the program, so the wait is capped
            ' at 30 seconds.
            If (Not program.WaitForExit(30000)) Then
                program.Kill()
                Assert.Fail("The program did not end; it may show an unexpected message.")
            End If
        End Using
    End Sub

    Private Shared Function ReadValues(ByVal key As String) As Dictionary(Of String, String)
        ' Maps each value element's name attribute to its text; ToDictionary throws if two
        ' elements share a name.
        Return XDocument.Load(Path.Combine(RegistryFolder, key, "values.xml")).Root.Elements("value").ToDictionary(Function(v) v.Attribute("name").Value, Function(v) v.Value)
    End Function

    ' The Form's name comments and layers in order, each layer as ID=Height.
    Private Shared Function ReadLayout(ByVal size As String) As String
        Dim form = XDocument.Load(String.Format("/Windows/Titanium_{0}.cpr", size)).Root
        ' Nodes stay in document order, so the order of layers in the file is checked too.
        Return String.Join(" ", form.Nodes().Select(Function(n) If(TypeOf n Is XComment, DirectCast(n, XComment).Value.Trim, CStr(DirectCast(n, XElement).Attribute("ID")) & "=" & CStr(DirectCast(n, XElement).Attribute("Height")))))
    End Function

    Private Shared Sub CopyFolder(ByVal source As String, ByVal target As String)
        ' The target is deleted first so no file from an earlier test survives the copy.
        If (Directory.Exists(target)) Then Directory.Delete(target, True)
        For Each sourceFile In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            ' Cuts the source path and its separator off, leaving the file's path relative to the
            ' source, which is then placed under the target.
            Dim targetFile = Path.Combine(target, sourceFile.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(targetFile))
            File.Copy(sourceFile, targetFile)
        Next
    End Sub

End Class
