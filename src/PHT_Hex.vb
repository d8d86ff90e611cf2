' Installs and uninstalls an extension package into a web control panel's ASP files, one step
' class per ID. Two abstract bases read the package folder from the registry and give each step
' instance a timestamped backup folder inside it. Steps hex0a and hex0b copy resource files into
' the panel. Step hex1 needs both and patches the header and footer, and every later step needs
' hex1 and inserts marker text into one page. Install and Uninstall normalise the panel path and
' then share one routine per step, with a flag that selects removal.
Imports System.IO
Imports NorleVio.HelmTools
Imports Microsoft.Win32

Public MustInherit Class HexMainIntergrator
    Inherits MainIntergrator

    ''' <summary>
    ''' Cached per instance, so every backup taken through one step object goes into the same
    ''' folder.
    ''' </summary>
    Private _BackupPath As String

    Protected Overrides ReadOnly Property BackupPath() As String
        Get
            ' The folder name joins unpadded numbers, so hour 9, minute 5, second 7 gives the time
            ' part "957".
            If _BackupPath Is Nothing Then
                'We haven't done this yet...
                _BackupPath = HexPath() & "backups\" & Now.Day & Now.Month & Now.Year & "-" & Now.Hour & Now.Minute & Now.Second & "\"
                ' CreateDirectory already succeeds when the folder exists; the check only skips
                ' that call.
                If Not Directory.Exists(_BackupPath) Then
                    Directory.CreateDirectory(_BackupPath)
                End If
            End If
            Return _BackupPath
        End Get
    End Property

    ''' <summary>
    ''' Reads the registry on every access and returns the package folder, which callers use as a
    ''' prefix for relative paths such as "Resources\...".
    ''' </summary>
    Protected ReadOnly Property HexPath() As String
        Get
            'ok, read out registry location
            Dim root As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE")
            ' OpenSubKey returns Nothing for a missing key, so a missing key throws
            ' NullReferenceException on the next line rather than returning an empty path.
            Dim Helm As RegistryKey = root.OpenSubKey("PW New Media")
            Dim Key As RegistryKey = Helm.OpenSubKey("Helm Extensions")
            Dim Location As Object = Key.GetValue("Location")
            ' Keys are closed from the innermost outward once the value has been read.
            Key.Close()
            Helm.Close()
            root.Close()
            Return EnsureSlash(Location)
        End Get
    End Property

End Class

''' <summary>
''' Same lazy backup folder and registry lookup as HexMainIntergrator, but built on
''' SharedIntergrator.
''' </summary>
Public MustInherit Class HexSharedIntergrator
    Inherits SharedIntergrator

    ''' <summary>
    ''' Cached per instance, like the field in HexMainIntergrator.
    ''' </summary>
    Private _BackupPath As String

    ''' <summary>
    ''' The folder is created on first access and then reused, with the same unpadded day, month,
    ''' year and time naming as the main base.
    ''' </summary>
    Protected Overrides ReadOnly Property BackupPath() As String
        Get
            If _BackupPath Is Nothing Then
                'We haven't done this yet...
                _BackupPath = HexPath() & "backups\" & Now.Day & Now.Month & Now.Year & "-" & Now.Hour & Now.Minute & Now.Second & "\"
                If Not Directory.Exists(_BackupPath) Then
                    Directory.CreateDirectory(_BackupPath)
                End If
            End If
            Return _BackupPath
        End Get
    End Property

    ''' <summary>
    ''' Also reads the registry on every access; a missing key throws in the same way as in the main
    ''' base.
    ''' </summary>
    Protected ReadOnly Property HexPath() As String
        Get
            'ok, read out registry location
            Dim root As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE")
            Dim Helm As RegistryKey = root.OpenSubKey("PW New Media")
            Dim Key As RegistryKey = Helm.OpenSubKey("Helm Extensions")
            Dim Location As Object = Key.GetValue("Location")
            Key.Close()
            Helm.Close()
            root.Close()
            Return EnsureSlash(Location)
        End Get
    End Property

End Class

''' <summary>
''' Copies the package's main resource files into the panel root; other steps name it through the ID
''' "hex0a".
''' </summary>
Public Class PHT_Hex0a
    Inherits HexMainIntergrator

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex0a"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Main Files"
        End Get
    End Property

    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        ' GetFiles with no pattern lists only the top level of this folder, so subfolders are not
        ' copied.
        Dim dirInfo As DirectoryInfo = New DirectoryInfo(HexPath() & "Resources\ControlPanelMain")
        Dim x As FileInfo
        For Each x In dirInfo.GetFiles
            Output("Copying to " & x.Name & ".....")
            ' The backup runs before the copy because CopyTo with overwrite True replaces the
            ' panel's existing file.
            Backup(x.Name, CPPath)
            x.CopyTo(CPPath & x.Name, True)
        Next
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)

    End Sub

End Class

''' <summary>
''' Copies the one shared include file into a "hex" subfolder of the panel.
''' </summary>
Public Class PHT_Hex0b
    Inherits HexSharedIntergrator

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex0b"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Shared Files"
        End Get
    End Property

    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Copying Resources\ControlPanelShared\hex\include.asp.....")
        ' The subfolder must exist before CopyTo can write into it; creating a folder that already
        ' exists does nothing.
        Directory.CreateDirectory(CPPath & "hex")
        Dim x As FileInfo
        x = New FileInfo(HexPath & "Resources\ControlPanelShared\hex\include.asp")
        ' The relative name passed here matches the copy target below, so the existing include is
        ' backed up before it is overwritten.
        Backup("hex\include.asp", CPPath)
        x.CopyTo(CPPath & "hex\include.asp", True)
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)

    End Sub

End Class

Public Class PHT_Hex1
    Inherits HexMainIntergrator

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex1"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Main"
        End Get
    End Property

    ''' <summary>
    ''' The dependencies are registered by ID, so these strings must match the ID properties of
    ''' PHT_Hex0a and PHT_Hex0b.
    ''' </summary>
    Sub New()
        MyBase.New()
        AddDep("hex0a")
        AddDep("hex0b")
    End Sub

    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing headerTop.asp.....")
        ' The same routines serve both directions; only the Boolean flag differs between Install
        ' and Uninstall.
        DoIt(False, CPPath)
        Output("Changing footer.asp.....")
        DoIt2(False, CPPath)
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing headerTop.asp.....")
        DoIt(True, CPPath)
        Output("Changing footer.asp.....")
        DoIt2(True, CPPath)
    End Sub

    Private Sub DoIt(ByVal Uninstall As Boolean, ByVal CPPath As String)
        ' Anchors on the functions.inc include line in headerTop.asp and inserts the package's
        ' include next to it.
        SimpleIntergrate("include\headerTop.asp", CPPath, "<!--#include virtual=""/include/functions.inc""-->", "<!--#include virtual=""/hex/include.asp""-->", Uninstall)
    End Sub

    Private Sub DoIt2(ByVal Uninstall As Boolean, ByVal CPPath As String)
        ' Anchors on the line that releases LoginUserDetails in footer.asp and inserts the
        ' HexFinish call.
        SimpleIntergrate("include\footer.asp", CPPath, "Set LoginUserDetails=Nothing", "HexFinish", Uninstall)
    End Sub

End Class

Public Class PHT_Hex2
    Inherits HexMainIntergrator

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex2"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Add Main Menu Icon"
        End Get
    End Property

    ''' <summary>
    ''' Depends on hex1, which brings the shared include into the pages these markers call into.
    ''' </summary>
    Sub New()
        MyBase.New()
        AddDep("hex1")
    End Sub


    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing default.asp.....")
        DoIt(False, CPPath)
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing default.asp.....")
        DoIt(True, CPPath)
    End Sub

    Private Sub DoIt(ByVal Uninstall As Boolean, ByVal CPPath As String)
        ' Places HexMainMenuIcons against the EndOptionLayout anchor; the sixth argument is True
        ' here, unlike hex1's calls.
        SimpleIntergrate("default.asp", CPPath, "EndOptionLayout", "HexMainMenuIcons", Uninstall, True)
    End Sub

End Class

Public Class PHT_Hex3
    Inherits HexMainIntergrator

    Sub New()
        MyBase.New()
        AddDep("hex1")
    End Sub

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex3"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Add to User page"
        End Get
    End Property

    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing user.asp.....")
        DoIt(False, CPPath)
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing user.asp.....")
        DoIt(True, CPPath)
    End Sub

    Private Sub DoIt(ByVal Uninstall As Boolean, ByVal CPPath As String)
        ' Uses the same anchor and marker as hex2, but in user.asp.
        SimpleIntergrate("user.asp", CPPath, "EndOptionLayout", "HexMainMenuIcons", Uninstall, True)
    End Sub

End Class

''' <summary>
''' Edits domain.asp directly instead of through SimpleIntergrate, because one insertion depends on
''' where another string was found.
''' </summary>
Public Class PHT_Hex4
    Inherits HexMainIntergrator

    Sub New()
        MyBase.New()
        AddDep("hex1")
    End Sub

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex4"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Add to Domain page"
        End Get
    End Property


    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing domain.asp.....")
        'its ..complex
        Dim x As StreamReader
        Dim str As String, Find1 As String, Find2 As String, Find3 As String, n As Integer, n2 As Integer
        Find1 = "HexDomainMenuIcons"
        Find2 = "EndOptionLayout"
        Dim fi As New FileInfo(CPPath & "domain.asp")
        x = New StreamReader(fi.OpenRead)
        str = x.ReadToEnd()
        x.Close()
        ' Every old copy of the marker is removed first, so running Install again does not
        ' duplicate it; Replace matches case-sensitively and acts on every occurrence.
        str = str.Replace(Find1, "")
        ' Puts the marker on its own line before every EndOptionLayout.
        str = str.Replace(Find2, Find1 & vbCrLf & Find2)
        'next
        Find1 = "HexDomainDetails"
        Find2 = "AddFormRow(""URL"")"
        Find3 = "EndFormRow"
        str = str.Replace(Find1, "")
        ' InStr with CompareMethod.Text ignores case and returns a 1-based position, or 0 when the
        ' anchor is absent.
        n = InStr(str, Find2, CompareMethod.Text)
        ' Finds the first EndFormRow at or after the URL row. If either search fails, a start or
        ' length below 1 raises ArgumentException here or on the next line, before anything is
        ' backed up or written.
        n2 = InStr(n, str, Find3, CompareMethod.Text)
        ' For "AddFormRow("URL")xEndFormRowY", n2 is 19, giving "AddFormRow("URL")x" +
        ' "EndFormRow" + CRLF + "HexDomainDetails" + "Y". The matched EndFormRow is rewritten in
        ' Find3's casing.
        str = Left(str, n2 - 1) & Find3 & vbCrLf & Find1 & Mid(str, n2 + Len(Find3))
        ' The backup comes before fi.Create, which truncates domain.asp.
        Backup("domain.asp", CPPath)
        fi = New FileInfo(CPPath & "domain.asp")
        Dim wri As New StreamWriter(fi.Create)
        wri.Write(str)
        wri.Close()
        Output("Done")
    End Sub

    ''' <summary>
    ''' Strips both markers from every place they occur and writes the file back after a backup.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing domain.asp.....")
        'its ..complex
        Dim x As StreamReader
        Dim str As String, Find1 As String
        Find1 = "HexDomainMenuIcons"
        Dim fi As New FileInfo(CPPath & "domain.asp")
        x = New StreamReader(fi.OpenRead)
        str = x.ReadToEnd()
        x.Close()
        str = str.Replace(Find1, "")
        'next
        Find1 = "HexDomainDetails"
        str = str.Replace(Find1, "")
        ' The backup again has to precede Create, which empties the file.
        Backup("domain.asp", CPPath)
        fi = New FileInfo(CPPath & "domain.asp")
        Dim wri As New StreamWriter(fi.Create)
        wri.Write(str)
        wri.Close()
        Output("Done")
    End Sub

End Class

Public Class PHT_Hex5
    Inherits HexMainIntergrator

    Sub New()
        MyBase.New()
        AddDep("hex1")
    End Sub

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex5"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Limits & Resources"
        End Get
    End Property

    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing resourcesetting.asp.....")
        DoIt(False, CPPath)
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing resourcesetting.asp.....")
        DoIt(True, CPPath)
    End Sub

    ''' <summary>
    ''' All three edits run for both Install and Uninstall.
    ''' </summary>
    Private Sub DoIt(ByVal Uninstall As Boolean, ByVal CPPath As String)
        ' Both spellings of the anchor, with and without a space before "domains", are passed so
        ' the marker goes next to whichever form is in the file.
        SimpleIntergrate2("resourcesetting.asp", CPPath, "MaxSecureFolder, "" domains""", "MaxSecureFolder, ""domains""", "HexWebResourceSettings", Uninstall)
        ' This call always receives True for its uninstall argument, whatever the caller passed.
        SimpleIntergrate("resourceusage.asp", CPPath, "OutputLimit ""Secure Folder Installations"", aLimits", "HexWebResourceUsage", True)
        ' The anchor here is the longer hideLimit form, and this call gets the caller's flag.
        SimpleIntergrate("resourceusage.asp", CPPath, "OutputLimit ""Secure Folder Installations"", aLimits, hideLimit", "HexWebResourceUsage", Uninstall)
    End Sub

    ''' <summary>
    ''' Does the same job as a single-anchor insert but with two anchors. Existing markers are
    ''' removed, then, unless uninstalling, the marker is re-inserted at each anchor, and the file
    ''' is backed up and rewritten in both directions.
    ''' </summary>
    Protected Sub SimpleIntergrate2(ByVal File As String, ByVal CPPath As String, ByVal FindString As String, ByVal FindString2 As String, ByVal ReplaceString As String, ByVal Uninstall As Boolean, Optional ByVal Before As Boolean = False, Optional ByVal NoLineBreak As Boolean = False)
        Dim x2 As FileInfo = New FileInfo(EnsureSlash(CPPath) & File)
        Dim x As StreamReader = New StreamReader(x2.OpenRead)
        Dim str As String = x.ReadToEnd
        x.Close()
        Dim lb As String
        ' NoLineBreak joins the marker directly to the anchor; otherwise they are separated by
        ' CRLF.
        If NoLineBreak Then
            lb = ""
        Else
            lb = vbCrLf
        End If
        ' Removing every existing copy first keeps repeated installs from stacking markers, and on
        ' uninstall this is the only change made.
        str = str.Replace(ReplaceString, "")
        If Not Uninstall Then
            If Not Before Then
                ' Inserts after every occurrence of each anchor. For "MaxSecureFolder, "domains"",
                ' the result is the anchor, CRLF, then "HexWebResourceSettings".
                str = str.Replace(FindString, FindString & lb & ReplaceString)
                str = str.Replace(FindString2, FindString2 & lb & ReplaceString)
            Else
                ' With Before set, the marker is placed ahead of each anchor instead.
                str = str.Replace(FindString, ReplaceString & lb & FindString)
                str = str.Replace(FindString2, ReplaceString & lb & FindString2)
            End If
        End If
        ' Runs before x2.Create below, which truncates the target.
        Backup(File, CPPath)
        'now write back
        x2 = New FileInfo(EnsureSlash(CPPath) & File)
        Dim w As StreamWriter = New StreamWriter(x2.Create)
        w.Write(str)
        w.Close()
    End Sub

End Class

''' <summary>
''' Inserts the HexReports marker in reports.asp.
''' </summary>
Public Class PHT_Hex6
    Inherits HexMainIntergrator

    Sub New()
        MyBase.New()
        AddDep("hex1")
    End Sub

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex6"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Reports"
        End Get
    End Property


    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing reports.asp.....")
        DoIt(False, CPPath)
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing reports.asp.....")
        DoIt(True, CPPath)
    End Sub

    Private Sub DoIt(ByVal Uninstall As Boolean, ByVal CPPath As String)
        ' The anchor's embedded quotes are doubled, so it matches the literal text Type=DOMAIN",
        ' "option_Reports" in the page.
        SimpleIntergrate("reports.asp", CPPath, "Type=DOMAIN"", ""option_Reports""", "HexReports", Uninstall)
    End Sub


End Class

''' <summary>
''' Inserts a guard before each of three form rows in siteProperties.asp.
''' </summary>
Public Class PHT_Hex7
    Inherits HexMainIntergrator

    Sub New()
        MyBase.New()
        AddDep("hex1")
    End Sub

    Public Overrides ReadOnly Property ID() As String
        Get
            Return "hex7"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Helm Extensions - Option to disable built-in Helm 3.2.9 features"
        End Get
    End Property

    Public Overrides Sub Install(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing siteProperties.asp.....")
        DoIt(False, CPPath)
    End Sub

    Public Overrides Sub Uninstall(ByVal CPPath As String)
        CPPath = EnsureSlash(CPPath)
        Output("Changing siteProperties.asp.....")
        DoIt(True, CPPath)
    End Sub

    Private Sub DoIt(ByVal Uninstall As Boolean, ByVal CPPath As String)
        ' Each inserted string ends in "Then " with a trailing space, so it reads as a one-line
        ' VBScript If when it is placed directly in front of its anchor without a line break.
        SimpleIntergrate("siteProperties.asp", CPPath, "AddFormCheckBoxRow ""ParentPathsEnabled""", "If Hex329_Parent(ParentPathsEnabled) Then ", Uninstall, True, True)
        SimpleIntergrate("siteProperties.asp", CPPath, "AddFormTextBoxRow ""WebForwardingURL""", "If Hex329_Forward(WebForwardingURL) Then ", Uninstall, True, True)
        SimpleIntergrate("siteProperties.asp", CPPath, "AddFormTextAreaRow ""DefaultDocs""", "If Hex329_DefDocs(DefaultDocs) Then ", Uninstall, True, True)
    End Sub

End Class
