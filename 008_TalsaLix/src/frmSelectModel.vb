Imports VestLocalization
Imports HyDrawCAD2020_Utility

Public Class frmSelectModel
    ''' <summary>
    ''' This runs after CenterParent placement, so the call can move the dialog again.
    ''' </summary>
    Private Sub frmSelectModel_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        CUtility.GetFormLocationAsPerScreen(Me)
     End Sub
    ''' <summary>
    ''' Must be set through SetResourceManager before New runs, because the constructor dereferences
    ''' it.
    ''' </summary>
    Private Shared resManager As ResManager
    Public Shared Sub SetResourceManager(ByVal oResourceManager As ResManager)
        resManager = oResourceManager
    End Sub
    Public Sub New()

        InitializeComponent()
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)
    End Sub
End Class
