Imports System.Xml

''' <summary>
''' The data interface's per-user settings, read from the per-user settings file
''' (HyDrawCAD2020_Utility.CUtility.UserSettingsFile): UseWCFService (True: answer through the
''' 32-bit data service; default False, the local data manager) and DataServiceAddress (the
''' service's address). The file is read again whenever it changes.
''' </summary>
Public Module MDataInterface

    Public Const DefaultDataServiceAddress As String = "http://127.0.0.1:8733/HyDraw32BitDataService/"

    Private ReadOnly SettingsLock As New Object
    Private SettingsFile As String
    Private SettingsStamp As Date
    Private SettingsValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>True when HyDrawGenData and ExternalPortData go to the data service.</summary>
    Public ReadOnly Property UseWCFService As Boolean
        Get
            Dim value As Boolean
            Return Boolean.TryParse(UserValue("UseWCFService"), value) AndAlso value
        End Get
    End Property

    ''' <summary>Address of the data service the client connects to.</summary>
    Public ReadOnly Property DataServiceAddress As String
        Get
            Dim value As String = UserValue("DataServiceAddress")
            Return If(value = String.Empty, DefaultDataServiceAddress, value)
        End Get
    End Property

    Private Function UserValue(ByVal name As String) As String
        SyncLock SettingsLock
            Dim file As String = HyDrawCAD2020_Utility.CUtility.UserSettingsFile()
            Dim stamp As Date = If(IO.File.Exists(file), IO.File.GetLastWriteTimeUtc(file), Date.MinValue)
            If file <> SettingsFile OrElse stamp <> SettingsStamp Then
                SettingsValues.Clear()
                If stamp <> Date.MinValue Then
                    Dim xml As New XmlDocument()
                    xml.Load(file)
                    For Each node As XmlNode In xml.DocumentElement.ChildNodes
                        If node.NodeType = XmlNodeType.Element Then SettingsValues(node.Name) = node.InnerText.Trim()
                    Next
                End If
                SettingsFile = file
                SettingsStamp = stamp
            End If
            Dim value As String = Nothing
            If SettingsValues.TryGetValue(name, value) Then Return value
            Return String.Empty
        End SyncLock
    End Function
End Module
