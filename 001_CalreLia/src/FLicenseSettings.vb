Imports VestLocalization
''' <summary>
''' Dialog form whose handlers share one FlexNet.ActivationUtility, created in Load, with
''' oLicenseCheck's JobHandle. The radio buttons decide which mode tab is shown, and the borrow,
''' return and apply handlers keep the two grids, the server boxes and the buttons in step with each
''' other.
''' </summary>
Public Class FLicenseSettings
  Dim oLicenseCheck As New CLicenseCheck

#Region "Variables Declaration"
  Dim oError As String = String.Empty
  ''' <summary>
  ''' Set through GetBorrowedProduct and read by BtnReturn_Click; while it is empty, Return attempts
  ''' nothing.
  ''' </summary>
  Dim BorrowedFULID As String = String.Empty
  ''' <summary>
  ''' Filled together with TotalLicense by the FetchLicenseInfo call in PopulateAvailableGrid; both
  ''' stay 0 until that call succeeds, and the Borrow button rules compare the two.
  ''' </summary>
  Dim LicenseUsed As Integer = 0
  Dim TotalLicense As Integer = 0
  ''' <summary>
  ''' Shared by every instance of the form and also handed to LicenseAuthorization before each
  ''' activation dialog, so they all read strings from the same source.
  ''' </summary>
  Private Shared resManager As ResManager = New ResManager

  ''' <summary>
  ''' Written only by CheckedActivation and read by BtnActivate_Click to pick the
  ''' LicenseAuthorization mode.
  ''' </summary>
  Dim SelectedActivity As MLicenseCheck.ActivityModes = MLicenseCheck.ActivityModes.Activation
  ''' <summary>
  ''' A "~"-separated list of "|"-separated entries filled by FetchLicenseInfo; GetVersionCount and
  ''' GetAvailableVersionForBorrowing parse it.
  ''' </summary>
  Dim LicenseVersionsDetails As String = String.Empty
  Dim ActivationUtilityInst As FlexNet.ActivationUtility
  ''' <summary>
  ''' Bounds both the date picker range set in Load and the checks in BtnBorrow_Click and
  ''' DateTimePickerBorrow_ValueChanged.
  ''' </summary>
  Const MaxBorrowPeriod As Integer = 30
#End Region
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    System.Windows.Forms.Application.EnableVisualStyles()
    ' Runs after InitializeComponent so that the controls it localizes already exist.
    resManager.UpdateFromResourceFile(Me.Controls, Me.Text)

  End Sub

  Private Sub FLicenseSettings_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    ' Runs on every close, Cancel included, so oUtility changes made earlier by SetLicenseOptions
    ' or Apply are kept either way.
    My.Settings.Save()
  End Sub

  Private Sub FormLicenseSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.Width = MLicenseCheck.ChangeDimValueAccordingToDPI(625, Me)
    Me.Height = MLicenseCheck.ChangeDimValueAccordingToDPI(460, Me)
    oLicenseCheck.UseSharedJob = False
    ' Runs before any code below reads oLicenseCheck.JobHandle, which the FlexNet.Feature calls
    ' depend on.
    oLicenseCheck.ClassInitialize()

    ActivationUtilityInst = New FlexNet.ActivationUtility

    If Not MLicenseCheck.oUtility.LockIsStandAlone Then
      TextBoxServerIPAddress.Text = MLicenseCheck.oUtility.LockComputerName.Trim()
      TextBoxServerIPAddress.Tag = TextBoxServerIPAddress.Text
      ' A stored port of "0" is shown as an empty box, so Apply or OK will insist that a port is
      ' entered.
      If Not MLicenseCheck.oUtility.LockServerPort.Trim = "0" Then TextBoxServerPort.Text = MLicenseCheck.oUtility.LockServerPort.Trim Else TextBoxServerPort.Text = String.Empty
      TextBoxServerPort.Tag = TextBoxServerPort.Text
      ' The server string is "port@host", for example "27000@host01" when the boxes hold 27000 and
      ' host01.
      ActivationUtilityInst.ActivationServer = TextBoxServerPort.Text & "@" & TextBoxServerIPAddress.Text
      ActivationUtilityInst.CommunicationType = FlexNet.CommunicationTypes.licenseServer
      RadioButtonNetwork.Checked = True
      ' The borrowed grid is filled first because PopulateAvailableGrid only queries the server
      ' while that grid is empty.
      PopulateBorrowedProduct()
      PopulateAvailableGrid()
    Else
      ActivationUtilityInst.CommunicationType = FlexNet.CommunicationTypes.none
      RadioButtonStandAlone.Checked = True
    End If

    ' Limits the picker to today through today plus 30 days.
    DateTimePickerBorrow.MinDate = Date.Today
    DateTimePickerBorrow.MaxDate = Date.Today.AddDays(MaxBorrowPeriod)
    CheckedActivation()
    SetApplyButton()
    ' In standalone mode neither grid is filled here, so both counts stay 0 and this test cannot
    ' enable Borrow.
    If TotalLicense > LicenseUsed Then BtnBorrow.Enabled = True
  End Sub

  Private Sub RadioButtonStandAlone_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonStandAlone.CheckedChanged
    SetLicenseOptions()
  End Sub

  Private Sub RadioButtonNetwork_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonNetwork.CheckedChanged
    SetLicenseOptions()
  End Sub

  ''' <summary>
  ''' Runs on CheckedChanged of either radio button, so it runs twice per toggle, once for the
  ''' button leaving and once for the one entering.
  ''' </summary>
  Public Sub SetLicenseOptions()
    If RadioButtonStandAlone.Checked Then
      LabelServerIPAddress.Enabled = False
      TextBoxServerIPAddress.Enabled = False
      LabelServerPort.Enabled = False
      TextBoxServerPort.Enabled = False
      BtnActivate.Enabled = True
      BtnApply.Enabled = False
      FlexNet.Feature.SetAttrForLicenseType(oLicenseCheck.JobHandle, False, False, ActivationUtilityInst)
      ' Only the standalone branch writes the lock mode; the network mode is stored only by Apply
      ' or OK.
      MLicenseCheck.oUtility.LockIsStandAlone = True
      ' The storage and borrow pages swap places, so the tab control always holds the settings
      ' page plus exactly one mode page at index 1.
      If Not TabLicenseOption.TabPages.Contains(TabPageLicenseStorage) Then
        TabLicenseOption.TabPages.Add(TabPageLicenseStorage)
      End If

      If TabLicenseOption.TabPages.Contains(TabPageBorrow) Then
        TabLicenseOption.TabPages.Remove(TabPageBorrow)
      End If
      TabLicenseOption.Refresh()
      CheckedActivation()
      PopulateTS()
    Else
      LabelServerIPAddress.Enabled = True
      TextBoxServerIPAddress.Enabled = True
      LabelServerPort.Enabled = True
      TextBoxServerPort.Enabled = True
      BtnActivate.Enabled = False
      FlexNet.Feature.SetAttrForLicenseType(oLicenseCheck.JobHandle, True, False, ActivationUtilityInst)

      If Not TabLicenseOption.TabPages.Contains(TabPageBorrow) Then
        TabLicenseOption.TabPages.Add(TabPageBorrow)
      End If
      If TabLicenseOption.TabPages.Contains(TabPageLicenseStorage) Then
        TabLicenseOption.TabPages.Remove(TabPageLicenseStorage)
      End If
      TabLicenseOption.Refresh()
    End If

  End Sub

  ''' <summary>
  ''' The checks run in priority order: trial first, then a newer-version license, then repair
  ''' (IsRepairNeeded = -1), then activated (Transfer) or not (Activate).
  ''' </summary>
  Private Sub CheckedActivation()
    If ActivationUtilityInst.IsTrialLicense() Then
      BtnActivate.Text = resManager.GetString("ActivateAction")
      SelectedActivity = MLicenseCheck.ActivityModes.Activation
    ElseIf ActivationUtilityInst.IsNewerVersionSALicense() Then
      BtnActivate.Text = resManager.GetString("ActivateAction")
      ' This branch leaves SelectedActivity at its previous value and only disables the button.
      BtnActivate.Enabled = False
    Else
      Select Case ActivationUtilityInst.IsRepairNeeded
        Case -1
          BtnActivate.Text = resManager.GetString("ReActivate")
          SelectedActivity = MLicenseCheck.ActivityModes.Repair
        Case Else
          If ActivationUtilityInst.IsProductActivated() Then
            BtnActivate.Text = resManager.GetString("Transfer")
            SelectedActivity = MLicenseCheck.ActivityModes.RReturn
          Else
            BtnActivate.Text = resManager.GetString("ActivateAction")
            SelectedActivity = MLicenseCheck.ActivityModes.Activation
          End If
      End Select
    End If
  End Sub

  Private Sub PopulateBorrowedProduct()

    If Not TextBoxServerIPAddress.Text = String.Empty And Not TextBoxServerPort.Text = String.Empty Then
      Dim VersionDate As String = String.Empty
      Dim BorrowedVersion As String
      DGVBorrowedLicense.Rows.Clear()
      If ActivationUtilityInst.GetBorrowedProduct(BorrowedFULID, VersionDate, BorrowedVersion) Then
        PopulateReturnGridView(VersionDate, BorrowedVersion)
      End If
    End If

  End Sub

  Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
    Me.Close()
  End Sub

  Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
    If RadioButtonStandAlone.Checked Then
      MLicenseCheck.oUtility.LockIsStandAlone = True
    Else
      Dim sComputerNameOrIP As String = TextBoxServerIPAddress.Text
      Dim sPort As String

      If sComputerNameOrIP = "" Then
        MsgBox(resManager.GetString("EnterServerName"), , Me.Text)
        TextBoxServerIPAddress.Focus()
        Exit Sub
      End If

      sPort = TextBoxServerPort.Text.Trim
      If sPort = "" Then
        MsgBox(resManager.GetString("EnterValidPortNumberEG8085"), , Me.Text)
        TextBoxServerPort.Focus()
        Exit Sub
      End If
      If Not IsNumeric(sPort) Then
        MsgBox(resManager.GetString("EnterValidPortNumberEG8085"), , Me.Text)
        TextBoxServerPort.Focus()
        Exit Sub
      End If
      MLicenseCheck.oUtility.LockIsStandAlone = False
      MLicenseCheck.oUtility.LockComputerName = TextBoxServerIPAddress.Text.Trim()
      MLicenseCheck.oUtility.LockServerPort = sPort
    End If
    Me.Close()
  End Sub

  Private Sub BtnActivate_Click(sender As Object, e As EventArgs) Handles BtnActivate.Click
    Select Case SelectedActivity
      Case MLicenseCheck.ActivityModes.Activation
        LicenseAuthorization.SetResourceManager(resManager)
        Dim LicenseAuthorizationInstance As New LicenseAuthorization(MLicenseCheck.ActivityModes.Activation, True)
        LicenseAuthorizationInstance.ShowDialog()
        LicenseAuthorizationInstance = Nothing
      Case MLicenseCheck.ActivityModes.Repair
        LicenseAuthorization.SetResourceManager(resManager)
        Dim LicenseAuthorizationInstance As New LicenseAuthorization(MLicenseCheck.ActivityModes.Repair, True)
        LicenseAuthorizationInstance.ShowDialog()
        LicenseAuthorizationInstance = Nothing
      Case MLicenseCheck.ActivityModes.RReturn
        LicenseAuthorization.SetResourceManager(resManager)
        Dim LicenseAuthorizationInstance As New LicenseAuthorization(MLicenseCheck.ActivityModes.RReturn, True)
        LicenseAuthorizationInstance.ShowDialog()
        LicenseAuthorizationInstance = Nothing
    End Select
    ' Re-evaluated after the modal dialog closes, because activation, repair or transfer changes
    ' what the button should offer next.
    CheckedActivation()
  End Sub

  Private Sub BtnRefreshTS_Click(sender As Object, e As EventArgs) Handles BtnRefreshTS.Click
    PopulateTS()
  End Sub

  Private Sub PopulateTS()
    Try
      Dim LicenseDetails As String = ActivationUtilityInst.TrustedStorageContents
      ' The stored contents are read one field per line, in the order type, status, product id,
      ' version, expiry date and license key.
      Dim ValueArray() As String = LicenseDetails.Split(Environment.NewLine)
      If Not LicenseDetails = "" Then
        If ValueArray(0).Trim.ToUpper = resManager.GetString("TrialMsg").ToUpper Then
          TxtLineType.Text = resManager.GetString("Standalone")
        Else
          TxtLineType.Text = ValueArray(0)
        End If
        TxtLicenseStatus.Text = ValueArray(1)
        TxtProductName.Text = MLicenseCheck.GetProductDisplayName(ValueArray(2).ToString)
        TxtProductVersion.Text = ValueArray(3)
        TxtExpireDate.Text = ValueArray(4)
        TxtLicenseKey.Text = ValueArray(5)
      Else
        TxtLineType.Text = String.Empty
        TxtLicenseStatus.Text = String.Empty
        TxtProductName.Text = String.Empty
        TxtProductVersion.Text = String.Empty
        TxtExpireDate.Text = String.Empty
        TxtLicenseKey.Text = String.Empty
      End If

    Catch ex As Exception

    End Try
  End Sub

  Private Sub TabLicenseOption_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabLicenseOption.SelectedIndexChanged
    ' Index 1 is always the mode-specific page (storage or borrow) because SetLicenseOptions keeps
    ' only one of them, so the check is read against the radio state.
    If TabLicenseOption.SelectedIndex = 1 Then
      If RadioButtonNetwork.Checked Then
        ActivationUtilityInst.CommunicationType = FlexNet.CommunicationTypes.licenseServer
        ActivationUtilityInst.ActivationServer = TextBoxServerPort.Text & "@" & TextBoxServerIPAddress.Text
        PopulateBorrowedProduct()
        PopulateAvailableGrid()
      Else
        ActivationUtilityInst.CommunicationType = FlexNet.CommunicationTypes.none
        PopulateTS()
      End If
    End If
  End Sub

  Private Sub BtnApply_Click(sender As Object, e As EventArgs) Handles BtnApply.Click
    Dim ExitSub As Boolean = False
    ' Applies the same server and port validation as ButtonOK_Click, but also pushes the server to
    ' the activation utility and refreshes both grids.
    If TextBoxServerIPAddress.Text = "" Then
      MsgBox(resManager.GetString("EnterServerName"), , Me.Text)
      TextBoxServerIPAddress.Focus()
      ExitSub = True
    End If
    If Not ExitSub Then
      Dim sPort As String = TextBoxServerPort.Text.Trim
      If sPort = "" Then
        MsgBox(resManager.GetString("EnterValidPortNumberEG8085"), , Me.Text)
        TextBoxServerPort.Focus()
        ExitSub = True
      End If
      If Not ExitSub Then
        If Not IsNumeric(sPort) Then
          MsgBox(resManager.GetString("EnterValidPortNumberEG8085"), , Me.Text)
          TextBoxServerPort.Focus()
          ExitSub = True
        End If
      End If
    End If
    If ExitSub Then Exit Sub
    ActivationUtilityInst.ActivationServer = TextBoxServerPort.Text.Trim & "@" & TextBoxServerIPAddress.Text.Trim
    ActivationUtilityInst.CommunicationType = FlexNet.CommunicationTypes.licenseServer
    MLicenseCheck.oUtility.LockIsStandAlone = False
    MLicenseCheck.oUtility.LockComputerName = TextBoxServerIPAddress.Text.Trim()
    MLicenseCheck.oUtility.LockServerPort = TextBoxServerPort.Text.Trim
    ' The Tags record the applied values so that SetApplyButton treats the boxes as unchanged from
    ' now on.
    TextBoxServerPort.Tag = TextBoxServerPort.Text
    TextBoxServerIPAddress.Tag = TextBoxServerIPAddress.Text
    FlexNet.Feature.SetAttribute(oLicenseCheck.JobHandle, ActivationUtilityInst.ActivationServer)
    PopulateAvailableGrid()
    PopulateBorrowedProduct()
    ' Apply stays enabled when the server returned no license row, so the user can retry without
    ' editing either box.
    If DGVAvailableLicense.RowCount > 0 Then BtnApply.Enabled = False
  End Sub

  ''' <summary>
  ''' Populate available grid
  ''' </summary>
  Private Sub PopulateAvailableGrid()
    DGVAvailableLicense.Rows.Clear()
    ' While a borrowed row exists the grid is left empty; callers must therefore refresh the
    ' borrowed grid before this one for the result to be current.
    If DGVBorrowedLicense.RowCount = 0 Then
      Dim PropertyValue As String = String.Empty
      Dim LicenseFeatureName As String = My.Resources.ProductID
      Dim ProductVersion As String = My.Resources.ProductLicenseVersion.Trim
      If FlexNet.Feature.FetchLicenseInfo(oLicenseCheck.JobHandle, LicenseFeatureName, ProductVersion, LicenseUsed, TotalLicense, LicenseVersionsDetails) Then
        DGVAvailableLicense.Rows.Add()
        ' With several licensed versions only the product name is shown; with one, the version is
        ' appended directly to the name.
        If GetVersionCount() > 1 Then
          DGVAvailableLicense.Rows(0).Cells(0).Value = MLicenseCheck.GetProductDisplayName(LicenseFeatureName)
        Else
          DGVAvailableLicense.Rows(0).Cells(0).Value = MLicenseCheck.GetProductDisplayName(LicenseFeatureName) & ProductVersion
        End If
        DGVAvailableLicense.Rows(0).Cells(1).Value = TotalLicense
        DGVAvailableLicense.Rows(0).Cells(2).Value = LicenseUsed
      End If
    End If
  End Sub

  ''' <summary>
  ''' Button: Borrow licence
  ''' </summary>
  Private Sub BtnBorrow_Click(sender As Object, e As EventArgs) Handles BtnBorrow.Click
    ' Only a permanent network license can be borrowed, so a trial license on the server stops
    ' here with an information message.
    If Not oLicenseCheck.isPermanentNetworkLicense Then
      MsgBox(resManager.GetString("TrialLicenseIsActivatedOnTheServerYouCannotBorrowATrialLicense"), vbInformation, Me.Text)
      Me.Cursor = Cursors.Default
      Exit Sub
    End If

    Me.Cursor = Cursors.WaitCursor
    Dim VersionDate As Date = DateTimePickerBorrow.Value
    If VersionDate < Now.Date Then
      MsgBox(resManager.GetString("YouMustSelectAFutureDate"), MsgBoxStyle.Information, Me.Text)
      Me.Cursor = Cursors.Default
      Exit Sub
    End If
    ' Days truncates the difference, so any time on the 30th day counts as 30 and passes.
    If (VersionDate - Now.Date).Days > MaxBorrowPeriod Then
      MsgBox(resManager.GetString("MaximumBorrowPeriod") & MaxBorrowPeriod & " " & resManager.GetString("DaysExceeded"), MsgBoxStyle.Information, Me.Text)
      Me.Cursor = Cursors.Default
      Exit Sub
    End If
    Dim ErrorMessage As String = String.Empty
    ' Falls back to the product's own license version when the server lists no version with free
    ' seats.
    Dim LicenseVersion As String = GetAvailableVersionForBorrowing()
    If LicenseVersion <> My.Resources.ProductLicenseVersion Then
      If MsgBox("JalnoVik CAD" & My.Resources.ProductLicenseVersion & " " & resManager.GetString("LicenseIsNotAvailable") & vbCrLf & resManager.GetString("AreYouSureYouWantToBorrowJalnoVikCAD") & LicenseVersion & " " & resManager.GetString("LicenseMsg"), vbOKCancel, Me.Text) = MsgBoxResult.Cancel Then
        Me.Cursor = Cursors.Default
        Exit Sub
      End If
    End If
    ' The time of day is dropped before borrowing, so only the chosen date is sent.
    If ActivationUtilityInst.BorrowLicense(VersionDate.Date, LicenseVersion, ErrorMessage) Then
      PopulateAvailableGrid()
      Dim BorrowedDate As String = String.Empty, BorrowedVersion As String = String.Empty
      ' The available grid is refreshed before the borrowed row is added, so it still shows the
      ' server counts after the borrow.
      If ActivationUtilityInst.GetBorrowedProduct(BorrowedFULID, BorrowedDate, BorrowedVersion) Then
        PopulateReturnGridView(BorrowedDate, BorrowedVersion)
      End If
      BtnBorrow.Enabled = False
    Else
      MsgBox(resManager.GetString("Errors") & Environment.NewLine & ErrorMessage, MsgBoxStyle.Critical, Me.Text)
    End If
    Me.Cursor = Cursors.Default
  End Sub


  Private Sub BtnReturn_Click(sender As Object, e As EventArgs) Handles BtnReturn.Click
    Me.Cursor = Cursors.WaitCursor
    BtnReturn.Enabled = True
    If Not BorrowedFULID = "" Then
      Dim ErrorMessage As String = String.Empty
      ' On success the server controls locked by PopulateReturnGridView are unlocked, and the
      ' available grid can refill because the borrowed grid is now empty.
      If ActivationUtilityInst.ReturnBorrowLicense(BorrowedFULID, ErrorMessage) Then
        BtnReturn.Enabled = False
        DGVBorrowedLicense.Rows.Clear()
        RadioButtonStandAlone.Enabled = True
        TextBoxServerIPAddress.Enabled = True
        TextBoxServerPort.Enabled = True
        PopulateAvailableGrid()
      Else
        If Not ErrorMessage = String.Empty Then
          MsgBox(resManager.GetString("Error") & " " & ErrorMessage, MsgBoxStyle.Critical, Me.Text)
        Else
          MsgBox(resManager.GetString("ErrorOccurredWhileReturningTheLicense"), MsgBoxStyle.Critical, Me.Text)
        End If
      End If
    End If
    Me.Cursor = Cursors.Default
  End Sub
  ''' <summary>
  ''' An empty date means nothing is borrowed: the grid stays empty and Return stays disabled.
  ''' </summary>
  Private Sub PopulateReturnGridView(ByVal BorrowedDate As String, BorrowedVersion As String)
    DGVBorrowedLicense.Rows.Clear()
    BtnReturn.Enabled = False
    If Not BorrowedDate = String.Empty Then
      BtnReturn.Enabled = True
      DGVBorrowedLicense.Rows.Add()
      DGVBorrowedLicense.Rows(0).Cells(0).Value = MLicenseCheck.GetProductDisplayName(My.Resources.ProductID) & " " & BorrowedVersion
      DGVBorrowedLicense.Rows(0).Cells(1).Value = BorrowedDate
    End If
    ' While a borrow is outstanding the user cannot switch to standalone or change the server.
    If DGVBorrowedLicense.RowCount > 0 Then
      RadioButtonStandAlone.Enabled = False
      TextBoxServerIPAddress.Enabled = False
      TextBoxServerPort.Enabled = False
    End If
  End Sub

  Private Sub DateTimePickerBorrow_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePickerBorrow.ValueChanged
    ' Rechecks the range whenever the date changes; an existing borrowed row always leaves Borrow
    ' disabled, whatever the counts are.
    If (DateTimePickerBorrow.Value - Now.Date).Days > MaxBorrowPeriod Then
      MsgBox(resManager.GetString("MaximumBorrowPeriod") & MaxBorrowPeriod & " " & resManager.GetString("DaysExceeded"), MsgBoxStyle.Information, Me.Text)
      BtnBorrow.Enabled = False
    ElseIf TotalLicense > LicenseUsed Then
      BtnBorrow.Enabled = True
    ElseIf TotalLicense = LicenseUsed Then
      BtnBorrow.Enabled = False
    End If
    If DGVBorrowedLicense.RowCount > 0 Then BtnBorrow.Enabled = False
    Me.Cursor = Cursors.Default
  End Sub

  Private Sub BtnBorrowRefresh_Click(sender As Object, e As EventArgs) Handles BtnBorrowRefresh.Click
    PopulateAvailableGrid()
    PopulateBorrowedProduct()
  End Sub

  Private Sub TextBoxServerIPAddress_TextChanged(sender As Object, e As EventArgs) Handles TextBoxServerIPAddress.TextChanged
    SetApplyButton()
  End Sub

  Private Sub SetApplyButton()
    ' Tag holds the last applied value, and a Nothing Tag compares equal to an empty box in VB, so
    ' a new form in standalone mode starts with Apply disabled.
    If Not TextBoxServerIPAddress.Text = TextBoxServerIPAddress.Tag Then
      BtnApply.Enabled = True
    ElseIf Not TextBoxServerPort.Text = TextBoxServerPort.Tag Then
      BtnApply.Enabled = True
    Else
      BtnApply.Enabled = False
    End If
  End Sub

  Private Sub TextBoxServerPort_TextChanged(sender As Object, e As EventArgs) Handles TextBoxServerPort.TextChanged
    SetApplyButton()
  End Sub

  ''' <summary>
  ''' Counts the "~" entries and drops a trailing one with fewer than three fields; for example
  ''' "2019|5|3~2020|2|2~" splits into three parts, the last one is empty, so the result is 2.
  ''' </summary>
  Private Function GetVersionCount() As String
    If Not LicenseVersionsDetails Is String.Empty Then
      Dim ValueArray() As String = LicenseVersionsDetails.Split("~")
      Dim ValueArray2() As String = ValueArray(ValueArray.Length - 1).Split("|")
      If ValueArray2.Length < 3 Then Return CStr(ValueArray.Length - 1)
      Return CStr(ValueArray.Length)
    Else
      Return 1
    End If
  End Function

  ''' <summary>
  ''' Keeps the entries whose second field is greater than their third and returns the one whose
  ''' version sorts first as text; with "2019|5|3~2020|2|2~" only "2019" qualifies (5 &gt; 3), so
  ''' the result is "2019".
  ''' </summary>
  Private Function GetAvailableVersionForBorrowing() As String
    Dim VersionForBorrowing As String = My.Resources.ProductLicenseVersion
    Dim FirstTime As Boolean = True
    If Not LicenseVersionsDetails Is String.Empty Then
      Dim ValueArray() As String = LicenseVersionsDetails.Split("~")
      For ArrPos As Integer = 0 To ValueArray.Length - 1
        If Not ValueArray(ArrPos) Is String.Empty Then
          Dim ValueArray2() As String = ValueArray(ArrPos).Split("|")
          If ValueArray2.Length < 3 Then Continue For
          ' An entry with a non-numeric count makes CInt throw here, and nothing in this method
          ' catches it.
          If CInt(ValueArray2(1)) > CInt(ValueArray2(2)) Then
            If FirstTime Then
              VersionForBorrowing = ValueArray2(0)
              FirstTime = False
            Else
              If VersionForBorrowing > ValueArray2(0) Then VersionForBorrowing = ValueArray2(0)
            End If
          End If
        End If
      Next
    End If
    Return VersionForBorrowing
  End Function

  Private Sub FLicenseSettings_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    HyDrawCAD2020_Utility.CUtility.GetFormLocationAsPerScreen(Me)
  End Sub
End Class
