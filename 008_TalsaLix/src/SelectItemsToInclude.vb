Imports System.Data.OleDb
Imports VestLocalization
Imports HyDrawCAD2020_Utility

Public Class SelectItemsToInclude
    Public Enum SelectionType
        AllPages = 1
        ActivePage = 2
        ActiveSelection = 3
    End Enum
    ''' <summary>
    ''' Shared by every instance. SetResourceManager must run before the first New, because the
    ''' constructor calls UpdateFromResourceFile on this field and a Nothing value would throw.
    ''' </summary>
    Private Shared resManager As ResManager

    Public Shared Sub SetResourceManager(ByVal oResourceManager As ResManager)

        resManager = oResourceManager
    End Sub

    Private Sub ButtTopCancel_Click(sender As Object, e As EventArgs) Handles ButCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' One handler serves all three boxes and recomputes the state from scratch. OK is enabled only
    ''' while at least one box is ticked: for example, unticking Components while both accessory
    ''' boxes are clear disables it.
    ''' </summary>
    Private Sub chkCompAccessories_CheckedChanged(sender As Object, e As EventArgs) Handles chkComponents.CheckedChanged, chkSystemAccessories.CheckedChanged, chkCompAccessories.CheckedChanged
        ButOK.Enabled = False
        If chkCompAccessories.Checked = True Then
            ButOK.Enabled = True
        End If
        If chkComponents.Checked = True Then
            ButOK.Enabled = True
        End If
        If chkSystemAccessories.Checked = True Then
            ButOK.Enabled = True
        End If
    End Sub
    Public Sub New()

        InitializeComponent()
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)
    End Sub
    Private Sub SelectItemsToInclude_Shown(sender As Object, e As EventArgs) Handles Me.Shown
 
        ' StartPosition is Manual, so where the dialog sits after showing is left to this call.
        CUtility.GetFormLocationAsPerScreen(Me)
    End Sub
End Class
