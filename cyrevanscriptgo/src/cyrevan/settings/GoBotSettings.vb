' Keeps GoBot settings under a UIABots\GoBot folder below ApplicationDataFolder, with a Scripts
' subfolder and a Settings.xml file. Load makes sure the three folders exist, parses Settings.xml
' when it is present and returns the same instance. Save writes a new document holding an empty
' Settings root and replaces any existing file. Instance is a ready-made shared object.
Imports cyrevan.script.go
Imports System.ComponentModel.Composition
Imports System.IO
Imports System.Xml.Linq

Namespace Global.cyrevan.settings
Public Class GoBotSettings
  Inherits AbstractSettings
  Private Shared UIABotsFolder As String = ApplicationDataFolder & "\UIABots"

  Public Shared ApplicationFolder As String = ApplicationDataFolder & "\UIABots\GoBot"
  ''' <summary>
  ''' Shared fields initialise in textual order, so each path here is built from the ones declared
  ''' above it.
  ''' </summary>
  Public Shared ScriptsFolder As String = ApplicationFolder & "\Scripts"

  Private Shared _SettingsFile As String = ApplicationFolder & "\Settings.xml"
  Public Sub New()

  End Sub
  Public Shared ReadOnly Instance As GoBotSettings = New GoBotSettings

  Public Overrides Function Load() As ISettings
    ' Folders are created outermost first, so each parent exists before its child.
    If Not Directory.Exists(UIABotsFolder) Then
      Directory.CreateDirectory(UIABotsFolder)
    End If

    If Not Directory.Exists(ApplicationFolder) Then
      Directory.CreateDirectory(ApplicationFolder)
    End If

    If Not Directory.Exists(ScriptsFolder) Then
      Directory.CreateDirectory(ScriptsFolder)
    End If

    Dim settingsDoc As XDocument = Nothing
    If File.Exists(_SettingsFile) Then
      settingsDoc = XDocument.Load(_SettingsFile)
    End If
    Dim settingsNode As XElement = Nothing
    If Not settingsDoc Is Nothing Then
      settingsNode = settingsDoc.Element("Settings")
    End If
    Return Me
  End Function

  Public Overrides Sub Save()
    Dim settingsDoc As XDocument = New XDocument
    Dim settingsNode As XElement = New XElement("Settings")
    settingsDoc.Add(settingsNode)

    If Not Directory.Exists(ApplicationFolder) Then
      Directory.CreateDirectory(ApplicationFolder)
    End If

    If File.Exists(_SettingsFile) Then
      File.Delete(_SettingsFile)
    End If
    settingsDoc.Save(_SettingsFile)

  End Sub
End Class
End Namespace
