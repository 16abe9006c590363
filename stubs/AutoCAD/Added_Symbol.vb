' Stand-in for the CAD host's .NET API (Autodesk.AutoCAD.EditorInput): the Editor member the
' plug-ins' shared helpers (HyDrawCAD_CommonFunction.MiscMethods) call after a cancelled prompt.

Namespace Autodesk.AutoCAD.EditorInput

    Partial Public Class Editor
        ''' <summary>Shows the command prompt again on the command line.</summary>
        Public Sub PostCommandPrompt()
            WriteMessage(vbLf & "Command: ")
        End Sub
    End Class

End Namespace
