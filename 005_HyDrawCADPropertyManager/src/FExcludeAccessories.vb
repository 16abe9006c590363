Imports VestLocalization

Public Class FExcludeAccessories
    Private DrgSettings As HyDrawCAD2020_Utility.Settings
    ''' <summary>
    ''' Shared across all instances. SetResourceManager must run before the first form is
    ''' constructed, because the constructor calls UpdateFromResourceFile on this field.
    ''' </summary>
    Private Shared resManager As VestLocalization.ResManager

    Public Sub New(ByVal oSetting As HyDrawCAD2020_Utility.Settings)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DrgSettings = oSetting

        'Apply resouces
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)
    End Sub
    Public Shared Sub SetResourceManager(ByVal oResourceManager As VestLocalization.ResManager)
        resManager = oResourceManager
    End Sub

    Private Sub ButtonYes_Click(sender As Object, e As EventArgs) Handles ButtonYes.Click
        DrgSettings.ExcludeAccessories = True
        ' DialogResult is set before Close so that the caller of ShowDialog gets Yes or No.
        Me.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub ButtonNo_Click(sender As Object, e As EventArgs) Handles ButtonNo.Click
        DrgSettings.ExcludeAccessories = False
        Me.DialogResult = System.Windows.Forms.DialogResult.No
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on every close, including the title-bar close button, so the checkbox choice is always
    ''' saved. That path leaves ExcludeAccessories unchanged.
    ''' </summary>
    Private Sub FExcludeAccessories_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        DrgSettings.ShowExcludeAccDialog = Not CheckBoxDontAskAgain.Checked
    End Sub
End Class
