Imports System.Xml

''' <summary>
''' The per-user settings, kept in a plain XML file: the file the environment variable
''' HYDRAW_SETTINGS names, else HyDraw\UserSettings.xml in the user's application data folder.
''' It holds one element per setting under the root HyDrawUserSettings, e.g.
''' &lt;HyDrawUserSettings&gt;&lt;ERPPath&gt;C:\ERP\Items.xlsx&lt;/ERPPath&gt;&lt;/HyDrawUserSettings&gt;.
''' A missing file, element or empty value gives the default. The file is read when the CUtility
''' is created and again when it has changed since (a setting saved by a command meanwhile).
''' </summary>
Partial Public Class CUtility

    Public Const UserSettingsVariable As String = "HYDRAW_SETTINGS"
    Private ReadOnly UserValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private UserValuesRead As Date

    Public Sub New()
        ReadUserValues()
    End Sub

    Private Sub ReadUserValues()
        Dim file As String = UserSettingsFile()
        UserValues.Clear()
        UserValuesRead = IO.File.GetLastWriteTimeUtc(file)
        If Not IO.File.Exists(file) Then Exit Sub
        Dim xml As New XmlDocument()
        Try
            xml.Load(file)
        Catch ex As XmlException
            Throw New InvalidDataException("The settings file " & file & " cannot be read: " & ex.Message, ex)
        End Try
        If xml.DocumentElement Is Nothing Then Exit Sub
        For Each node As XmlNode In xml.DocumentElement.ChildNodes
            If node.NodeType = XmlNodeType.Element Then UserValues(node.Name) = node.InnerText.Trim()
        Next
    End Sub

    ''' <summary>The per-user settings file.</summary>
    Public Shared Function UserSettingsFile() As String
        Dim file As String = Environment.GetEnvironmentVariable(UserSettingsVariable)
        If Not String.IsNullOrWhiteSpace(file) Then Return file
        Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "HyDraw"), "UserSettings.xml")
    End Function

    ''' <summary>
    ''' The folder "Data" beside this assembly, where the program's data files ship (the place it
    ''' was loaded from, also when it runs from a shadow copy).
    ''' </summary>
    Private Shared ReadOnly Property ShippedDataFolder As String
        Get
            Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(CUtility).Assembly.CodeBase).LocalPath), "Data")
        End Get
    End Property

    Private Function UserValue(ByVal name As String, ByVal defaultValue As String) As String
        Dim value As String = Nothing
        If IO.File.GetLastWriteTimeUtc(UserSettingsFile()) <> UserValuesRead Then ReadUserValues()
        If UserValues.TryGetValue(name, value) AndAlso value <> String.Empty Then Return value
        Return defaultValue
    End Function

    Private Function UserFlag(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim value As Boolean
        If Boolean.TryParse(UserValue(name, String.Empty), value) Then Return value
        Return defaultValue
    End Function

    ''' <summary>Folder of the unit, library and port data (default: the shipped Data folder).</summary>
    Public ReadOnly Property DataPath As String
        Get
            Return UserValue("DataPath", ShippedDataFolder)
        End Get
    End Property

    ''' <summary>The list formats file (default: ListsSettings.xml in the shipped Data folder).</summary>
    Public ReadOnly Property ListsSettingsFile As String
        Get
            Return UserValue("ListsSettingsFile", Path.Combine(ShippedDataFolder, "ListsSettings.xml"))
        End Get
    End Property

    ''' <summary>True: the ERP is the web service at ERPPath; False: the ERP workbook ERPPath.</summary>
    Public ReadOnly Property ERPIsOnline As Boolean
        Get
            Return UserFlag("ERPIsOnline", False)
        End Get
    End Property

    ''' <summary>Service address or workbook file of the ERP; empty when not set up.</summary>
    Public ReadOnly Property ERPPath As String
        Get
            Return UserValue("ERPPath", String.Empty)
        End Get
    End Property

    ''' <summary>True: ERP items are looked up by model code; False: by part number.</summary>
    Public ReadOnly Property ERPSearchUsingModelCode As Boolean
        Get
            Return UserFlag("ERPSearchUsingModelCode", False)
        End Get
    End Property

    ''' <summary>
    ''' The proxy settings: address, port, user name, the password as stored (encoded, handed on
    ''' unchanged), whether a proxy is used (default no) and whether the default credentials are
    ''' used (default yes).
    ''' </summary>
    Public Sub ReadProxySettings(ByRef ProxyAddress As String, ByRef ProxyPort As String, ByRef ProxyUserName As String,
                                 ByRef ProxyEncodedPassword As String, ByRef IsProxyEnabled As Boolean, ByRef IsUseDefaultCredentials As Boolean)
        ProxyAddress = UserValue("ProxyAddress", String.Empty)
        ProxyPort = UserValue("ProxyPort", String.Empty)
        ProxyUserName = UserValue("ProxyUserName", String.Empty)
        ProxyEncodedPassword = UserValue("ProxyPassword", String.Empty)
        IsProxyEnabled = UserFlag("ProxyEnabled", False)
        IsUseDefaultCredentials = UserFlag("ProxyUseDefaultCredentials", True)
    End Sub

End Class
