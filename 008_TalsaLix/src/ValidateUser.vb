Imports VestLocalization
Imports HyDrawCAD2020_Utility

''' <summary>
''' The ERP login asked before the online ERP update: the user's password is sent to the ERP
''' service (isValidUser), and the dialog closes with OK only when the service accepts it. A refused
''' password is told and may be typed again; Cancel closes with Cancel.
''' </summary>
Public Class ValidateUser

    ''' <summary>
    ''' Shared by every instance. SetResourceManager must run before the first New, because the
    ''' constructor reads the captions through it.
    ''' </summary>
    Private Shared resManager As ResManager

    Public Shared Sub SetResourceManager(ByVal oResourceManager As ResManager)
        resManager = oResourceManager
    End Sub

    Public Sub New()
        InitializeComponent()
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)
    End Sub

    Private Sub ButOK_Click(sender As Object, e As EventArgs) Handles ButOK.Click
        Dim oService As New ERPInterfaceService
        Dim bException As Boolean = False
        Dim bValid As Boolean = False
        Me.Cursor = Cursors.WaitCursor
        If oService.OpenClient(bException) Then
            bValid = oService.ValidateUser(TxtPassword.Text)
            oService.CloseClient()
        End If
        Me.Cursor = Cursors.Default
        If bValid Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        ElseIf Not bException Then
            ' A failed connection was already reported by the service client.
            MsgBox("The ERP service did not accept the password.", MsgBoxStyle.OkOnly, Me.Text)
            TxtPassword.SelectAll()
            TxtPassword.Focus()
        End If
    End Sub

    Private Sub ValidateUser_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        CUtility.GetFormLocationAsPerScreen(Me)
    End Sub

End Class
