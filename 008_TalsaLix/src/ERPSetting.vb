Imports System.IO
Imports System.Xml
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD2020_Utility

''' <summary>
''' The ERPSetting command, which ERPInterface queues when no ERP path is set: it asks at the command
''' line for the ERP path (the workbook file offline, the service address online) and the mode, and
''' saves both in the per-user settings file (CUtility.UserSettingsFile) as ERPPath and ERPIsOnline.
''' Enter keeps the value shown in angle brackets; Esc leaves the settings unchanged.
''' </summary>
Public Class ERPSetting

    <CommandMethod("ERPSetting")>
    Public Sub SetERPSettings()
        Dim acDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        If acDoc Is Nothing Then Exit Sub
        Dim ed As Editor = acDoc.Editor
        Dim oConfig As New CUtility

        Dim pathOptions As New PromptStringOptions(vbLf & "ERP workbook or service address")
        pathOptions.AllowSpaces = True
        If oConfig.ERPPath <> String.Empty Then
            pathOptions.Message &= " <" & oConfig.ERPPath & ">"
            pathOptions.DefaultValue = oConfig.ERPPath
            pathOptions.UseDefaultValue = True
        End If
        pathOptions.Message &= ": "
        Dim pathResult As PromptResult = ed.GetString(pathOptions)
        If pathResult.Status <> PromptStatus.OK Then Exit Sub
        Dim erpPath As String = pathResult.StringResult.Trim().Trim(""""c)
        If erpPath = String.Empty Then
            ed.WriteMessage(vbLf & "No ERP path given; the settings are unchanged.")
            Exit Sub
        End If

        Dim modeOptions As New PromptKeywordOptions(vbLf & "ERP mode")
        modeOptions.Keywords.Add("Offline")
        modeOptions.Keywords.Add("Online")
        modeOptions.Keywords.Default = If(oConfig.ERPIsOnline, "Online", "Offline")
        modeOptions.AllowNone = False
        Dim modeResult As PromptResult = ed.GetKeywords(modeOptions)
        If modeResult.Status <> PromptStatus.OK Then Exit Sub
        Dim isOnline As Boolean = (modeResult.StringResult = "Online")

        If Not isOnline AndAlso Not File.Exists(erpPath) Then
            ed.WriteMessage(vbLf & "Note: the workbook " & erpPath & " does not exist (yet).")
        End If
        SaveUserSettings(New Dictionary(Of String, String) From {{"ERPPath", erpPath}, {"ERPIsOnline", isOnline.ToString()}})
        ed.WriteMessage(vbLf & "ERP path: " & erpPath & " (" & If(isOnline, "online", "offline") & "), saved in " & CUtility.UserSettingsFile() & vbLf)
    End Sub

    ''' <summary>
    ''' Writes the values into the per-user settings file (one element per setting under
    ''' HyDrawUserSettings), keeping its other settings; creates the file and its folder when missing.
    ''' </summary>
    Private Shared Sub SaveUserSettings(ByVal values As Dictionary(Of String, String))
        Dim file As String = CUtility.UserSettingsFile()
        Dim xml As New XmlDocument()
        If IO.File.Exists(file) Then
            xml.Load(file)
        Else
            xml.AppendChild(xml.CreateElement("HyDrawUserSettings"))
        End If
        For Each pair As KeyValuePair(Of String, String) In values
            Dim node As XmlNode = xml.DocumentElement.SelectSingleNode(pair.Key)
            If node Is Nothing Then node = xml.DocumentElement.AppendChild(xml.CreateElement(pair.Key))
            node.InnerText = pair.Value
        Next
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(file))
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        xml.Save(file)
    End Sub

End Class
