' Tests for the CalreLia licence flow: a server checkout being refused, the error text that
' refusal produces, the authorization wizard's key-format check, the settings form's port check,
' and the limit on borrowing. The settings live in shared state on MLicenseCheck.oUtility. xUnit
' builds one class instance per test, so the field initializers capture the settings before each
' test body runs and Dispose writes them back afterwards. Message boxes and wizards are modal on
' the test thread. ModalCloser's timer fires inside their message loops, which is what lets calls
' like CheckLicense return.
Imports CalreLia
Imports CalreLia.FlexNet

''' <summary>
''' The licence check against the licensing runtime's stand-in, which refuses everything. Each
''' test works on the licence settings and puts them back afterwards. Dialogs the code opens are
''' answered by ModalCloser, so no test waits for a user.
''' </summary>
Public Class LicenseTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run when xUnit constructs the class for a test, which is before the test
    ''' body changes these values.
    ''' </summary>
    Private ReadOnly SavedStandAlone As Boolean = MLicenseCheck.oUtility.LockIsStandAlone
    Private ReadOnly SavedComputer As String = MLicenseCheck.oUtility.LockComputerName
    Private ReadOnly SavedPort As String = MLicenseCheck.oUtility.LockServerPort
    ''' <summary>
    ''' Expected messages are built from the same resource keys the code uses, so the tests do not
    ''' depend on the wording.
    ''' </summary>
    Private ReadOnly Strings As New VestLocalization.ResManager

    Public Sub Dispose() Implements IDisposable.Dispose
        MLicenseCheck.oUtility.LockIsStandAlone = SavedStandAlone
        MLicenseCheck.oUtility.LockComputerName = SavedComputer
        MLicenseCheck.oUtility.LockServerPort = SavedPort
    End Sub

    Private Shared Sub UseLicenseServer()
        MLicenseCheck.oUtility.LockIsStandAlone = False
        MLicenseCheck.oUtility.LockComputerName = "licsrv"
        MLicenseCheck.oUtility.LockServerPort = "27000"
    End Sub

    Private Shared Function NewLicenseCheck() As CLicenseCheck
        Dim check As New CLicenseCheck
        ' UseSharedJob is set before ClassInitialize, so initialization already sees it. JobHandle
        ' is read afterwards to fetch the runtime's error text.
        check.UseSharedJob = False
        check.ClassInitialize()
        Return check
    End Function

    <Fact>
    Public Sub CheckLicenseOnCommandRun_IsRefusedWithTheRuntimesMessage()
        UseLicenseServer()
        Using check As CLicenseCheck = NewLicenseCheck()
            Dim message As String = String.Empty
            ' The call returns False and fills the message through its ByRef argument.
            Assert.False(check.CheckLicenseOnCommandRun(message))
            Dim runtimeMessage As String = Feature.GetErrorString(check.JobHandle)
            Assert.Contains("27000@licsrv", runtimeMessage)
            ' The message must end with the "Errors" text followed directly by the runtime's own
            ' text. Whatever comes before that is not checked.
            Assert.EndsWith(Strings.GetString("Errors") & runtimeMessage, message)
        End Using
    End Sub

    <Fact>
    Public Sub CheckLicense_IsRefusedAndShowsTheRuntimesMessage()
        UseLicenseServer()
        Using check As CLicenseCheck = NewLicenseCheck()
            Dim granted As Boolean
            ' The closer lives inside the check's Using block, so its timer stops before the check
            ' is disposed.
            Using closer As New ModalCloser
                granted = check.CheckLicense()
                Assert.False(granted)
                ' The authorization wizard opened with the trial refused as expired, was
                ' cancelled, and the checkout's message was shown.
                Dim wizard As Form = closer.Forms.OfType(Of LicenseAuthorization)().Single()
                ' The wizard is kept after being cancelled, so its controls can still be read.
                ' RunHyDraw being disabled is how the expired trial shows.
                Assert.False(wizard.Controls.Find("RunHyDraw", True)(0).Enabled)
                Assert.Contains(closer.Messages, Function(m) m.EndsWith(Feature.GetErrorString(check.JobHandle)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LicenseKey_MustHaveItsThreeGroupsInFormat()
        ' The resource manager is set on the class before the wizard is constructed.
        LicenseAuthorization.SetResourceManager(Strings)
        Using wizard As New LicenseAuthorization(MLicenseCheck.ActivityModes.Activation, False)
            Dim nextButton As Control = wizard.Controls.Find("CommandNextSubmitAuthorize", True)(0)
            Dim group2 As Control = wizard.Controls.Find("TextSerialNo2", True)(0)
            ' Example: the groups "12345", "A1BCD" and "AB2C3" enable Next. Changing the second
            ' group to "A1B2C" gives it two digits, which disables Next and turns that box red.
            wizard.Controls.Find("TextSerialNo1", True)(0).Text = "12345"
            group2.Text = "A1BCD"
            wizard.Controls.Find("TextSerialNo3", True)(0).Text = "AB2C3"
            Assert.True(nextButton.Enabled)
            ' The second group must hold exactly one digit.
            group2.Text = "A1B2C"
            Assert.False(nextButton.Enabled)
            Assert.Equal(Drawing.Color.Red, group2.ForeColor)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyServer_WithAnEmptyPort_IsRefused()
        MLicenseCheck.oUtility.LockIsStandAlone = True
        Using settings As New FLicenseSettings, closer As New ModalCloser
            settings.Controls.Find("TextBoxServerIPAddress", True)(0).Text = "licsrv"
            settings.Controls.Find("TextBoxServerPort", True)(0).Text = String.Empty
            ' BtnApply_Click is private, so it is called by reflection with the form as sender,
            ' just as a click would call it.
            GetType(FLicenseSettings).GetMethod("BtnApply_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(settings, {settings, EventArgs.Empty})
            ' Exactly one message is shown, and it is the port prompt. The empty port stops the
            ' apply before anything else reports.
            Assert.Equal({Strings.GetString("EnterValidPortNumberEG8085")}, closer.Messages)
        End Using
        Assert.True(MLicenseCheck.oUtility.LockIsStandAlone)
    End Sub

    <Fact>
    Public Sub Borrow_MoreThan30DaysAhead_IsRefused()
        UseLicenseServer()
        Using check As CLicenseCheck = NewLicenseCheck(), closer As New ModalCloser
            ' A return date 31 days ahead is refused. The message is built as MaximumBorrowPeriod
            ' text, then "30", a space, and DaysExceeded text.
            Assert.False(check.DoBorrow(Date.Today.AddDays(31)))
            Assert.Equal({Strings.GetString("MaximumBorrowPeriod") & 30 & " " & Strings.GetString("DaysExceeded")}, closer.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' Cancels each modal window of the test's thread as soon as it is shown, innermost first,
    ''' keeping the text of every message box and every other form it closed.
    ''' </summary>
    Private NotInheritable Class ModalCloser
        Implements IDisposable

        Public ReadOnly Messages As New List(Of String)
        Public ReadOnly Forms As New List(Of Form)
        ''' <summary>
        ''' A Windows Forms timer ticks through the thread's message loop, so it keeps firing while
        ''' a modal dialog's own loop is running, every 50 ms.
        ''' </summary>
        Private WithEvents Ticker As New System.Windows.Forms.Timer With {.Interval = 50}

        Public Sub New()
            Ticker.Start()
        End Sub

        Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
            ' OpenForms lists forms in the order they opened, so the last modal, visible one is
            ' the innermost dialog. Leaving out forms that need Invoke keeps other threads' forms
            ' alone.
            Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not f.InvokeRequired)
            If top Is Nothing Then Return
            ' A message box under Mono is a form that keeps its text in this field.
            Dim textField As Reflection.FieldInfo = top.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(top)))
            ElseIf Not Forms.Contains(top) Then
                Forms.Add(top)
            End If
            ' Setting DialogResult on a modal form closes it, and its ShowDialog call returns
            ' Cancel.
            top.DialogResult = DialogResult.Cancel
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticker.Dispose()
        End Sub
    End Class
End Class
