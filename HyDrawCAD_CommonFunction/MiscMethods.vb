''' <summary>Small editor helpers the commands call unqualified (imported as HyDrawCAD_CommonFunction.MiscMethods).</summary>
Public NotInheritable Class MiscMethods

    Private Sub New()
    End Sub

    ''' <summary>Shows the command prompt again after a prompt the user cancelled.</summary>
    Public Shared Sub acedPostCommandPrompt()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        If doc IsNot Nothing Then doc.Editor.PostCommandPrompt()
    End Sub

End Class
