' Each test makes a Helm Extensions folder, a main and a shared panel in a temporary folder, points
' the registry's Location at that Helm Extensions folder, and creates the integrators as the host does.
' All tests are in this one class, so xunit runs them one at a time against the one registry value.
Public Class IntegratorTests
    Implements IDisposable

    ''' <summary>
    ''' The tests point this key's Location value at Ext, then expect resources to be read from
    ''' Ext\Resources and backups to appear under Ext\backups. CreateSubKey opens the key, or
    ''' creates it if it is missing, so every test needs write access to the local machine hive.
    ''' </summary>
    Private Const KeyName As String = "SOFTWARE\PW New Media\Helm Extensions"
    ''' <summary>
    ''' Read when the instance is built, before New overwrites it. It is Nothing when the value was
    ''' absent, and Dispose then deletes the value instead of restoring it.
    ''' </summary>
    Private ReadOnly OldLocation As Object = Registry.LocalMachine.CreateSubKey(KeyName).GetValue("Location")
    ''' <summary>
    ''' A random name under the temp folder, so each instance gets its own tree. Dispose deletes it
    ''' recursively, removing ext, main and shared together.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Ext As String = Path.Combine(Root, "ext")
    Private ReadOnly MainPanel As String = Path.Combine(Root, "main")
    Private ReadOnly SharedPanel As String = Path.Combine(Root, "shared")
    ''' <summary>
    ''' New hands this writer to Console.SetOut, so whatever the integrators and Host.Main write to
    ''' the console lands here for Titles to read.
    ''' </summary>
    Private ReadOnly Out As New StringWriter

    ''' <summary>
    ''' These are anchor lines the pages already contain. The hooks are placed beside them, and
    ''' uninstalling leaves the anchors untouched.
    ''' </summary>
    Private Const Inc As String = "<!--#include virtual=""/include/functions.inc""-->"
    Private Const HexInc As String = "<!--#include virtual=""/hex/include.asp""-->"
    Private Const Logout As String = "Set LoginUserDetails=Nothing"
    Private Const Usage As String = "OutputLimit ""Secure Folder Installations"", aLimits, hideLimit"
    ' Rows of file, page before, after install, after uninstall.
    Private Shared ReadOnly Hex1Pages As String(,) = {
        {"include/headerTop.asp", L(Inc, "X"), L(Inc, HexInc, "X"), L(Inc, "", "X")},
        {"include/footer.asp", L(Logout, "%>"), L(Logout, "HexFinish", "%>"), L(Logout, "", "%>")}}
    Private Shared ReadOnly Hex2Pages As String(,) = {
        {"default.asp", L("A", "EndOptionLayout"), L("A", "HexMainMenuIcons", "EndOptionLayout"), L("A", "", "EndOptionLayout")}}
    ''' <summary>
    ''' On install, HexDomainMenuIcons goes before EndOptionLayout, and HexDomainDetails goes after
    ''' the EndFormRow that closes the URL row, not the IP row. On uninstall, an empty line is left
    ''' where each marker was.
    ''' </summary>
    Private Shared ReadOnly Hex4Pages As String(,) = {
        {"domain.asp",
         L("EndOptionLayout", "AddFormRow(""URL"")", "EndFormRow", "AddFormRow(""IP"")", "EndFormRow"),
         L("HexDomainMenuIcons", "EndOptionLayout", "AddFormRow(""URL"")", "EndFormRow", "HexDomainDetails", "AddFormRow(""IP"")", "EndFormRow"),
         L("", "EndOptionLayout", "AddFormRow(""URL"")", "EndFormRow", "", "AddFormRow(""IP"")", "EndFormRow")}}
    ''' <summary>
    ''' The two MaxSecureFolder lines differ only in a space before domains. The expected text has a
    ''' marker after each of them.
    ''' </summary>
    Private Shared ReadOnly Hex5Pages As String(,) = {
        {"resourcesetting.asp",
         L("MaxSecureFolder, "" domains""", "MaxSecureFolder, ""domains"""),
         L("MaxSecureFolder, "" domains""", "HexWebResourceSettings", "MaxSecureFolder, ""domains""", "HexWebResourceSettings"),
         L("MaxSecureFolder, "" domains""", "", "MaxSecureFolder, ""domains""", "")},
        {"resourceusage.asp", L(Usage, "%>"), L(Usage, "HexWebResourceUsage", "%>"), L(Usage, "", "%>")}}
    ''' <summary>
    ''' Hex7 prefixes rows with a condition instead of adding lines. Its uninstall gives back the
    ''' page exactly, with no blank lines.
    ''' </summary>
    Private Shared ReadOnly Hex7Pages As String(,) = {
        {"siteProperties.asp",
         L("AddFormCheckBoxRow ""ParentPathsEnabled""", "AddFormTextBoxRow ""WebForwardingURL""", "AddFormTextAreaRow ""DefaultDocs"""),
         L("If Hex329_Parent(ParentPathsEnabled) Then AddFormCheckBoxRow ""ParentPathsEnabled""",
           "If Hex329_Forward(WebForwardingURL) Then AddFormTextBoxRow ""WebForwardingURL""",
           "If Hex329_DefDocs(DefaultDocs) Then AddFormTextAreaRow ""DefaultDocs"""),
         L("AddFormCheckBoxRow ""ParentPathsEnabled""", "AddFormTextBoxRow ""WebForwardingURL""", "AddFormTextAreaRow ""DefaultDocs""")}}

    ''' <summary>
    ''' xunit builds a fresh instance for each test, so each test gets new folders and a freshly set
    ''' Location. The main panel needs include because the Hex1 pages live there.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(MainPanel, "include"))
        Directory.CreateDirectory(SharedPanel)
        Registry.LocalMachine.CreateSubKey(KeyName).SetValue("Location", Ext)
        Console.SetOut(Out)
    End Sub

    ''' <summary>
    ''' Restores the registry first, so a failed delete still leaves the value as it was.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyName)
        If OldLocation Is Nothing Then Key.DeleteValue("Location") Else Key.SetValue("Location", OldLocation)
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Joins with CRLF, the same break SimpleIntergrate inserts, so expected and actual text
    ''' compare exactly.
    ''' </summary>
    Private Shared Function L(ParamArray Lines As String()) As String
        Return String.Join(vbCrLf, Lines)
    End Function

    ''' <summary>
    ''' Drops empty lines. For example, a second Hex1 install turns Inc, HexInc, X into Inc, HexInc,
    ''' blank, X, which compares equal here.
    ''' </summary>
    Private Shared Function NonBlank(ByVal Text As String) As String()
        Return Text.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function ReadPage(ByVal Name As String) As String
        Return File.ReadAllText(Path.Combine(MainPanel, Name))
    End Function

    ''' <summary>
    ''' Searches recursively because only the file name is checked, not the layout under backups. It
    ''' returns empty when nothing was ever backed up, so Assert.Empty still works.
    ''' </summary>
    Private Function Backups(ByVal Name As String) As String()
        Dim Folder As String = Path.Combine(Ext, "backups")
        If Not Directory.Exists(Folder) Then Return New String() {}
        Return Directory.GetFiles(Folder, Name, SearchOption.AllDirectories)
    End Function

    ''' <summary>
    ''' These are the source files that the copying integrators take from Ext\Resources into the
    ''' panels.
    ''' </summary>
    Private Sub MakeResources()
        Directory.CreateDirectory(Path.Combine(Ext, "Resources", "ControlPanelMain"))
        Directory.CreateDirectory(Path.Combine(Ext, "Resources", "ControlPanelShared", "hex"))
        File.WriteAllText(Path.Combine(Ext, "Resources", "ControlPanelMain", "menu.asp"), "new menu")
        File.WriteAllText(Path.Combine(Ext, "Resources", "ControlPanelMain", "hex.asp"), "new hex")
        File.WriteAllText(Path.Combine(Ext, "Resources", "ControlPanelShared", "hex", "include.asp"), "shared include")
    End Sub

    ''' <summary>
    ''' Column 0 is a path relative to the main panel and column 1 is the page before install. Any
    ''' folder it names must already exist.
    ''' </summary>
    Private Sub WritePages(ByVal Pages As String(,))
        For i As Integer = 0 To Pages.GetUpperBound(0)
            File.WriteAllText(Path.Combine(MainPanel, Pages(i, 0)), Pages(i, 1))
        Next
    End Sub

    ' Writes each page as it was before, installs, then uninstalls, checking the pages after each.
    Private Sub RoundTrip(ByVal x As Intergrator, ByVal Pages As String(,))
        WritePages(Pages)
        x.Install(MainPanel)
        For i As Integer = 0 To Pages.GetUpperBound(0)
            Assert.Equal(Pages(i, 2), ReadPage(Pages(i, 0)))
        Next
        ' Uninstall runs straight after install, so column 3 shows what removing the markers
        ' leaves behind.
        x.Uninstall(MainPanel)
        For i As Integer = 0 To Pages.GetUpperBound(0)
            Assert.Equal(Pages(i, 3), ReadPage(Pages(i, 0)))
        Next
    End Sub

    Private Function Titles() As String()
        ' Splits on CR and LF separately, and RemoveEmptyEntries drops the gaps between them. Only
        ' the title lines, which share the prefix, are kept.
        Return Out.ToString().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(s) s.StartsWith("Helm Extensions")).ToArray()
    End Function

    <Fact>
    Public Sub Hex0aCopiesMainFilesAndBacksUpThePanelsOwn()
        MakeResources()
        File.WriteAllText(Path.Combine(MainPanel, "menu.asp"), "old menu")
        ' menu.asp existed, so its old text is backed up. hex.asp did not exist, so Backup passes
        ' it over, which the empty check on hex.asp below confirms.
        Call New PHT_Hex0a().Install(MainPanel)
        Assert.Equal("new menu", ReadPage("menu.asp"))
        Assert.Equal("new hex", ReadPage("hex.asp"))
        Assert.Equal("old menu", File.ReadAllText(Assert.Single(Backups("menu.asp"))))
        Assert.Empty(Backups("hex.asp"))
    End Sub

    <Fact>
    Public Sub Hex0bCopiesTheSharedInclude()
        MakeResources()
        ' The hex folder inside the shared panel does not exist beforehand, so the copy has to
        ' create it.
        Call New PHT_Hex0b().Install(SharedPanel)
        Assert.Equal("shared include", File.ReadAllText(Path.Combine(SharedPanel, "hex", "include.asp")))
    End Sub

    <Fact>
    Public Sub Hex1HooksHeaderTopAndFooter()
        RoundTrip(New PHT_Hex1(), Hex1Pages)
    End Sub

    <Fact>
    Public Sub Hex2HooksDefault()
        RoundTrip(New PHT_Hex2(), Hex2Pages)
    End Sub

    <Fact>
    Public Sub Hex3HooksUser()
        RoundTrip(New PHT_Hex3(), {{"user.asp", L("A", "EndOptionLayout"), L("A", "HexMainMenuIcons", "EndOptionLayout"), L("A", "", "EndOptionLayout")}})
    End Sub

    <Fact>
    Public Sub Hex4HooksDomainMenuAndDetails()
        RoundTrip(New PHT_Hex4(), Hex4Pages)
    End Sub

    <Fact>
    Public Sub Hex5HooksResourceSettingAndUsage()
        RoundTrip(New PHT_Hex5(), Hex5Pages)
    End Sub

    <Fact>
    Public Sub Hex6HooksReports()
        Dim Anchor As String = "AddOption ""reports.asp?Type=DOMAIN"", ""option_Reports"""
        RoundTrip(New PHT_Hex6(), {{"reports.asp", L(Anchor, "%>"), L(Anchor, "HexReports", "%>"), L(Anchor, "", "%>")}})
    End Sub

    <Fact>
    Public Sub Hex7PrefixesSiteProperties()
        RoundTrip(New PHT_Hex7(), Hex7Pages)
    End Sub

    <Fact>
    Public Sub SecondInstallLeavesOneMarker()
        ' Each entry is installed twice over the same pages before its pages are checked.
        Dim Jobs As New Dictionary(Of Intergrator, String(,)) From {{New PHT_Hex1(), Hex1Pages}, {New PHT_Hex4(), Hex4Pages}, {New PHT_Hex5(), Hex5Pages}}
        For Each Job As KeyValuePair(Of Intergrator, String(,)) In Jobs
            WritePages(Job.Value)
            Job.Key.Install(MainPanel)
            Job.Key.Install(MainPanel)
            For i As Integer = 0 To Job.Value.GetUpperBound(0)
                ' The second install takes the first one's marker out but leaves its line break.
                Assert.Equal(NonBlank(Job.Value(i, 2)), NonBlank(ReadPage(Job.Value(i, 0))))
            Next
        Next
    End Sub

    <Fact>
    Public Sub BackupsHoldThePagesAsTheyWereBefore()
        ' Uninstall calls Backup again, but the target already exists, so the first copy, taken
        ' before install, is kept.
        RoundTrip(New PHT_Hex1(), Hex1Pages)
        RoundTrip(New PHT_Hex7(), Hex7Pages)
        Assert.Equal(Hex1Pages(0, 1), File.ReadAllText(Assert.Single(Backups("headerTop.asp"))))
        Assert.Equal(Hex1Pages(1, 1), File.ReadAllText(Assert.Single(Backups("footer.asp"))))
        Assert.Equal(Hex7Pages(0, 1), File.ReadAllText(Assert.Single(Backups("siteProperties.asp"))))
    End Sub

    <Fact>
    Public Sub Hex4WithoutUrlRowThrowsAndLeavesThePage()
        File.WriteAllText(Path.Combine(MainPanel, "domain.asp"), L("EndOptionLayout", "EndFormRow"))
        ' The page must be unchanged, so the failure comes before anything is written.
        Assert.Throws(Of ArgumentException)(Sub() Call New PHT_Hex4().Install(MainPanel))
        Assert.Equal(L("EndOptionLayout", "EndFormRow"), ReadPage("domain.asp"))
    End Sub

    <Fact>
    Public Sub HostInstallsDependenciesFirstAndUninstallsDependentsFirst()
        MakeResources()
        WritePages(Hex1Pages)
        WritePages(Hex2Pages)
        ' Naming only hex2 still pulls in its dependencies, each one before the integrator that
        ' needs it. Main integrators get MainPanel and the others get SharedPanel.
        Assert.Equal(0, Host.Main({"install", MainPanel, SharedPanel, "hex2"}))
        Assert.Equal({"Helm Extensions - Main Files", "Helm Extensions - Shared Files", "Helm Extensions - Main", "Helm Extensions - Add Main Menu Icon"}, Titles())
        Assert.Equal("shared include", File.ReadAllText(Path.Combine(SharedPanel, "hex", "include.asp")))
        Assert.Equal(Hex1Pages(0, 2), ReadPage("include/headerTop.asp"))
        Assert.Equal(Hex2Pages(0, 2), ReadPage("default.asp"))
        Out.GetStringBuilder().Clear()
        ' The order is reversed and then filtered to the IDs named, so the two copy integrators
        ' are not uninstalled.
        Assert.Equal(0, Host.Main({"uninstall", MainPanel, SharedPanel, "hex1", "hex2"}))
        Assert.Equal({"Helm Extensions - Add Main Menu Icon", "Helm Extensions - Main"}, Titles())
        Assert.Equal(Hex1Pages(0, 3), ReadPage("include/headerTop.asp"))
        Assert.Equal(Hex2Pages(0, 3), ReadPage("default.asp"))
    End Sub

    <Fact>
    Public Sub HostRefusesMissingArgumentsAndUnknownIds()
        ' The first two calls fail the argument checks and the third names an unknown ID. Each
        ' returns 1 before any integrator runs, so no titles are written.
        Assert.Equal(1, Host.Main({"install", MainPanel}))
        Assert.Equal(1, Host.Main({"remove", MainPanel, SharedPanel}))
        Assert.Equal(1, Host.Main({"install", MainPanel, SharedPanel, "hex9"}))
        Assert.Empty(Titles())
    End Sub

End Class
