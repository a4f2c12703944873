' Keeps string settings as child elements of a single Settings root in an XML file under the local
' application-data folder. The constructor only works out the path, creating the folder if needed.
' Load reads the file into memory, GetProperty and SetProperty work on that in-memory document,
' and nothing reaches disk until Save.
Imports System.IO
Imports System.Xml

Public Class LicSettings

    Public Sub New(ByVal filename As String)
        If Not Directory.Exists(AppSettings.LocalAppDataFolder()) Then
            Directory.CreateDirectory(AppSettings.LocalAppDataFolder())
        End If
        settingsFile = Path.Combine(AppSettings.LocalAppDataFolder, filename)
    End Sub

    Private settings         As XmlDocument
    Private settingsFile     As String

    ''' <summary>
    ''' Needs Load or SetProperty to have run first, because settings starts as Nothing; an absent
    ''' element yields Nothing rather than an empty string.
    ''' </summary>
    Public Function GetProperty(ByVal name As String) As String
        Dim element As XmlNode
        element = settings.SelectSingleNode("/Settings/" & name)
        If element Is Nothing Then
            Return Nothing
        End If

        Return element.InnerText
    End Function

    Public Sub SetProperty(ByVal name As String, ByVal value As String)
        If settings Is Nothing Then
            settings = New XmlDocument
            settings.AppendChild(CType(settings.CreateElement("Settings"), XmlElement))
        End If

        Dim element As XmlNode
        element = settings.SelectSingleNode("/Settings/" & name)
        If Not IsNothing(element) Then
            element.InnerText = value
        Else
            element = settings.CreateNode(XmlNodeType.Element, name, Nothing)
            element.InnerText = value
            settings.DocumentElement.SelectSingleNode("/Settings").AppendChild(element)
        End If
    End Sub

    Public Sub Load()
        Try
            ' A fresh document is assigned before loading, so a missing or unreadable file, whose
            ' error is swallowed, still leaves an empty document for the root check below.
            settings = New XmlDocument
            settings.Load(settingsFile)
        Catch e As Exception
        End Try

        If settings.SelectSingleNode("/Settings") Is Nothing Then
            settings.AppendChild(CType(settings.CreateElement("Settings", Nothing), XmlElement))
        End If
    End Sub

    Public Sub Save()
        Try
            Dim directoryPath As String = Path.GetDirectoryName(settingsFile)
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            settings.Save(settingsFile)
        Catch e As Exception
        End Try
    End Sub

End Class
