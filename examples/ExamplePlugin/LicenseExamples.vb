Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Commands for the licence check (001) that nothing in the code starts: the licence manager
''' dialog, and the check itself as a command would run it.
''' </summary>
Public Class LicenseExamples

    ''' <summary>LICENSESETTINGS: the licence manager (mode, server, borrowing).</summary>
    <CommandMethod("LICENSESETTINGS")>
    Public Sub LicenseSettings()
        Using form As New CalreLia.FLicenseSettings
            form.ShowDialog()
        End Using
    End Sub

    ''' <summary>CHECKLICENSE: checks a licence out, opening the authorization wizard when there is none.</summary>
    <CommandMethod("CHECKLICENSE")>
    Public Sub CheckLicense()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim check As New CalreLia.CLicenseCheck
        check.ClassInitialize()
        Dim granted As Boolean = check.CheckLicense()
        check.ClassUnInitialize()
        ed.WriteMessage(vbLf & "Licence " & If(granted, "granted.", "refused.") & vbLf)
    End Sub
End Class
