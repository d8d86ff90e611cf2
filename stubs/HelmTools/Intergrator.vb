' Stands in for the integrator host's library, which can't be had: the base classes that the
' plug-in's integrators inherit, with only the members that they call.

''' <summary>What MainIntergrator and SharedIntergrator share.</summary>
Public MustInherit Class Intergrator

    ' The IDs named with AddDep, read by the host (Host.vb) to install those first.
    Friend ReadOnly Deps As New List(Of String)

    Public MustOverride ReadOnly Property ID() As String
    Public MustOverride ReadOnly Property Title() As String
    Public MustOverride Sub Install(ByVal CPPath As String)
    Public MustOverride Sub Uninstall(ByVal CPPath As String)
    Protected MustOverride ReadOnly Property BackupPath() As String

    Protected Sub AddDep(ByVal ID As String)
        Deps.Add(ID)
    End Sub

    Protected Sub Output(ByVal Text As String)
        Console.WriteLine(Text)
    End Sub

    ' Keeps the panel's page as it was: a page the panel doesn't have yet is passed over, and a
    ' page already backed up by this integrator keeps its first copy.
    Protected Sub Backup(ByVal File As String, ByVal CPPath As String)
        Dim Source As String = EnsureSlash(CPPath) & File
        Dim Target As String = BackupPath & File
        If IO.File.Exists(Source) AndAlso Not IO.File.Exists(Target) Then
            Directory.CreateDirectory(Path.GetDirectoryName(Target))
            IO.File.Copy(Source, Target)
        End If
    End Sub

    Protected Sub SimpleIntergrate(ByVal File As String, ByVal CPPath As String, ByVal FindString As String, ByVal ReplaceString As String, ByVal Uninstall As Boolean, Optional ByVal Before As Boolean = False, Optional ByVal NoLineBreak As Boolean = False)
        Dim Page As String = EnsureSlash(CPPath) & File
        Dim Text As String = IO.File.ReadAllText(Page).Replace(ReplaceString, "")
        Dim lb As String = If(NoLineBreak, "", vbCrLf)
        If Not Uninstall Then
            Text = Text.Replace(FindString, If(Before, ReplaceString & lb & FindString, FindString & lb & ReplaceString))
        End If
        Backup(File, CPPath)
        IO.File.WriteAllText(Page, Text)
    End Sub

    Protected Shared Function EnsureSlash(ByVal Path As String) As String
        If Path.EndsWith("\") Then Return Path
        Return Path & "\"
    End Function

End Class

''' <summary>An integrator of the main control panel.</summary>
Public MustInherit Class MainIntergrator
    Inherits Intergrator
End Class

''' <summary>An integrator of the shared control panel.</summary>
Public MustInherit Class SharedIntergrator
    Inherits Intergrator
End Class
