Imports CalreLia.FlexNet
Imports VestLocalization
Imports HyDrawCAD2020_Utility
Imports System.IO
Imports CalreLia.MLicenseCheck
Imports System.Text
Imports System.Math
Imports HyDrawControls
''' <summary>
''' Wizard-style dialog built from five docked panels: FrameAuthorize, FrameSubmitAuthorize,
''' FrameSerialNo, FrameSendMail and FrameFinish. Each step hides and disables the others and shows
''' one, so each handler that moves between pages sets all five flags it needs. FileMode decides
''' which request GenerateRequest builds. ActivationUtilityInst does the request, response and
''' borrow work, while oLicenseCheck holds the job handle for the network checkout. The shared
''' resManager must be set through SetResourceManager before an instance is constructed, because the
''' constructor and Load both read it.
''' </summary>
Public Class LicenseAuthorization
    Const MaxLocSels As Short = 10

    Public DaysLeft As Short
    Public ErrorMessage As String
    Dim LockSelTextChanging As Boolean
    Public IsRunHyDraw As Boolean
    ''' <summary>
    ''' Starts as the activity passed to the constructor, and Load may replace it. A valid permanent
    ''' license gives RReturn, a broken permanent one gives Repair, and any trial gives Activation.
    ''' Subscription keeps the passed value, so a Renew request survives.
    ''' </summary>
    Private FileMode As ActivityModes = ActivityModes.Activation
    ''' <summary>
    ''' Filled, together with IsTrusted and FulFillmentID, by GetLicenseType in the constructor. It
    ''' stays None when no recognised fulfilment type is found.
    ''' </summary>
    Private licType As LicenseType = LicenseType.None
    ''' <summary>
    ''' Set by GetLicenseType from the fulfilment record. A "_TRIAL" suffix or substring separates
    ''' trial and term records from permanent ones, and GetSubscrptionDate parses its last
    ''' underscore-separated segment.
    ''' </summary>
    Dim FulFillmentID As String = ""
    ''' <summary>
    ''' Defaults to Valid and is lowered to Broken or Expired by GetLicenseType. Load and
    ''' HasValidPermanentLicense branch on it.
    ''' </summary>
    Private IsTrusted As LicenseStatus = LicenseStatus.Valid
    Dim mIsLicenseChecked As Boolean = False
    ''' <summary>
    ''' Created in the constructor before GetLicenseType, which needs it, and disposed in
    ''' FormClosed. Every request, response, vendor-dictionary and borrow call on this form goes
    ''' through this one instance.
    ''' </summary>
    Dim ActivationUtilityInst As ActivationUtility
    ''' <summary>
    ''' Shared across instances and read in the constructor, so SetResourceManager has to run first
    ''' or UpdateFromResourceFile is called on Nothing.
    ''' </summary>
    Shared resManager As ResManager
    ''' <summary>
    ''' Created lazily in BtnNextFrameServer_Click when the user leaves the first page through an
    ''' authorize option. BtnApply_Click and LicenseBorrow read its JobHandle and
    ''' isPermanentNetworkLicense, so they depend on that step having run. CommandNextSerialNo_Click
    ''' uninitializes it and clears it.
    ''' </summary>
    Dim oLicenseCheck As CLicenseCheck
    ''' <summary>
    ''' Held as three five-character groups joined by dashes, 17 characters in all. In return mode,
    ''' Load slices it at offsets 1, 7 and 13, so at that point it must carry one leading character
    ''' and separators at offsets 6 and 12, at least 18 characters.
    ''' </summary>
    Public LicenseKey As String = String.Empty
    ''' <summary>
    ''' Set only by a successful checkout in BtnApply_Click and cleared by a failed one.
    ''' CommandCloseSerialNo_Click turns it into DialogResult OK.
    ''' </summary>
    Dim IsApply As Boolean = False

    ''' <summary>
    ''' Must be called before the first LicenseAuthorization is constructed, because the same
    ''' manager serves every instance.
    ''' </summary>
    Public Shared Sub SetResourceManager(ByVal oResourceManager As ResManager)
        resManager = oResourceManager
    End Sub

    ''' <summary>
    ''' form closed
    ''' </summary>
    Private Sub LicenseAuthorization_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Exceptions from Dispose are swallowed, so closing the form cannot fail here, even when
        ' the utility never finished initialising.
        Try
            ActivationUtilityInst.Dispose()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Order matters here. InitializeComponent creates the controls, and ActivationUtilityInst is
    ''' created before GetLicenseType, which needs it. The resource update runs last, over the
    ''' finished control tree. IsLicenseChecked is only stored.
    ''' </summary>
    Public Sub New(ByVal activity As ActivityModes, ByVal IsLicenseChecked As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        FileMode = activity
        mIsLicenseChecked = IsLicenseChecked
        ' Replaces the designer's client size, which lays every panel side by side, with a base of
        ' 520 by 340 passed through ChangeDimValueAccordingToDPI. Load then docks the panels to
        ' fill this smaller area.
        Width = ChangeDimValueAccordingToDPI(520, Me)
        Height = ChangeDimValueAccordingToDPI(340, Me)
        'Add any initialization after the InitializeComponent() call.
        Application.EnableVisualStyles()
        ActivationUtilityInst = New ActivationUtility
        FulFillmentID = String.Empty
        ' Fills licType and IsTrusted by reference and sets FulFillmentID as a side effect. With
        ' no license record at all, it may run a local trial activation.
        GetLicenseType(licType, IsTrusted)
        resManager.UpdateFromResourceFile(Controls, Text)

    End Sub

    ''' <summary>
    ''' check licence permanent or not
    ''' </summary>
    Friend ReadOnly Property HasValidPermanentLicense() As Boolean
        Get
            ' Resolves in steps. A permanent license with Valid status is True. A fulfilment ID
            ' ending in "_TRIAL" is False. Otherwise a Valid status compares the date parsed from
            ' the ID with now: 10 days ahead gives TotalDays 10 and True, while 3 days ahead or 5
            ' days past gives 3 or -5 and False. When the parsed date is today, no branch returns,
            ' so the property yields the Boolean default, False. Broken or Expired status gives
            ' False.
            If (licType = LicenseType.Permanent And IsTrusted = LicenseStatus.Valid) Then
                Return True
            Else
                If FulFillmentID.ToUpper.EndsWith("_TRIAL") Then

                    Return False
                Else
                    If IsTrusted = LicenseStatus.Valid Then

                        ' An empty FulFillmentID makes GetSubscrptionDate return Nothing, which
                        ' becomes the minimum Date, so TotalDays is hugely negative and the result
                        ' is False.
                        Dim SubscriptionDate As Date = GetSubscrptionDate(FulFillmentID)

                        If DateDiff(DateInterval.Day, SubscriptionDate, Now) <> 0 Then
                            Dim TotalDays As Long = DateDiff(DateInterval.Day, Now, SubscriptionDate)
                            If TotalDays < 7 Then
                                Return False
                            Else
                                Return True
                            End If
                        Else
                        End If

                    Else

                        Return False
                    End If
                End If

            End If
        End Get
    End Property
    ''' <summary>
    ''' this function is Used to find out the Subscription date from the permanent FullFilmentID.
    ''' </summary>
    ''' <param name="FulFillmentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSubscrptionDate(ByVal FulFillmentID As String) As Date

        ' Takes the text after the last underscore. For "X_Y_Z" the first split gives Z, and the
        ' second split finds no underscore in "Z" and returns it unchanged. That string is
        ' converted to Date by an implicit conversion on assignment, so a segment that is not a
        ' date throws InvalidCastException to the caller. An ID made only of spaces returns
        ' Nothing, the Date default.
        If FulFillmentID.Trim <> "" Then
            Dim SplitedFulFillmentID = FulFillmentID.Split("_"c)

            Dim PermanentDatedspit = SplitedFulFillmentID(SplitedFulFillmentID.Length - 1)
            Dim PermanentDate = PermanentDatedspit.Split("_"c)
            GetSubscrptionDate = PermanentDate(0)

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Registers the status callback, docks every panel, and relabels the first page from licType
    ''' and IsTrusted, which may also change FileMode. It then picks the default radio from the
    ''' stored standalone flag, and finally shows the page that FileMode calls for.
    ''' </summary>
    Private Sub LicenseAuthorization_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ActivationUtilityInst.SetStatusCallback(AddressOf MStatusCallback)
        ' The designer places the panels at separate offsets. Docking them all to Fill stacks them
        ' in the same client area, so only the Visible and Enabled flags decide which page the
        ' user sees.
        FrameAuthorize.Dock = DockStyle.Fill
        FrameSubmitAuthorize.Dock = DockStyle.Fill
        FrameSerialNo.Dock = DockStyle.Fill
        FrameSendMail.Dock = DockStyle.Fill
        FrameFinish.Dock = DockStyle.Fill
        RunHyDraw.Text = resManager.GetString("TryHydrawCAD2020") 'HyDraw CAD 2020 Desktop-
        AuthorizeHyDraw.Text = resManager.GetString("AuthorizeHydrawCAD") 'Authorize HyDraw CAD 2020 Desktop

        AuthorizeNewtowkHyDraw.Visible = True
        LabelNetwork.Visible = True

        ' Each license type sets the first-page texts. An expired or broken trial or term license
        ' disables RunHyDraw, so the user can only authorize or use the network option.
        Select Case licType
            Case LicenseType.Permanent
                MsgBox("Permanent")
                RunHyDraw.Enabled = False
                ' A valid permanent license switches to transfer (RReturn) and skips the first
                ' page below. A broken one switches to Repair. An Expired permanent status leaves
                ' FileMode as passed in.
                If IsTrusted = LicenseStatus.Valid Then
                    FileMode = ActivityModes.RReturn
                ElseIf IsTrusted = LicenseStatus.Broken Then
                    LblDaysLeft.Text = resManager.GetString("YourLicenseIsBroken") 'Your license is broken.
                    AuthorizeHyDraw.Text = resManager.GetString("ReauthorizeHyDrawCAD") ' Re-authorize HyDraw CAD 2020 Desktop
                    FileMode = ActivityModes.Repair
                End If

            Case LicenseType.Trial
                MsgBox("Trial")
                ' Any trial license forces a new activation request, whatever activity the caller
                ' passed in.
                FileMode = ActivityModes.Activation
                If IsTrusted = LicenseStatus.Expired Then
                    RunHyDraw.Enabled = False
                    LblDaysLeft.Text = resManager.GetString("YourTrialPeriodHasExpired") ' Your trial period has expired.
                ElseIf IsTrusted = LicenseStatus.Broken Then
                    RunHyDraw.Enabled = False
                    LblDaysLeft.Text = resManager.GetString("YourTrialLicenseIsBroken") ' Your trial license is broken.
                    AuthorizeHyDraw.Text = resManager.GetString("AuthorizeHydrawCAD") ' "Authorize HyDraw CAD 2020 Desktop
                ElseIf IsTrusted = LicenseStatus.Valid Then
                    ' Only a valid trial shows the expiry text built from
                    ' ActivationUtilityInst.Expiration.
                    LblDaysLeft.Text = resManager.GetString("Your") & " Trial " & resManager.GetString("LicenseWillExpireOn") & ": " & ActivationUtilityInst.Expiration ' Your Trial license will expire on:
                End If

            ' FileMode is left untouched for term licenses, so a Renew passed by the caller
            ' reaches the Renew branch below.
            Case LicenseType.Subscrption
                MsgBox("Subscrption")
                RunHyDraw.Text = resManager.GetString("ContinueHydrawCAD2020") '   "Continue with HyDraw CAD 2020 Desktop """
                AuthorizeHyDraw.Text = resManager.GetString("RenewHydrawCAD") '          "Renew HyDraw CAD 2020 Desktop")

                If IsTrusted = LicenseStatus.Expired Then
                    RunHyDraw.Enabled = False
                    LblDaysLeft.Text = resManager.GetString("YourTermLicenseHasBeenExpired") ' Your term license has been expired.
                ElseIf IsTrusted = LicenseStatus.Broken Then
                    RunHyDraw.Enabled = False
                    LblDaysLeft.Text = resManager.GetString("YourTermLicenseIsBroken") ' Your term license is broken.
                    AuthorizeHyDraw.Text = resManager.GetString("AuthorizeHydrawCAD") ' "Authorize HyDraw CAD 2020 Desktop
                ElseIf IsTrusted = LicenseStatus.Valid Then
                    LblDaysLeft.Text = resManager.GetString("Your") & " Term " & resManager.GetString("LicenseWillExpireOn") & ": " & ActivationUtilityInst.Expiration
                End If

        End Select

        ' The saved standalone flag overrides the designer's default selection. Standalone checks
        ' AuthorizeHyDraw, and anything else checks the network option, which also fires its
        ' CheckedChanged handler.
        Dim isStandAlone As Boolean = oUtility.LockIsStandAlone

        If isStandAlone Then
            AuthorizeHyDraw.Checked = True
        Else
            AuthorizeNewtowkHyDraw.Checked = True
        End If
        ' Transfer mode opens directly on the activation-methods page. RadSubmit is relabelled and
        ' the key boxes are filled below.
        If FileMode = ActivityModes.RReturn Then
            MsgBox("Return")
            FrameAuthorize.Visible = False
            FrameAuthorize.Enabled = False
            FrameSubmitAuthorize.Visible = True
            FrameSubmitAuthorize.Enabled = True
            FrameSerialNo.Visible = False
            FrameSerialNo.Enabled = False
            FrameSendMail.Visible = False
            FrameSendMail.Enabled = False
            FrameFinish.Visible = False
            FrameFinish.Enabled = False
        ElseIf FileMode = ActivityModes.Renew Then
            MsgBox("Renew")
            Dim oVendorDict = New Dictionary(Of String, String)
            ActivationUtilityInst.GetVendorDictionary(oVendorDict, True)
            PopulateUserDetails(oVendorDict, True)

            FrameAuthorize.Visible = False
            FrameAuthorize.Enabled = False
            FrameSerialNo.Visible = False
            FrameSerialNo.Enabled = False
            FrameSubmitAuthorize.Visible = True
            FrameSubmitAuthorize.Enabled = True
            FrameSendMail.Visible = False
            FrameSendMail.Enabled = False
            FrameFinish.Visible = False
            FrameFinish.Enabled = False

            TextSerialNo1.Enabled = False
            TextSerialNo2.Enabled = False
            TextSerialNo3.Enabled = False

            oUtility.LockIsStandAlone = True

            CommandBackSubmitAuthorize.Visible = False
        Else
            ' Every other mode starts on the first page, where the user chooses between trying,
            ' authorizing and the network license.
            MsgBox("New")
            FrameAuthorize.Visible = True
            FrameAuthorize.Enabled = True
            FrameSubmitAuthorize.Visible = False
            FrameSubmitAuthorize.Enabled = False
            FrameSerialNo.Visible = False
            FrameSerialNo.Enabled = False
            FrameSendMail.Visible = False
            FrameSendMail.Enabled = False
            FrameFinish.Visible = False
            FrameFinish.Enabled = False
        End If
        PanelLicenseKey.Enabled = True
        If FileMode = ActivityModes.RReturn Then
            RadSubmit.Text = resManager.GetString("GenerateTransferRequest") '  "Generate transfer request")
            ' Slices three five-character groups at offsets 1, 7 and 13. Setting each box's Text
            ' fires its TextChanged validation. The key panel is then disabled so the transferred
            ' key cannot be edited.
            TextSerialNo1.Text = LicenseKey.ToString.Substring(1, 5)
            TextSerialNo2.Text = LicenseKey.ToString.Substring(7, 5)
            TextSerialNo3.Text = LicenseKey.ToString.Substring(13, 5)
            PanelLicenseKey.Enabled = False
            ' Rebuilt from the boxes in the dash-joined form, for example "12345-A1BCD-AB2C3",
            ' which PopulateVendorDictionary later sends under VendorKey.
            LicenseKey = TextSerialNo1.Text & "-" & TextSerialNo2.Text & "-" & TextSerialNo3.Text
        End If
    End Sub

    ''' <summary>
    ''' Starts from None and Valid, then classifies the local fulfilment record. A trial fulfilment
    ''' is Broken when not fully trusted, or Expired when the product license has expired. It stays
    ''' Trial only if its ID ends in "_TRIAL" and otherwise counts as a term (Subscrption) license.
    ''' A publisher activation is Permanent unless "_TRIAL" appears anywhere in the ID. With no
    ''' record, a local trial activation is attempted. The outer Catch swallows everything, so
    ''' outputs keep whatever was assigned before a failure.
    ''' </summary>
    Private Sub GetLicenseType(ByRef mLicenseType As LicenseType, ByRef status As LicenseStatus)
        mLicenseType = LicenseType.None
        status = LicenseStatus.Valid

        Try
            Dim prodlicplsp As ProductLicenseSpecification = ActivationUtilityInst.GetProductLicenseSpecification(False)
            MLicenseCheck.Log("Before oForm.HasValidPermanentLicense")
            If Not prodlicplsp Is Nothing Then
                Dim oTrustflag As TrustFlags = prodlicplsp.GetTrustFlags()
                Dim oFulfillmentTypes As FulfillmentTypes = prodlicplsp.GetFulfillmentType()
                If (oFulfillmentTypes = FulfillmentTypes.trial) Then
                    mLicenseType = LicenseType.Trial
                    If oTrustflag <> TrustFlags.fullyTrusted Then
                        status = LicenseStatus.Broken
                    Else
                        If (prodlicplsp.IsProductLicenseExpired) Then
                            status = LicenseStatus.Expired
                        End If
                    End If
                    ' The ID is read only after trust and expiry are decided, so the status does
                    ' not depend on the suffix test.
                    FulFillmentID = prodlicplsp.GetFulfillmentId
                    If FulFillmentID.ToUpper.EndsWith("_TRIAL") Then
                        mLicenseType = LicenseType.Trial
                    Else
                        mLicenseType = LicenseType.Subscrption
                    End If
                ElseIf oFulfillmentTypes = FulfillmentTypes.publisherActivation Then

                    FulFillmentID = prodlicplsp.GetFulfillmentId

                    mLicenseType = LicenseType.Permanent
                    If FulFillmentID.ToUpper.Contains("_TRIAL") Then
                        mLicenseType = LicenseType.Subscrption
                    Else
                        mLicenseType = LicenseType.Permanent
                    End If

                    ' Expiry is not checked for publisher activations, only trust, so a permanent
                    ' or term record here is Valid or Broken.
                    If (oTrustflag <> TrustFlags.fullyTrusted) Then
                        status = LicenseStatus.Broken
                    End If
                    Log("Permanent in GetLicenseType " & prodlicplsp.GetFulfillmentId)
                Else
                    ' Any other fulfilment type is reported as a broken license of no type, which
                    ' Load's Select Case does not match.
                    mLicenseType = LicenseType.None
                    status = LicenseStatus.Broken
                End If
            Else
                ' No license record exists, so a local trial activation is attempted. Success
                ' means a fresh valid trial, and ActivateTrialLicException means the trial was
                ' already used and counts as Expired.
                Try
                    ActivationUtilityInst.LocalActivate()
                    mLicenseType = LicenseType.Trial
                    status = LicenseStatus.Valid
                Catch ex As FlexNet.ActivateTrialLicException
                    mLicenseType = LicenseType.Trial
                    status = LicenseStatus.Expired
                End Try


            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Try sets the standalone flag and DialogResult OK, which ends the modal dialog. The authorize
    ''' option opens the activation-methods page in standalone mode. The network option opens the
    ''' server page, limits the borrow picker and prefills the saved server.
    ''' </summary>
    Private Sub BtnNextFrameServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNextFrameServer.Click

        If RunHyDraw.Checked Then
            oUtility.LockIsStandAlone = True
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            CommandBackSubmitAuthorize.Visible = True
            If AuthorizeHyDraw.Checked Then
                CommandNextSerialNo.Enabled = False
                FrameSubmitAuthorize.Visible = False
                FrameSubmitAuthorize.Enabled = False
                FrameSerialNo.Visible = False
                FrameSerialNo.Enabled = False
                FrameSubmitAuthorize.Visible = True
                FrameSubmitAuthorize.Enabled = True
                FrameFinish.Visible = False
                FrameFinish.Enabled = False
                TextSerialNo1.Focus()

                oUtility.LockIsStandAlone = True
                CommandBackSubmitAuthorize.Visible = True
            ElseIf AuthorizeNewtowkHyDraw.Checked Then
                ' Limits the borrow picker to today through today plus 30 days, the same 30-day
                ' limit that LicenseBorrow checks again.
                DateTimePickerBorrow.MinDate = Date.Today
                DateTimePickerBorrow.MaxDate = Date.Today.AddDays(30)

                FrameAuthorize.Visible = False
                FrameAuthorize.Enabled = False
                FrameSerialNo.Visible = True
                FrameSerialNo.Enabled = True
                FrameSendMail.Visible = False
                FrameSendMail.Enabled = False
                FrameFinish.Visible = False
                FrameFinish.Enabled = False

                If FileMode = ActivityModes.RReturn Then

                    RadEnter.Enabled = False
                End If

                ' Assigning these texts fires TextChanged, which can enable CommandNextSerialNo
                ' and sets BtnApply by comparing the text with the Tag. This is why Next is
                ' disabled again two lines below.
                TextBoxServerIPAddress.Text = oUtility.LockComputerName.Trim
                TextBoxServerPort.Text = oUtility.LockServerPort.Trim
                ' Switches to network mode before any server has been applied, so closing the
                ' dialog from here leaves the saved flag non-standalone.
                oUtility.LockIsStandAlone = False
                CommandNextSubmitAuthorize.Focus()
                CommandNextSerialNo.Enabled = False
            End If
            ' Created once and reused when the user goes Back and Next again. It must exist before
            ' BtnApply_Click, which passes its JobHandle to the checkout.
            If oLicenseCheck Is Nothing Then
                oLicenseCheck = New CLicenseCheck
                oLicenseCheck.UseSharedJob = False
                oLicenseCheck.ClassInitialize()
            End If
        End If

    End Sub

    ''' <summary>
    ''' BtnCloseServer close
    ''' </summary>
    Private Sub BtnCloseServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCloseServer.Click
        Close()
    End Sub

    ''' <summary>
    ''' RadSubmit leads to the contact page. For Repair, RReturn and Renew it first reloads the
    ''' stored contact and key details, where isActivation is False only for Repair, and then
    ''' rebuilds LicenseKey from the three boxes. RadEnter processes the chosen authorization file
    ''' and marks the machine standalone.
    ''' </summary>
    Private Sub CommandNextSubmitAuthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandNextSubmitAuthorize.Click
        If RadSubmit.Checked Then
            If Not FileMode = ActivityModes.Activation Then

                Dim isActivation As Boolean = True
                If FileMode = ActivityModes.Repair Then
                    isActivation = False
                End If

                Dim oVendorDict = New Dictionary(Of String, String)
                ActivationUtilityInst.GetVendorDictionary(oVendorDict, isActivation)
                PopulateUserDetails(oVendorDict, isActivation)

            End If
            ' Re-evaluates Next against the possibly refilled key boxes. An empty third box leaves
            ' the button state as it was.
            If Not TextSerialNo3.Text = "" Then
                CommandNextSubmitAuthorize.Enabled = isValidLicenseKey()
            End If
            ' Overwrites the vendor key that PopulateUserDetails just stored with the joined box
            ' contents, so GenerateRequest sends what the boxes show.
            LicenseKey = TextSerialNo1.Text & "-" & TextSerialNo2.Text & "-" & TextSerialNo3.Text
            FrameSubmitAuthorize.Visible = False
            FrameSubmitAuthorize.Enabled = False
            FrameSendMail.Visible = True
            FrameSendMail.Enabled = True
            FrameSerialNo.Visible = False
            FrameSerialNo.Enabled = False
            FrameFinish.Visible = False
            FrameFinish.Enabled = False

            CommandNextSubmitAuthorize.Focus()
            CommandNextSerialNo.Focus()

        ElseIf RadEnter.Checked Then
            ActivateLicense()
            oUtility.LockIsStandAlone = True
        End If
    End Sub

    'Retrieve the vendor details (license key, company name and address) of the customer from the fulfilment record.
    Private Sub PopulateUserDetails(ByVal oVendorDict As Dictionary(Of String, String), ByVal ValidOnly As Boolean)
        ' Each lookup uses the dictionary indexer, which throws KeyNotFoundException on a missing
        ' key. The Catch then stops silently, so fields after the missing key keep their old text
        ' and LicenseKey is not updated. Setting the key boxes fires their TextChanged validation.
        Try

            TextCompanyName.Text = oVendorDict(My.Resources.Key_CompanyName)
            TextName.Text = oVendorDict(My.Resources.Key_UserName)
            TextAddressLine1.Text = oVendorDict(My.Resources.Key_AddressLine1)
            TextAddressLine2.Text = oVendorDict(My.Resources.Key_AddressLine2)
            TextCountry.Text = oVendorDict(My.Resources.Key_Country)
            TextPhoneNumber.Text = oVendorDict(My.Resources.Key_PhoneNumber)
            TextEmailAddress.Text = oVendorDict(My.Resources.Key_EmailAddress)

            Dim licenseKey1 As String = oVendorDict(My.Resources.VendorKey)

            ' `And` evaluates both operands, and VB compares a Nothing string as equal to empty,
            ' so a missing key value just skips the split. A key with fewer than two dashes throws
            ' IndexOutOfRangeException after filling some boxes.
            If Not licenseKey1 Is Nothing And licenseKey1 <> String.Empty Then
                Dim strKeyDetails() As String = licenseKey1.Split("-"c)
                TextSerialNo1.Text = strKeyDetails(0)
                TextSerialNo2.Text = strKeyDetails(1)
                TextSerialNo3.Text = strKeyDetails(2)
            End If
            ' Assigned even when empty, so an empty vendor key clears any earlier LicenseKey.
            LicenseKey = licenseKey1
        Catch ex As Exception

        End Try
    End Sub
    Private Sub CommandCloseSubmitAuthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandCloseSubmitAuthorize.Click
        Close()
    End Sub
    ''' <summary>
    ''' Returns to the first page but keeps oLicenseCheck alive, and the next visit reuses it.
    ''' </summary>
    Private Sub CommandBackSerialNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandBackSerialNo.Click
        FrameAuthorize.Visible = True
        FrameAuthorize.Enabled = True
        FrameSubmitAuthorize.Visible = False
        FrameSubmitAuthorize.Enabled = False
        FrameSendMail.Visible = False
        FrameSendMail.Enabled = False
        FrameFinish.Visible = False
        FrameFinish.Enabled = False
        FrameSerialNo.Visible = False
        FrameSerialNo.Enabled = False
        BtnNextFrameServer.Focus()
    End Sub
    ''' <summary>
    ''' Saves the entered server and port as the shared lock settings in network mode and records
    ''' them in the Tags so SetApplyButton sees them as applied. It then releases the license job
    ''' and closes.
    ''' </summary>
    Private Sub CommandNextSerialNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandNextSerialNo.Click

        oUtility.LockIsStandAlone = False

        oUtility.LockComputerName = TextBoxServerIPAddress.Text.Trim
        oUtility.LockServerPort = TextBoxServerPort.Text.Trim

        TextBoxServerPort.Tag = TextBoxServerPort.Text
        TextBoxServerIPAddress.Tag = TextBoxServerIPAddress.Text


        ' Uninitialize runs before the reference is cleared, because afterwards the job can no
        ' longer be reached.
        oLicenseCheck.ClassUnInitialize()
        oLicenseCheck = Nothing
        Close()
    End Sub
    ''' <summary>
    ''' The designer gives this button DialogResult Cancel, which WinForms applies to the form
    ''' before raising Click. After a successful Apply, this assignment replaces it with OK.
    ''' </summary>
    Private Sub CommandCloseSerialNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandCloseSerialNo.Click
        If IsApply Then
            DialogResult = Windows.Forms.DialogResult.OK
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Reads the response file and completes the activation process
    ''' </summary>
    Private Sub ActivateLicense()
        ' An empty path only shows a message and stays on the page. Otherwise the file is
        ' processed and the finish page always opens, with either a success text that depends on
        ' transfer mode or the error text wrapped in braces, for example "...{bad file}".
        Dim LicenseCodeFileName As String = Trim$(TextLicenseCode.Text)
        If LicenseCodeFileName = "" Then
            MsgBox(resManager.GetString("InvalidFile"), MsgBoxStyle.OkOnly, Text)
        Else
            Dim strmsg As String = String.Empty
            Dim blnResult As Boolean = ProcessResponse(LicenseCodeFileName, strmsg)

            ' Both notices about sending a request and awaiting a reply are hidden, since the
            ' finish page here reports the result of an authorization file.
            LblSupport.Visible = False
            LblJALRIVIOReplay.Visible = False

            If blnResult Then
                If FileMode = ActivityModes.RReturn Then
                    LblLable.Text = vbCrLf & vbCrLf & vbCrLf & resManager.GetString("LicenseTransferCompletedSuccessfully")
                Else
                    LblLable.Text = vbCrLf & vbCrLf & vbCrLf & resManager.GetString("YourHydrawInstallationHasBeenAuthorizedSuccessfully")
                End If
            Else
                LblLable.Text = resManager.GetString("FollowingErrorOccurredWhileProcessingTheAuthorizationFile") & vbCrLf & "{" & strmsg & "}"
            End If
            FrameSubmitAuthorize.Visible = False
            FrameSubmitAuthorize.Enabled = False
            FrameSerialNo.Visible = False
            FrameSerialNo.Enabled = False
            FrameSendMail.Visible = False
            FrameSendMail.Enabled = False
            FrameFinish.Visible = True
            FrameFinish.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' The CommandCloseEnterAuthCode_Click close
    ''' </summary>
    Private Sub CommandCloseEnterAuthCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Returns from the contact page to the activation-methods page, keeping everything typed so
    ''' far.
    ''' </summary>
    Private Sub CommandBackSendMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandBackSendMail.Click

        FrameSubmitAuthorize.Visible = True
        FrameSubmitAuthorize.Enabled = True
        FrameSerialNo.Visible = False
        FrameSendMail.Enabled = False
        FrameSendMail.Visible = False
        FrameSendMail.Enabled = False
        FrameFinish.Visible = False
        FrameFinish.Enabled = False
        CommandNextSubmitAuthorize.Focus()
    End Sub
    ''' <summary>
    ''' The checks run in the order name, company, country, phone, email. The first empty one shows
    ''' its message, takes focus and stops. Address lines are optional. The request is generated
    ''' only after every check passes and, in transfer mode, after the user confirms.
    ''' </summary>
    Private Sub CommandSendEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandSendEmail.Click

        Dim strFilePath As String = String.Empty

        If Trim$(TextName.Text) = "" Then

            MsgBox(resManager.GetString("EnterName"), MsgBoxStyle.OkOnly, Text)
            TextName.Focus()

        ElseIf Trim$(TextCompanyName.Text) = "" Then

            MsgBox(resManager.GetString("EnterCompanyName"), MsgBoxStyle.OkOnly, Text)
            TextCompanyName.Focus()

        ElseIf Trim$(TextCountry.Text) = "" Then

            MsgBox(resManager.GetString("EnterCountry"), MsgBoxStyle.OkOnly, Text)
            TextCountry.Focus()

        ElseIf Trim$(TextPhoneNumber.Text) = "" Then

            MsgBox(resManager.GetString("EnterPhoneNumber"), MsgBoxStyle.OkOnly, Text)
            TextPhoneNumber.Focus()

        ElseIf Trim$(TextEmailAddress.Text) = "" Then

            MsgBox(resManager.GetString("EnterEmailAddress"), MsgBoxStyle.OkOnly, Text)
            TextEmailAddress.Focus()

        Else

            ' A loose check that only requires "@" and "." somewhere in the text. "a@b" is
            ' rejected for lack of a dot, while "a.b@c" passes.
            If InStr(Trim$(TextEmailAddress.Text), "@") > 0 And InStr(Trim$(TextEmailAddress.Text), ".") > 0 Then

            Else
                MsgBox(resManager.GetString("EnterCorrectEmailAddress"), MsgBoxStyle.OkOnly, Text)
                TextEmailAddress.Focus()
                Exit Sub
            End If


            If FileMode = ActivityModes.RReturn Then
                ' Transfer needs explicit confirmation, because GenerateRequest deletes the local
                ' fulfilment record for RReturn.
                If MsgBox(resManager.GetString("YourLicenseWillBeDisabledWhenYouGenerateTransferRequest") & Environment.NewLine & resManager.GetString("AreYouSureYouWantToTransferTheLicense"), (MsgBoxStyle.Critical + MsgBoxStyle.YesNo), Text) = MsgBoxResult.No Then
                    Exit Sub
                End If

            End If

            ' All three buttons are disabled before generation, so the save dialog cannot be
            ' reopened from this page. The finish page then replaces it.
            CommandBackSendMail.Enabled = False
            CommandSendEmail.Enabled = False
            CommandCloseSendMail.Enabled = False
            LblJALRIVIOReplay.Visible = True
            Dim strmsg As String = String.Empty
            ' GenerateRequest returns an empty string both when the user cancels the save dialog
            ' and when generation fails, so both cases show the error text below.
            Dim strFileName As String = GenerateRequest(strmsg)
            If strFileName <> "" Then
                Dim index As Integer = LblSupport.Text.IndexOf("@")

                ' The link covers 19 characters starting 7 before the first "@" in the label text.
                ' The hard-coded 7 and 19 tie the clickable area to the exact wording and length
                ' of the address in that text.
                LblSupport.LinkArea = New System.Windows.Forms.LinkArea(index - 7, 19)
                If FileMode = ActivityModes.RReturn Then
                    LblLable.Text = resManager.GetString("TheTransferRequestHasBeenCreatedAndSavedInTheFile") & strFileName
                    ' Transfer results hide the notice about an authorization code being sent
                    ' back.
                    LblJALRIVIOReplay.Visible = False
                Else
                    LblLable.Text = resManager.GetString("TheActivationRequestHasBeenCreatedAndSavedInTheFile") & strFileName & "'"
                End If
                LblLable.Visible = True
            Else
                LblLable.Text = String.Empty
                LblSupport.Text = resManager.GetString("ErrorOccurredWhileGeneratingTheRequest")
                LblJALRIVIOReplay.Visible = False
                LblSupport.Visible = True
            End If
            FrameSubmitAuthorize.Visible = False
            FrameSubmitAuthorize.Enabled = False
            FrameSendMail.Visible = False
            FrameSendMail.Enabled = False
            FrameFinish.Visible = True
            FrameFinish.Enabled = True

        End If
    End Sub
    ''' <summary>
    ''' Process the response file
    ''' </summary>
    Private Function ProcessResponse(ByVal LicenseCodeFileName As String, ByRef strmsg As String) As Boolean
        ' Reads the whole response file into a string and lets the utility apply it. On success,
        ' the trial and older-version fulfilment records are removed so that only the new
        ' authorization remains. Any exception, such as a missing file, is returned as its message
        ' in strmsg. An empty path returns True without reading anything, though ActivateLicense
        ' never passes one.
        Cursor.Current = Cursors.WaitCursor
        If LicenseCodeFileName <> "" Then
            Try
                Dim objReader As New StreamReader(LicenseCodeFileName)
                Dim responseString As String = objReader.ReadToEnd
                objReader.Close()
                objReader = Nothing

                Dim bResult As Boolean = ActivationUtilityInst.ProcessResponse(responseString, strmsg)

                If bResult Then
                    ActivationUtilityInst.DeleteTrialAndOldVersionFulfilmentRecords()
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                strmsg = ex.Message
                Return False
            End Try
        Else
            System.Windows.Forms.Cursor.Current = Cursors.Default
            Return True
        End If
    End Function

    ''' <summary>
    ''' The CommandCloseSendMail form close.
    ''' </summary>
    Private Sub CommandCloseSendMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandCloseSendMail.Click
        Close()
    End Sub
    ''' <summary>
    ''' The finish page after a request was made grants nothing, so the designer's Cancel stays.
    ''' </summary>
    Private Sub CommandClosePayNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandClosePayNow.Click
        Close()
    End Sub

    ''' <summary>
    ''' create a xml file on respective path of user interest and with license related tag.
    ''' </summary>
    ''' <param name="str">Error message</param>
    ''' <returns></returns>
    Private Function GenerateRequest(ByRef str As String) As String
        ' Builds the contact dictionary from the form, asks the utility for the request that
        ' matches FileMode (Renew uses the activation request), and saves it where the user
        ' chooses. It returns the saved path, or an empty string if nothing was saved.
        Cursor.Current = Cursors.WaitCursor
        Dim RequestStr As String = String.Empty
        Dim strFileName As String = String.Empty
        Dim oVendorDict = New Dictionary(Of String, String)
        Try
            PopulateVendorDictionary(oVendorDict)
            Select Case FileMode
                Case ActivityModes.Activation
                    RequestStr = ActivationUtilityInst.GenerateActivationRequest(oVendorDict)
                Case ActivityModes.Repair
                    RequestStr = ActivationUtilityInst.GenerateRepairRequest(oVendorDict)
                Case ActivityModes.RReturn
                    RequestStr = ActivationUtilityInst.GenerateReturnRequest(oVendorDict)
                    ' For transfers, the local fulfilment record is deleted right after the return
                    ' request is built, before the save dialog opens.
                    ActivationUtilityInst.DeleteFulfilmentRecord()
                Case ActivityModes.Renew
                    RequestStr = ActivationUtilityInst.GenerateActivationRequest(oVendorDict)
            End Select
            If RequestStr IsNot String.Empty Then
                If FileMode = ActivityModes.RReturn Then
                    SaveFileDialog1.Title = resManager.GetString("SaveTransferRequest")
                    SaveFileDialog1.FileName = "OrbTransferRequest.xml"
                Else
                    SaveFileDialog1.Title = resManager.GetString("SaveActivationRequest")
                    SaveFileDialog1.FileName = "OrbActivationRequest.xml"
                End If

                SaveFileDialog1.Filter = "Xml Documents (*.xml)|*.xml"
                ' The path is returned only when the user confirms the dialog. Cancelling leaves
                ' strFileName empty, which the caller treats as failure.
                If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    strFileName = SaveFileDialog1.FileName
                    System.IO.File.WriteAllText(SaveFileDialog1.FileName, RequestStr)

                End If

            End If

        Catch ex As Exception
            ' Any exception's own message is replaced by one localized text.
            str = resManager.GetString("RequestGenerationFailed")
        End Try

        Cursor.Current = Cursors.Default

        Return strFileName


    End Function

    ''' <summary>
    ''' Returns to the first page. FileMode and the key boxes keep their current state.
    ''' </summary>
    Private Sub CommandBackSubmitAuthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandBackSubmitAuthorize.Click
        FrameAuthorize.Visible = True
        FrameAuthorize.Enabled = True
        FrameSubmitAuthorize.Visible = False
        FrameSubmitAuthorize.Enabled = False
        FrameSendMail.Visible = False
        FrameSendMail.Enabled = False
        FrameFinish.Visible = False
        FrameFinish.Enabled = False
        BtnNextFrameServer.Focus()
    End Sub
    ''' <summary>
    ''' Presets the XML filter, a default file name and the root of drive C. Next is enabled only
    ''' when the dialog is confirmed. The path box then takes the dialog's FileName.
    ''' </summary>
    Private Sub CommandBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandBrowse.Click
        CommonDialog1Open.Title = resManager.GetString("SelectFile") ' Select the response file"

        CommonDialog1Open.Filter = "Xml Documents (*.xml)|*.xml"
        CommonDialog1Open.FileName = "OrbAuthorization.xml"
        CommonDialog1Open.InitialDirectory = "C:\"

        If (CommonDialog1Open.ShowDialog() = Windows.Forms.DialogResult.OK) Then

            CommandNextSubmitAuthorize.Enabled = True

        End If
        TextLicenseCode.Text = Trim$(CommonDialog1Open.FileName)
    End Sub

    ''' <summary>
    ''' Runs on every edit, including the programmatic fills in Load and PopulateUserDetails. Next
    ''' becomes enabled only when all three groups pass isValidLicenseKey, so a valid first group
    ''' alone is not enough.
    ''' </summary>
    Private Sub TextSerialNo1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextSerialNo1.TextChanged
        If ValidateProductID() Then
            TextSerialNo2.Focus()
            CommandNextSubmitAuthorize.Enabled = isValidLicenseKey()
            CommandNextSubmitAuthorize.Focus()
        Else
            CommandNextSubmitAuthorize.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The ByRef parameter is replaced with a new dictionary, so the caller's variable ends up
    ''' pointing at it. Values are trimmed except LicenseKey, which goes in as stored. Add throws
    ''' ArgumentException if two of the resource key names are equal.
    ''' </summary>
    Private Sub PopulateVendorDictionary(ByRef oVendorDict As Dictionary(Of String, String))

        oVendorDict = New Dictionary(Of String, String)
        oVendorDict.Clear()
        oVendorDict.Add(My.Resources.Key_CompanyName, Trim$(TextCompanyName.Text))
        oVendorDict.Add(My.Resources.Key_UserName, Trim$(TextName.Text))
        oVendorDict.Add(My.Resources.Key_AddressLine1, Trim$(TextAddressLine1.Text))
        oVendorDict.Add(My.Resources.Key_AddressLine2, Trim$(TextAddressLine2.Text))
        oVendorDict.Add(My.Resources.Key_Country, Trim$(TextCountry.Text))
        oVendorDict.Add(My.Resources.Key_PhoneNumber, Trim$(TextPhoneNumber.Text))
        oVendorDict.Add(My.Resources.Key_EmailAddress, Trim$(TextEmailAddress.Text))
        oVendorDict.Add(My.Resources.VendorKey, LicenseKey)

    End Sub
    ''' <summary>
    ''' The same pattern as the first group, for the second group's one-digit rule.
    ''' </summary>
    Private Sub TextSerialNo2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextSerialNo2.TextChanged

        If ValidateRandomStringPartOne() Then
            TextSerialNo3.Focus()
            CommandNextSubmitAuthorize.Enabled = isValidLicenseKey()
            CommandNextSubmitAuthorize.Focus()
        Else
            CommandNextSubmitAuthorize.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' The last group has no box after it, so only Next is re-evaluated.
    ''' </summary>
    Private Sub TextSerialNo3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextSerialNo3.TextChanged
        If ValidateRandomStringPartTwo() Then
            CommandNextSubmitAuthorize.Enabled = isValidLicenseKey()
            CommandNextSubmitAuthorize.Focus()
        Else
            CommandNextSubmitAuthorize.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Accepts only when each group passes its validator. For example, "12345", "A1BCD" and "AB2C3"
    ''' pass, while "12345", "A1B2C" and "AB2C3" fail because the second group holds two digits
    ''' instead of one.
    ''' </summary>
    Private Function isValidLicenseKey() As Boolean
        If ValidateProductID() = False Then
            Return False
        ElseIf Not TextSerialNo1.Text.Trim = "" And TextSerialNo1.Text.Length < 5 Then
            TextSerialNo1.ForeColor = SystemColors.WindowText
            Return False
        ElseIf ValidateRandomStringPartOne() = False Then
            Return False
        ElseIf ValidateRandomStringPartTwo() = False Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' to validate the product key
    ''' </summary>
    ''' <returns></returns>
    Private Function ValidateProductID() As Boolean
        ' The first group must be numeric and five characters long, which MaxLength caps at five,
        ' and must not equal the constant below. An empty or still-short entry returns False in
        ' the normal colour, while a non-numeric entry or the excluded value turns red.
        If Not TextSerialNo1.Text.Trim = "" Then
            If Not IsNumeric(TextSerialNo1.Text.Trim) Then
                TextSerialNo1.ForeColor = Color.Red
                Return False
            ElseIf TextSerialNo1.Text.Length < 5 Then
                TextSerialNo1.ForeColor = SystemColors.WindowText
                Return False
            ElseIf TextSerialNo1.Text = 22823 Then
                TextSerialNo1.ForeColor = Color.Red
                Return False
            End If
        Else
            TextSerialNo1.ForeColor = SystemColors.WindowText
            Return False
        End If
        TextSerialNo1.ForeColor = SystemColors.WindowText
        Return True
    End Function

    ''' <summary>
    ''' to validate the licence key part one
    ''' </summary>
    ''' <returns></returns>
    Private Function ValidateRandomStringPartOne() As Boolean
        ' The second group must be five characters with exactly one digit. "A1BCD" passes, "AB12C"
        ' turns red, and fewer than five characters returns False in the normal colour.
        If Not TextSerialNo2.Text.Trim = "" Then
            If TextSerialNo2.Text.Length < 5 Then
                TextSerialNo2.ForeColor = SystemColors.WindowText
                Return False
            End If
            If CheckforInteger(1, TextSerialNo2.Text) = False Then
                TextSerialNo2.ForeColor = Color.Red
                Return False
            End If
        Else
            TextSerialNo2.ForeColor = SystemColors.WindowText
            Return False
        End If
        TextSerialNo2.ForeColor = SystemColors.WindowText
        Return True
    End Function

    ''' <summary>
    ''' to validate the licence key part two
    ''' </summary>
    ''' <returns></returns>
    Private Function ValidateRandomStringPartTwo() As Boolean
        ' The third group must be five characters with exactly two digits. "AB2C3" passes, while
        ' "A1BCD" or "12345" turns red.
        If Not TextSerialNo3.Text.Trim = "" Then
            If TextSerialNo3.Text.Length < 5 Then
                TextSerialNo3.ForeColor = SystemColors.WindowText
                Return False
            End If
            If CheckforInteger(2, TextSerialNo3.Text) = False Then
                TextSerialNo3.ForeColor = Color.Red
                Return False
            End If
        Else
            TextSerialNo3.ForeColor = SystemColors.WindowText
            Return False
        End If
        TextSerialNo3.ForeColor = SystemColors.WindowText
        Return True
    End Function

    ''' <summary>
    ''' Counts the characters that IsNumeric accepts one at a time and requires an exact match.
    ''' "AB2C3" has count 2, so it passes for NoOfInt 2 and fails for 1.
    ''' </summary>
    Private Function CheckforInteger(ByVal NoOfInt As Integer, ByVal word As String) As Boolean
        Dim count As Integer = 0
        For i As Integer = 0 To word.Length - 1
            If (IsNumeric(word.Substring(i, 1))) Then
                count = count + 1
            End If
        Next

        If count = NoOfInt Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub LicenseAuthorization_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        CUtility.GetFormLocationAsPerScreen(Me)
    End Sub

    ''' <summary>
    ''' Choosing Try disables the server inputs on the network page. Choosing AuthorizeHyDraw
    ''' changes none of them, so they keep their previous state.
    ''' </summary>
    Private Sub RunHyDraw_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RunHyDraw.CheckedChanged
        If RunHyDraw.Checked Then

            TextBoxServerIPAddress.Enabled = False
            LabelServerPort.Enabled = False
            TextBoxServerPort.Enabled = False
            BtnApply.Enabled = False
        End If
    End Sub
    Private Sub AuthorizeNewtowkHyDraw_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AuthorizeNewtowkHyDraw.CheckedChanged
        If AuthorizeNewtowkHyDraw.Checked Then
            TextBoxServerIPAddress.Enabled = True
            LabelServerPort.Enabled = True
            TextBoxServerPort.Enabled = True
            BtnApply.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Validates the server name and a numeric port, then points the utility at the license server
    ''' as "port@host", for example "8085@server1", and checks out one seat of the product at the
    ''' configured version. Success enables borrowing, stores the server as the shared lock settings
    ''' and records the Tags. Failure disables borrowing and shows the job's error text or the enum
    ''' description. This requires oLicenseCheck to exist.
    ''' </summary>
    Private Sub BtnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnApply.Click
        If TextBoxServerIPAddress.Text = "" Then
            MsgBox(resManager.GetString("EnterServerName"), MsgBoxStyle.OkOnly, Text) 'Enter the Server name 
            TextBoxServerIPAddress.Focus()
        Else
            Dim Port As String = TextBoxServerPort.Text.Trim
            If Port = "" Then
                MsgBox(resManager.GetString("EnterValidPortNumberEG8085"), MsgBoxStyle.OkOnly, Text) 'Enter a valid port number, e.g. 8085"
                TextBoxServerPort.Focus()
            Else
                If Not IsNumeric(Port) Then
                    MsgBox(resManager.GetString("EnterValidPortNumberEG8085"), MsgBoxStyle.OkOnly, Text) 'Enter a valid port number, e.g. 8085"
                    TextBoxServerPort.Focus()
                Else

                    ActivationUtilityInst.CommunicationType = CommunicationTypes.licenseServer
                    Feature.SetAttribute(oLicenseCheck.JobHandle, TextBoxServerPort.Text.Trim & "@" & TextBoxServerIPAddress.Text.Trim)
                    ActivationUtilityInst.ActivationServer = TextBoxServerPort.Text.Trim & "@" & TextBoxServerIPAddress.Text.Trim

                    Dim errstr As String = String.Empty


                    Dim ph As IntPtr = IntPtr.Zero
                    Dim retVal As Feature.ReturnValues
                    Try
                        ' Any exception from the checkout is mapped to failed, so it takes the
                        ' same message path as a refused checkout.
                        retVal = Feature.CheckOut(oLicenseCheck.JobHandle, My.Resources.ProductID, My.Resources.ProductLicenseVersion, 1, ph)
                    Catch ex As Exception
                        retVal = Feature.ReturnValues.failed
                    End Try

                    If retVal <> Feature.ReturnValues.success Then

                        BtnBorrow.Enabled = False
                        BtnApply.Enabled = True
                        DateTimePickerBorrow.Enabled = False
                        IsApply = False
                        Dim oDetailMsg As String = Feature.GetErrorString(oLicenseCheck.JobHandle)
                        errstr = My.Resources.ProductID & "  " & resManager.GetString("LicenseCheckoutFailed") 'License checkout failed
                        If oDetailMsg.Length > 0 Then
                            errstr = errstr & Environment.NewLine & resManager.GetString("Errors") & oDetailMsg 'Errors:
                        Else
                            errstr = errstr & Environment.NewLine & resManager.GetString("Errors") & CommonLibrary.GetDescriptionForEnum(retVal) 'Errors:

                        End If
                        MsgBox(errstr, MsgBoxStyle.OkOnly, MyBase.Text)
                    Else
                        IsApply = True
                        BtnApply.Enabled = False
                        BtnBorrow.Enabled = True
                        DateTimePickerBorrow.Enabled = True
                        oUtility.LockIsStandAlone = False

                        oUtility.LockComputerName = TextBoxServerIPAddress.Text.Trim
                        oUtility.LockServerPort = TextBoxServerPort.Text.Trim


                        ' Tags record the applied values, so SetApplyButton keeps Apply disabled
                        ' until either field differs from them.
                        TextBoxServerPort.Tag = TextBoxServerPort.Text
                        TextBoxServerIPAddress.Tag = TextBoxServerIPAddress.Text

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switching radios raises CheckedChanged on both buttons, so CheckChange runs twice. It reads
    ''' the current Checked states, so the second run gives the same result.
    ''' </summary>
    Private Sub RadSubmit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadSubmit.CheckedChanged
        CheckChange()
    End Sub

    Private Sub RadEnter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadEnter.CheckedChanged
        CheckChange()
    End Sub

    ''' <summary>
    ''' Activate License type change
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckChange()
        ' Only one input panel is enabled at a time. The generate option validates the key boxes,
        ' while the authorization-file option enables Activate only when a path is present.
        If RadSubmit.Checked Then

            PanelLicenseKey.Enabled = True

            PanelAutorizeFile.Enabled = False
            CommandNextSubmitAuthorize.Text = "Next"
            CommandNextSubmitAuthorize.Enabled = isValidLicenseKey()

            Exit Sub
        Else
            PanelAutorizeFile.Enabled = True
            PanelLicenseKey.Enabled = False
            CommandNextSubmitAuthorize.Text = "Activate"
            If Not TextLicenseCode.Text.Trim = "" Then
                CommandNextSubmitAuthorize.Enabled = True
            Else
                CommandNextSubmitAuthorize.Enabled = False
            End If

            Exit Sub
        End If

    End Sub
    Private Sub BtnBorrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnBorrow.Click
        LicenseBorrow()
    End Sub
    ''' <summary>
    ''' Activate License Borrow
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LicenseBorrow()
        ' Only permanent network licenses can be borrowed. The chosen date must be today or later
        ' and at most 30 days ahead. If the server offers a different version than the configured
        ' one, the user must confirm before BorrowLicense runs. Borrow is disabled after one
        ' attempt, and the cursor is reset on every exit path.
        If oLicenseCheck.isPermanentNetworkLicense = False Then
            MsgBox(resManager.GetString("TrialLicenseIsActivatedOnTheServerYouCannotBorrowATrialLicense"), MsgBoxStyle.Information, Text)
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        Dim MaxDays As Integer = 30
        Me.Cursor = Cursors.WaitCursor
        Dim BorrowDate As Date = DateTimePickerBorrow.Value
        ' Now.Date removes today's time, and TimeSpan.Days truncates. A picker value 30 days ahead
        ' at 10:00 gives 30.42 days, so Days is 30 and is allowed.
        If BorrowDate >= Now.Date Then
            Dim NoOfDays As Integer = (BorrowDate - Now.Date).Days
            If NoOfDays <= MaxDays Then
                Dim errstr As String = String.Empty
                Dim CheckoutVersion = oLicenseCheck.GetAvailableVersionForBorrowing()
                If CheckoutVersion <> My.Resources.ProductLicenseVersion Then
                    Dim msg As String = "HyDraw CAD" & My.Resources.ProductLicenseVersion & " " & resManager.GetString("LicenseIsNotAvailable") & vbCrLf & resManager.GetString("AreYouSureYouWantToBorrowHyDrawCAD") & CheckoutVersion & " " & resManager.GetString("LicenseMsg")
                    If MsgBox(msg, MsgBoxStyle.OkCancel, Me.Text) = MsgBoxResult.Cancel Then
                        Me.Cursor = Cursors.Default
                        Exit Sub
                    End If
                End If
                ' BorrowDate.Date drops the picker's time of day. The errstr filled by the utility
                ' is not shown.
                ActivationUtilityInst.BorrowLicense(BorrowDate.Date, CheckoutVersion, errstr)
                BtnBorrow.Enabled = False
            Else
                'maximum borrow period 30 days exceeded.
                MsgBox(resManager.GetString("MaximumBorrowPeriod") & MaxDays & " " & resManager.GetString("DaysExceeded"), MsgBoxStyle.Information, Text)
            End If
        Else
            'you must select a future date
            MsgBox(resManager.GetString("YouMustSelectAFutureDate"), MsgBoxStyle.Information, Text)
        End If

        Me.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' text box port and server name not change 
    ''' </summary>
    Private Sub TextBoxServerIPAddress_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxServerIPAddress.TextChanged
        CheckValidServer()
    End Sub
    Private Sub TextBoxServerPort_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxServerPort.TextChanged
        CheckValidServer()
    End Sub

    ''' <summary>
    ''' Enables CommandNextSerialNo once both fields hold text but never disables it here, so
    ''' clearing a field afterwards leaves it enabled. SetApplyButton then runs on every edit.
    ''' </summary>
    Private Function CheckValidServer() As Boolean
        Dim Port As String = TextBoxServerPort.Text.Trim
        Dim ServerIPAddress As String = TextBoxServerIPAddress.Text.Trim
        If ServerIPAddress.Trim <> "" And Port.Trim <> "" Then
            CommandNextSerialNo.Enabled = True
        End If
        SetApplyButton()
    End Function
    Private Sub SetApplyButton()
        ' Tag is an Object, so this is a late-bound comparison in which a Nothing Tag equals an
        ' empty string. Empty fields that have never been applied keep Apply disabled, while any
        ' typed or prefilled text enables it.
        If TextBoxServerIPAddress.Text <> TextBoxServerIPAddress.Tag Then
            BtnApply.Enabled = True
        ElseIf TextBoxServerPort.Text <> TextBoxServerPort.Tag Then
            BtnApply.Enabled = True
        Else
            BtnApply.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Launch failures are already reported inside ExecuteNewMail, so this Catch only guards
    ''' against errors while building the URI.
    ''' </summary>
    Private Sub LinkLabelSupport_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LblSupport.LinkClicked
        Try
            openNewMailclient()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds a mailto URI with a fixed recipient and subject and an empty body, then hands it to
    ''' the shell.
    ''' </summary>
    Private Sub openNewMailclient()

        Dim disdetail As New StringBuilder
        disdetail.Append("mailto:" & "support@orb.example")
        disdetail.Append("?subject=orb.example" & " license")
        disdetail.Append("&body=")

        ExecuteNewMail(disdetail.ToString)

    End Sub

    ''' <summary>
    ''' UseShellExecute lets the shell resolve the mailto scheme to the registered mail handler.
    ''' Dispose releases only the Process object and not the launched program. When no handler is
    ''' registered, Start throws and a localized message is shown.
    ''' </summary>
    Private Sub ExecuteNewMail(ByVal FileName As String)
        Try
            Dim objProc As New System.Diagnostics.Process()
            objProc.StartInfo.FileName = FileName
            objProc.StartInfo.UseShellExecute = True
            objProc.StartInfo.RedirectStandardOutput = False
            objProc.Start()
            objProc.Dispose()
        Catch ex As Exception
            MsgBox(resManager.GetString("UnableToOpenMailClient"), MsgBoxStyle.OkOnly, Text)
        End Try
    End Sub
End Class
