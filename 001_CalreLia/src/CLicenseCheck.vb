Imports CalreLia.FlexNet.Feature
Imports CalreLia.FlexNet
Imports System.Runtime.InteropServices

<ComClass(CLicenseCheck.ClassId, CLicenseCheck.InterfaceId, CLicenseCheck.EventsId)>
Public Class CLicenseCheck
    Implements IDisposable

    ''' <summary>
    ''' ClassId, InterfaceId and EventsId are the fixed COM identities that ComClass uses when
    ''' it registers this class, its default interface and its event interface; changing any of
    ''' them gives COM clients a different class to bind to.
    ''' </summary>
    Public Const ClassId As String = "60E90197-B6E9-42A4-B188-9D12E9B741C9"
    Public Const InterfaceId As String = "751D6F54-D1F8-43E4-93C2-EEA2DD81E4A8"
    Public Const EventsId As String = "E6DDD06B-8BBC-49BD-9241-80EB60B30012"

    Private MsgboxCaption As String
    Private CProductVersion As String
    Private NoDays As Integer
    ''' <summary>
    ''' Seat count passed to Feature.CheckOut by the serial-number and permanent-licence probes;
    ''' the main checkout paths pass a literal 1 instead.
    ''' </summary>
    Private Const LicenseQuantity As Integer = 1
    ''' <summary>
    ''' jobhandle condiviso tra le varie applicazioni 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared SharedJobHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' job handle dell'applicazione
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarJobHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Handle filled by InitializeHandle in ClassInitialize and MDToolsClassInitialize,
    ''' released by CleanupHandle in ClassUnInitialize; the shared fast path leaves it at zero.
    ''' </summary>
    Private mvarInitHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' oggetto gestore delle attivita della licenza (web service, ecc)
    ''' </summary>
    ''' <remarks></remarks>
    Private ActivationUtilityInst As FlexNet.ActivationUtility
    ''' <summary>
    ''' Defaults to True, so every new instance reuses SharedJobHandle once any instance in the
    ''' process has created a job, unless a caller sets UseSharedJob to False before
    ''' initializing.
    ''' </summary>
    Private mvarUseSharedJob As Boolean = True

    ''' <summary>
    ''' Ritorna il nome del server da dove proviene la licenza
    ''' </summary>
    Public ReadOnly Property ActiveServer() As String
        Get
            ' Builds the port@computer form from oUtility's lock settings, the same string
            ' ClassInitialize passes to SetAttribute for network licences, so it reports the
            ' configured server rather than asking the job where the seat came from.
            Return oUtility.LockServerPort & "@" & oUtility.LockComputerName
        End Get
    End Property

    ''' <summary>
    ''' A field initializer, so it runs before the constructor body and is ready when New reads
    ''' the caption and CopyTemplateFile reads the culture.
    ''' </summary>
    Dim oResManager As VestLocalization.ResManager = New VestLocalization.ResManager

    ''' <summary>
    ''' Construction only sets the caption and seeds the templates; no licensing handle exists
    ''' until ClassInitialize, ClassInitialize2 or SetJobHandle runs.
    ''' </summary>
    Public Sub New()
        MsgboxCaption = oResManager.GetString("HyDrawCAD2019LicenseCheck")
        CopyTemplateFile()
    End Sub

    ''' <summary>
    ''' Copia anche i template
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CopyTemplateFile()
        ' Every exception is swallowed, so a read-only or missing local application data
        ' folder never stops the object from being constructed; templates are simply not
        ' written.
        Try

            Dim ApplicationDataFolder As String = String.Empty
            ' Only the exact culture name "it-IT" selects the ita folder; any other culture,
            ' including other Italian variants, uses enu.
            If oResManager.GetCurrentCulture().ToString = "it-IT" Then
                ApplicationDataFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\Contoso\HyDraw CAD 2020\R2020\ita\Template"
            Else
                ApplicationDataFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\Contoso\HyDraw CAD 2020\R2020\enu\Template"
            End If
            ' Creates the whole path if needed; CreateDirectory also builds missing parent
            ' folders.
            If Not IO.Directory.Exists(ApplicationDataFolder) Then
                IO.Directory.CreateDirectory(ApplicationDataFolder)
            End If
            ' Each template is written only when absent, so files the user has already edited
            ' are never overwritten; deleting a file makes the next construction restore it
            ' from the embedded resource.
            If oResManager.GetCurrentCulture().ToString = "it-IT" Then

                ' In the Italian set, Hydraw.dwt, Hydrawiso.dwt and HyDraw Metric.dwt are all
                ' written from the same HyDraw_Metric_IT resource, while HyDraw Imperial.dwt
                ' uses HyDraw_Imperial_IT.
                If Not IO.File.Exists(ApplicationDataFolder & "\Hydraw.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\Hydraw.dwt", My.Resources.HyDraw_Metric_IT)
                End If

                If Not IO.File.Exists(ApplicationDataFolder & "\Hydrawiso.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\Hydrawiso.dwt", My.Resources.HyDraw_Metric_IT)
                End If

                If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Metric.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Metric.dwt", My.Resources.HyDraw_Metric_IT)
                End If

                If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Imperial.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Imperial.dwt", My.Resources.HyDraw_Imperial_IT)
                End If
            Else

                If Not IO.File.Exists(ApplicationDataFolder & "\Hydraw.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\Hydraw.dwt", My.Resources.HyDraw)
                End If

                If Not IO.File.Exists(ApplicationDataFolder & "\Hydrawiso.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\Hydrawiso.dwt", My.Resources.HyDrawiso)
                End If

                If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Imperial.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Imperial.dwt", My.Resources.HyDraw_Imperial)
                End If

                If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Metric.dwt") Then
                    IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Metric.dwt", My.Resources.HyDraw_Metric)
                End If

            End If

            ' The title block templates come from the same resources whatever the culture;
            ' only the target folder differs.
            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block A Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block A Size.dwt", My.Resources.HyDraw_Title_Block_A_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block B Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block B Size.dwt", My.Resources.HyDraw_Title_Block_B_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block C Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block C Size.dwt", My.Resources.HyDraw_Title_Block_C_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block D Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block D Size.dwt", My.Resources.HyDraw_Title_Block_D_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block E Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block E Size.dwt", My.Resources.HyDraw_Title_Block_E_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block F Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block F Size.dwt", My.Resources.HyDraw_Title_Block_F_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block A0 Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block A0 Size.dwt", My.Resources.HyDraw_Title_Block_A0_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block A1 Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block A1 Size.dwt", My.Resources.HyDraw_Title_Block_A1_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block A2 Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block A2 Size.dwt", My.Resources.HyDraw_Title_Block_A2_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block A3 Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block A3 Size.dwt", My.Resources.HyDraw_Title_Block_A3_Size)
            End If

            If Not IO.File.Exists(ApplicationDataFolder & "\HyDraw Title Block A4 Size.dwt") Then
                IO.File.WriteAllBytes(ApplicationDataFolder & "\HyDraw Title Block A4 Size.dwt", My.Resources.HyDraw_Title_Block_A4_Size)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ritorna un valore che indica se l'applicazione è in trial o è ufficialmente
    ''' registrata
    ''' </summary>
    ReadOnly Property IsTrialLicense() As Boolean
        Get
            ' SetJobHandle makes sure a job handle and an ActivationUtility exist before the
            ' query, initializing the whole chain on first use.
            SetJobHandle()
            Return ActivationUtilityInst.IsTrialLicense()
        End Get
    End Property

    ''' <summary>
    ''' Ritorna il jobHandle
    ''' </summary>
    ''' <remarks>
    '''   Non dovrebbe essere usato per alcune operazioni eccetto 
    '''   in caso di verifiche manuali
    ''' </remarks>
    Public ReadOnly Property JobHandle() As IntPtr
        Get
            ' Returns only the instance field; in shared mode it can still be zero after
            ' ClassInitialize2 has stored the new job in SharedJobHandle, which JobHandle2 and
            ' IsInitialized read instead.
            Return mvarJobHandle
        End Get
    End Property

    ''' <summary>
    ''' Ritorna un valore che indica se il jobhandle è condiviso tra varie
    ''' richieste o meno
    ''' </summary>
    Public Property UseSharedJob() As Boolean
        Get
            Return mvarUseSharedJob
        End Get
        Set(ByVal value As Boolean)
            ' Takes effect on the next initialization only; it does not move an existing
            ' handle between the instance field and SharedJobHandle.
            mvarUseSharedJob = value
        End Set
    End Property

    ''' <summary>
    ''' Inizializza l'oggetto CLicenseCheck
    ''' </summary>
    ''' <returns>
    ''' True se la licenza viene inizializzata senza problemi
    ''' </returns>
    Public Function ClassInitialize() As Boolean
        Try
            ' Builds a new job when sharing is off, or when sharing is on but no instance has
            ' published a shared job yet; otherwise it takes the fast path below. Or evaluates
            ' both operands, which is harmless here because both are plain reads.
            If SharedJobHandle = IntPtr.Zero Or Not mvarUseSharedJob Then
                'Se non è condiviso il job handle
                'oppure se è condiviso ma non ancora inizializzato

                'imposta se usare la licenza standalone oppure network
                'usa il tipo di licenza specificato
                Dim bNetworklType As Boolean = Not oUtility.LockIsStandAlone
                ' A failure in InitializeHandle is ignored so that CreateJob is still
                ' attempted; any later exception makes the function return False.
                Try

                    'inizializza il sistema
                    InitializeHandle(mvarInitHandle)

                Catch ex As Exception
                End Try
                'crea il job handle
                CreateJob(mvarJobHandle)

                'creo gestore delle attività per il centro licenze
                ActivationUtilityInst = New ActivationUtility

                'imposta alcune propiretà dell'oggetto LicenseCheck
                'come nome del prodotto, versione...
                SetAttrForLicenseType(mvarJobHandle, bNetworklType, True, ActivationUtilityInst)

                ' Network mode points the job at oUtility's port@computer with both parts
                ' trimmed, e.g. " 27000 " and "SRV " become "27000@SRV"; standalone mode sets
                ' an empty server string.
                If bNetworklType Then
                    'se usa un server
                    'imposta un tipo di comunicazione ai centri licenze
                    ActivationUtilityInst.CommunicationType = CommunicationTypes.licenseServer

                    'imposta le proprietà del job usando la porta del server
                    SetAttribute(mvarJobHandle, oUtility.LockServerPort.Trim() & "@" & oUtility.LockComputerName.Trim())
                Else

                    SetAttribute(mvarJobHandle, String.Empty)
                End If

                ' Publishing the new handle here is what lets later instances in the process
                ' take the fast path instead of creating their own job.
                If (UseSharedJob) Then
                    'se usa un jobHandle condiviso lo inizializza
                    SharedJobHandle = mvarJobHandle
                End If
            Else
                'In tutti gli altri casi mi comporto in modo veloce se SharedJob = True
                ActivationUtilityInst = New ActivationUtility
                ' The fast path copies the shared handle and gets a fresh ActivationUtility
                ' but does not call SetAttrForLicenseType, so it relies on the attributes set
                ' by whichever instance created the job.
                mvarJobHandle = SharedJobHandle
            End If
        Catch exc As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Tears down in reverse order of creation: activation utility, then job, then the init
    ''' handle, and finally zeroes the fields so IsInitialized reports False. In shared mode it
    ''' also clears SharedJobHandle; other instances that copied the handle keep their own copy
    ''' in mvarJobHandle. Any exception, including ActivationUtilityInst being Nothing, returns
    ''' False with the remaining steps skipped.
    ''' </summary>
    Public Function ClassUnInitialize() As Boolean
        Try
            ActivationUtilityInst.Dispose()
            FreeJob(mvarJobHandle)
            CleanupHandle(mvarInitHandle)
            mvarJobHandle = IntPtr.Zero
            mvarInitHandle = IntPtr.Zero
            If UseSharedJob Then
                SharedJobHandle = IntPtr.Zero
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function



    ''' <summary>
    ''' Routes reads and writes to SharedJobHandle when mvarUseSharedJob is True and to
    ''' mvarJobHandle otherwise, so ClassInitialize2 and MDToolsLicenseCheckOut act on whichever
    ''' handle the current mode uses.
    ''' </summary>
    Public Property JobHandle2() As System.IntPtr
        Get
            If mvarUseSharedJob Then
                Return SharedJobHandle
            End If
            Return mvarJobHandle
        End Get
        Set(ByVal value As System.IntPtr)
            If mvarUseSharedJob Then
                SharedJobHandle = value
            Else
                mvarJobHandle = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Variant of ClassInitialize that goes through JobHandle2, so in shared mode the created
    ''' job lands directly in SharedJobHandle. The guard reads JobHandle2 too, so an existing job
    ''' of the current mode is reused instead of a new one being created.
    ''' </summary>
    Public Function ClassInitialize2() As Boolean
        Try
            ' Impostare il tipo di licenza che deve essere usata
            Dim net As Boolean
            Log("ClassInitialize2 = " & net)
            If JobHandle2 = IntPtr.Zero Then
                Log("ClassInitialize2 JobHandle = IntPtr.Zero")
                Dim bNetworklType As Boolean = Not oUtility.LockIsStandAlone

                Try
                    InitializeHandle(JobHandle2)

                Catch ex As Exception
                End Try
                CreateJob(JobHandle2)
                ActivationUtilityInst = New ActivationUtility
                SetAttrForLicenseType(JobHandle2, bNetworklType, True, ActivationUtilityInst)

                If bNetworklType Then
                    ActivationUtilityInst.CommunicationType = CommunicationTypes.licenseServer
                    SetAttribute(JobHandle2, oUtility.LockServerPort & "@" & oUtility.LockComputerName)
                Else
                    SetAttribute(JobHandle2, String.Empty)
                End If

            Else
                ' When a job handle already exists only a new ActivationUtility is created,
                ' replacing the previous one without disposing it.
                ActivationUtilityInst = New ActivationUtility
                Return True
            End If


        Catch exc As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Checks the handle for the current mode, the same choice JobHandle2 makes, so it agrees
    ''' with what ClassInitialize2 has stored.
    ''' </summary>
    Public Function IsInitialized() As Boolean
        If mvarUseSharedJob Then
            Return (SharedJobHandle <> IntPtr.Zero)
        Else
            Return (mvarJobHandle <> IntPtr.Zero)
        End If
    End Function

    ''' <summary>
    ''' This function will checkout the license of a given product. It also manages the case
    ''' of borrowed licenses.
    ''' </summary>
    ''' <param name="strMsg">Contains a message that will be shown to the user. This function will in some way return a string with a possible
    ''' error or info message.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LicenseCheckOut(ByRef strMsg As String) As Boolean

        ' Checks out one seat of the product named by My.Resources.ProductID and
        ' ProductLicenseVersion on the instance's job handle, and fills strMsg with a
        ' localized success or failure text either way; True only when Feature.CheckOut
        ' returns success.
        Dim strReturnValue As String
        SetJobHandle()

        Dim bNetworklType As Boolean = Not oUtility.LockIsStandAlone
        Log("LicenseCheckOut: Network " & bNetworklType)
        If bNetworklType Then
            'imposta il tipo di licenza Network

            Dim FullfillmentID = String.Empty
            Dim LicenseVersion = String.Empty
            Dim LicenseDescription = String.Empty
            ' If the utility was left talking to the operations server, it is switched back to
            ' the licence server and the job attributes are re-applied before the checkout.
            If ActivationUtilityInst.CommunicationType = CommunicationTypes.operationsServer Then
                ActivationUtilityInst.CommunicationType = CommunicationTypes.licenseServer
                SetAttrForLicenseType(JobHandle, True, True, ActivationUtilityInst)
                SetAttribute(JobHandle, oUtility.LockServerPort & "@" & oUtility.LockComputerName)
            End If
            Try
                ' Compares the borrowed fulfillment id with the one saved in user settings;
                ' when they differ, all handles are zeroed, including the shared one, so
                ' ClassInitialize builds a brand new job, and the new id is saved. Example:
                ' settings hold "" and a borrowed id "F1" is found, so the job is rebuilt and
                ' "F1" stored; the next call sees equal ids and skips this. Errors from the
                ' lookup are ignored.
                ActivationUtilityInst.GetBorrowedProduct(FullfillmentID, LicenseVersion, LicenseDescription)
                If My.Settings.FullfillmentID <> FullfillmentID Then
                    mvarJobHandle = IntPtr.Zero
                    mvarInitHandle = IntPtr.Zero
                    SharedJobHandle = IntPtr.Zero
                    ClassInitialize()
                    My.Settings.FullfillmentID = FullfillmentID
                    My.Settings.Save()
                End If
            Catch ex As Exception
            End Try
        Else
            ' Standalone mode re-applies the standalone attributes on every checkout but keeps
            ' the existing job.
            SetAttrForLicenseType(JobHandle, False, True, ActivationUtilityInst)
        End If
        Log("LicenseCheckout before Feature.CheckOut")

        Dim RetVal As ReturnValues
        Try
            Dim Encryption As IntPtr = IntPtr.Zero
            ' Encryption receives the licence's vendor string, which this method does not
            ' read; LicenseSerialNumber and isPermanentNetworkLicense parse it.
            RetVal = Feature.CheckOut(mvarJobHandle, My.Resources.ProductID, My.Resources.ProductLicenseVersion, 1, Encryption)
            Log("After Feature.CheckOut , return value = " & RetVal)
            If RetVal = ReturnValues.success Then
                Log("License Checkout True " & My.Resources.ProductID & " " & My.Resources.ProductLicenseVersion)

                strMsg = My.Resources.ProductID & " " & oResManager.GetString("LicenseCheckedOut")
                Return True
            Else
                Log("License Checkout fail " & My.Resources.ProductID & " " & My.Resources.ProductLicenseVersion)

                ' Prefers the job's own error text; only when it is empty is the ReturnValues
                ' code turned into text by CommonLibrary.GetDescriptionForEnum.
                strReturnValue = Feature.GetErrorString(mvarJobHandle)
                strMsg = My.Resources.ProductID & "  " & oResManager.GetString("LicenseCheckoutFailed")
                If strReturnValue.Length > 0 Then
                    strMsg = strMsg & System.Environment.NewLine & oResManager.GetString("Errors") & strReturnValue
                Else
                    strMsg = strMsg & System.Environment.NewLine & oResManager.GetString("Errors") & CommonLibrary.GetDescriptionForEnum(RetVal)
                End If


            End If
        Catch e1 As Exception
            ' An exception replaces any partial message with the localized failure text plus
            ' the exception message, and the function still returns False.
            strMsg = oResManager.GetString("LicenseCheckoutFailed") & System.Environment.NewLine & e1.Message
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Processa la richiesta di rilascio licenza
    ''' </summary>
    ''' <returns>
    ''' True se la licenza è stata rilasciata senza problemi
    ''' </returns>
    Public Function LicenseCheckIn() As Boolean
        ' Calls SetJobHandle first, so calling it on an uninitialized instance creates a job
        ' just to check in; any exception gives False.
        Try
            SetJobHandle()
            CheckIn(mvarJobHandle, My.Resources.ProductID)

        Catch exc As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Checks in on the current mvarJobHandle without SetJobHandle and without catching
    ''' exceptions, unlike LicenseCheckIn.
    ''' </summary>
    Public Function LCheckIn()
        CheckIn(mvarJobHandle, My.Resources.ProductID)
    End Function


    ''' <summary>
    ''' Ritorna il seriale finale della licenza del prodotto
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    '''   Restituisce il seriale con cui ho fatto il checkout
    ''' </remarks>
    Public Function LicenseSerialNumber(Optional ByRef IsTrial As Boolean = False) As String

        ' In network mode the serial comes from the vendor string returned by a checkout of
        ' LicenseQuantity seats; no CheckIn follows here, unlike isPermanentNetworkLicense. In
        ' standalone mode it is the vendor data of the permanent standalone licence.
        Dim mvarNetworLicense As Boolean = Not oUtility.LockIsStandAlone
        SetJobHandle()
        Try
            If mvarNetworLicense Then
                Dim Encryption As IntPtr = IntPtr.Zero
                Dim bRetValue As Boolean = Feature.CheckOut(mvarJobHandle, My.Resources.ProductID, My.Resources.ProductLicenseVersion, _
                LicenseQuantity, Encryption) <> 0
                ' PtrToStringAnsi returns Nothing for a zero pointer, and VB compares Nothing
                ' equal to "", so a checkout that yields no string falls through to the final
                ' empty return.
                Dim encrySerial As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(Encryption)
                If encrySerial <> "" Then
                    ' Expects "type|serial": for " p | 12345 " the first field trims and
                    ' upper-cases to "P", giving IsTrial = False and returning "12345";
                    ' "T|999" gives IsTrial = True and "999"; a string with no "|" returns
                    ' empty and leaves IsTrial unchanged.
                    Dim serialSplited As String() = encrySerial.Split("|")
                    If serialSplited.Length > 1 Then
                        If serialSplited(0).Trim.ToUpper = "P" Then
                            IsTrial = False
                        Else
                            IsTrial = True
                        End If
                        Return serialSplited(1).Trim
                    Else
                        Return String.Empty
                    End If

                End If
            Else
                ' Returns empty when no permanent standalone licence exists; IsTrial is not
                ' set on this path.
                Dim seriale As String = String.Empty
                Dim objLicSpec As ProductLicenseSpecification = ActivationUtilityInst.GetPermanentSALicense()
                If Not objLicSpec Is Nothing Then
                    seriale = objLicSpec.GetVendorData
                End If
                Return seriale


            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Controlla Se il servizio è in esecuzione per determinare se il diskid in caso di licenza Standalone deve
    ''' fare riferimento a una licenza trial o a licenza permanente standalone o in caso di servizio attivo a licenza
    ''' trial o a licenza locale 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function isPermanentNetworkLicense() As Boolean
        ' Probes the licence by checking out and immediately checking in, so no seat stays
        ' held. It returns False only when the vendor string has at least two "|" fields and
        ' the first is not "P"; every other outcome, including an empty string or an
        ' exception, returns True. Example: "P|1" gives True, "T|1" gives False, "abc" gives
        ' True.
        SetJobHandle()
        Try
            Dim Encryption As IntPtr = IntPtr.Zero


            Dim bRetValue As Boolean = Feature.CheckOut(mvarJobHandle, My.Resources.ProductID, My.Resources.ProductLicenseVersion, _
                                                        LicenseQuantity, Encryption) <> 0

            Feature.CheckIn(mvarJobHandle, My.Resources.ProductID)
            Dim encrySerial As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(Encryption)
            If encrySerial <> "" Then
                Dim serialSplited As String() = encrySerial.Split("|")
                If serialSplited.Length > 1 Then
                    If serialSplited(0).Trim.ToUpper = "P" Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return True
                End If
            End If
            Return True
        Catch ex As Exception
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Falls back in order: the permanent standalone licence, then
    ''' GetProductLicenseSpecification(True), then GetProductLicenseSpecification(False), and
    ''' returns the entitlement id of the first one found, or empty. It does not call
    ''' SetJobHandle, so ActivationUtilityInst must already exist.
    ''' </summary>
    Public Function GetDiskID() As String
        Dim objLicSpec As ProductLicenseSpecification = ActivationUtilityInst.GetPermanentSALicense()
        If objLicSpec Is Nothing Then objLicSpec = ActivationUtilityInst.GetProductLicenseSpecification(True)
        If Not objLicSpec Is Nothing Then Return objLicSpec.GetEntitlementId
        objLicSpec = ActivationUtilityInst.GetProductLicenseSpecification(False)
        If Not objLicSpec Is Nothing Then Return objLicSpec.GetEntitlementId
        Return String.Empty
    End Function

    ''' <summary>
    ''' For standalone seats the authorization dialog runs first; if it fails, any message is
    ''' shown, a checkout is still attempted, and False is returned. Otherwise, and always in
    ''' network mode, a failed MDTools checkout returns False, showing a message only when
    ''' authorization also fails. The result is True only after a successful checkout.
    ''' </summary>
    Public Function MDToolsCheckLicense() As Boolean
        Log("CheckLicense")

        Try

            Dim strMsg As String = String.Empty


            Dim oNetwork As Boolean = Not oUtility.LockIsStandAlone
            If oNetwork = False Then
                Log("after ActivationUtilityInst.IsPermanentSALicenseExist")
                If Not AuthorizationRequired(strMsg) Then
                    Log("after AuthorizationRequired")
                    If strMsg.Trim <> String.Empty Then

                        MsgBox(strMsg, MsgBoxStyle.Critical, MsgboxCaption)
                    End If
                    MDToolsLicenseCheckOut(strMsg)
                    Log("after MDToolsLicenseCheckOut")

                    Return False
                End If
            End If
            If Not MDToolsLicenseCheckOut(strMsg) Then
                If Not AuthorizationRequired(strMsg) Then
                    If strMsg.Trim <> String.Empty Then
                        MsgBox(strMsg, MsgBoxStyle.Critical, MsgboxCaption)
                    End If
                    Return False
                Else
                    Return False
                End If
            End If

        Catch ex As Exception

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Initializes through ClassInitialize2 when the current mode has no handle, then checks
    ''' out one seat on JobHandle2. Messages use fixed English text instead of resource strings.
    ''' </summary>
    Private Function MDToolsLicenseCheckOut(ByRef strMsg As String) As Boolean
        If Not IsInitialized() Then
            ClassInitialize2()
        End If
        Try
            Dim RetVal As ReturnValues
            Dim strReturnValue As String
            Dim Encryption As IntPtr = IntPtr.Zero
            RetVal = Feature.CheckOut(JobHandle2, My.Resources.ProductID, My.Resources.ProductLicenseVersion, 1, Encryption)
            If RetVal = ReturnValues.success Then
                strMsg = My.Resources.ProductID & "  license checked out ." & My.Resources.ProductID & " " & My.Resources.ProductLicenseVersion
                Return True
            Else
                strReturnValue = Feature.GetErrorString(JobHandle2)
                strMsg = My.Resources.ProductID & "  license checkout failed." & My.Resources.ProductID & " " & My.Resources.ProductLicenseVersion
                If strReturnValue.Length > 0 Then
                    strMsg = strMsg & System.Environment.NewLine & "Error! " & strReturnValue
                Else
                    strMsg = strMsg & System.Environment.NewLine & "Error! " & CommonLibrary.GetDescriptionForEnum(RetVal)
                End If

            End If
        Catch e1 As Exception
            strMsg = "License checkout Failed." & System.Environment.NewLine & e1.Message
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Same sequence as ClassInitialize, except the network flag is fixed at True, so the job
    ''' is always configured for the licence server at oUtility's trimmed port@computer
    ''' regardless of LockIsStandAlone.
    ''' </summary>
    Public Function MDToolsClassInitialize() As Boolean
        Try
            If SharedJobHandle = IntPtr.Zero Or Not mvarUseSharedJob Then
                'Se non è condiviso il job handle
                'oppure se è condiviso ma non ancora inizializzato

                'imposta se usare la licenza standalone oppure network
                'usa il tipo di licenza specificato
                Dim bNetworklType As Boolean = True
                Try

                    'inizializza il sistema
                    InitializeHandle(mvarInitHandle)


                Catch ex As Exception
                End Try
                'crea il job handle
                CreateJob(mvarJobHandle)

                'creo gestore delle attività per il centro licenze
                ActivationUtilityInst = New ActivationUtility

                'imposta alcune propiretà dell'oggetto LicenseCheck
                'come nome del prodotto, versione...
                SetAttrForLicenseType(mvarJobHandle, bNetworklType, True, ActivationUtilityInst)

                If bNetworklType Then
                    'se usa un server
                    'imposta un tipo di comunicazione ai centri licenze
                    ActivationUtilityInst.CommunicationType = CommunicationTypes.licenseServer

                    'imposta le proprietà del job usando la porta del server
                    SetAttribute(mvarJobHandle, oUtility.LockServerPort.Trim() & "@" & oUtility.LockComputerName.Trim())
                Else

                    SetAttribute(mvarJobHandle, String.Empty)
                End If

                If (UseSharedJob) Then
                    'se usa un jobHandle condiviso lo inizializza
                    SharedJobHandle = mvarJobHandle
                End If
            Else
                'In tutti gli altri casi mi comporto in modo veloce se SharedJob = True
                ActivationUtilityInst = New ActivationUtility
                mvarJobHandle = SharedJobHandle
            End If

        Catch exc As Exception

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Does not call SetJobHandle before reading ActivationUtilityInst, so an initialization
    ''' call must come first; if the object is missing, the exception is caught and the result
    ''' is False.
    ''' </summary>
    Public Function CheckLicense() As Boolean

        Try

            Dim strMsg As String = String.Empty


            Dim oNetwork As Boolean = Not oUtility.LockIsStandAlone
            Log("oNetwork in CheckLicense " & oNetwork)

            ' A standalone install without a permanent licence goes through the authorization
            ' dialog only. If that succeeds, True is returned with no checkout; if it fails,
            ' the message is shown and a checkout is attempted just to fill strMsg before
            ' returning False.
            If oNetwork = False Then
                If Not ActivationUtilityInst.IsPermanentSALicenseExist() Then
                    If Not AuthorizationRequired(strMsg) Then
                        Log("AuthorizationRequired")
                        If strMsg.Trim <> String.Empty Then

                            MsgBox(strMsg, MsgBoxStyle.Critical, MsgboxCaption)
                        End If

                        LicenseCheckOut(strMsg)

                        Return False
                    End If
                    Return True
                End If
            End If
            Log("CheckLicense " & oNetwork)

            ' Network installs, and standalone installs with a permanent licence, must check
            ' out. If the checkout fails but the authorization dialog then succeeds, the
            ' function still returns True without retrying the checkout.
            If Not LicenseCheckOut(strMsg) Then
                Log("CheckLicense Before AuthorizationRequired")
                If Not AuthorizationRequired(strMsg) Then
                    Log("CheckLicense Before AuthorizationRequired False " & strMsg)
                    If strMsg.Trim <> String.Empty Then
                        MsgBox(strMsg, MsgBoxStyle.Critical, MsgboxCaption)
                    End If


                    Return False
                End If
            End If


        Catch ex As Exception

            Return False
        End Try
        Log("CheckLicense = TRUE")

        Return True
    End Function

    ''' <summary>
    ''' Checkout only: no authorization dialog and no message box, so the caller must show
    ''' strMsg itself.
    ''' </summary>
    Public Function CheckLicenseOnCommandRun(ByRef strMsg As String) As Boolean
        Log("CheckLicenseOnCommandRun")

        If Not LicenseCheckOut(strMsg) Then
            Return False

        End If

        Return True
    End Function


#Region "Borrow Applications"
    ''' <summary>
    '''   Returns the version number Of the highest grant appication from the available 
    '''   licenses Of this product
    ''' </summary>
    ''' <remarks></remarks>
    Function GetAvailableVersionForBorrowing() As String
        ' Asks FetchLicenseInfo for the current licences and, if it succeeds, parses
        ' CurrentVersion as "~"-separated records of "version|a|b". Only records where a is
        ' greater than b count, and the smallest version by string comparison among them is
        ' kept. Example: "2020|5|2~2019|3|3~" skips the empty record and 2019 (3 is not
        ' greater than 3) and returns "2020". With no qualifying record, or if the fetch
        ' fails, ProductLicenseVersion is returned; CInt throws on non-numeric fields and
        ' nothing here catches it.
        Dim FullfillmentId As String = My.Resources.ProductID
        Dim LicenseVersion As String = My.Resources.ProductLicenseVersion.Trim
        Dim FeaturesCheckedOut, FeaturesAvailable As Integer
        Dim CurrentVersion As String = String.Empty

        If FetchLicenseInfo(JobHandle, FullfillmentId, LicenseVersion, FeaturesCheckedOut, _
                            FeaturesAvailable, CurrentVersion) Then
            Dim FirstTime As Boolean = True
            If CurrentVersion Is String.Empty Then Return LicenseVersion

            Dim splitVersion() As String = CurrentVersion.Split("~")
            For i As Integer = 0 To splitVersion.Length - 1
                If splitVersion(i) Is String.Empty Then Continue For
                Dim splitData() As String = splitVersion(i).Split("|")

                If splitData.Length < 3 Then Continue For
                If CInt(splitData(1)) <= CInt(splitData(2)) Then Continue For
                If FirstTime Then
                    LicenseVersion = splitData(0)
                    FirstTime = False
                ElseIf LicenseVersion > splitData(0) Then
                    LicenseVersion = splitData(0)
                End If
            Next i
        End If
        Return LicenseVersion
    End Function

    Function DoBorrow(ByVal BorrowDate As Date) As Boolean

        ' Dates before today, or more than 30 days ahead, are rejected with the maximum-period
        ' message; anything in between proceeds.
        If Not (BorrowDate < Now.Date) AndAlso (BorrowDate - Now.Date).Days <= 30 Then
            Dim VersionToBorrow As String = GetAvailableVersionForBorrowing()
            ' When the version to borrow differs from this product's own licence version, the
            ' user must confirm; Cancel aborts before anything is borrowed.
            If Not VersionToBorrow = My.Resources.ProductLicenseVersion Then
                If MsgBox(
                  "HyDraw CAD" & My.Resources.ProductLicenseVersion & " " & oResManager.GetString("LicenseIsNotAvailable") & vbCrLf &
                  oResManager.GetString("AreYouSureYouWantToBorrowHyDrawCAD") & VersionToBorrow & " " & oResManager.GetString("LicenseMsg"),
                  MsgBoxStyle.OkCancel, MsgboxCaption) = MsgBoxResult.Cancel Then
                    Return False
                End If
            End If
            Dim borrowInfo As String = String.Empty
            ' Only the date part is passed, and borrowInfo carries the error text shown when
            ' borrowing fails.
            If ActivationUtilityInst.BorrowLicense(BorrowDate.Date, VersionToBorrow, borrowInfo) Then
                Return True
            Else
                MsgBox(oResManager.GetString("Errors") & Environment.NewLine & borrowInfo, MsgBoxStyle.Critical, MsgboxCaption)
            End If
        Else
            MsgBox(oResManager.GetString("MaximumBorrowPeriod") & 30 & " " & oResManager.GetString("DaysExceeded"), MsgBoxStyle.Information, MsgboxCaption)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when a borrowed product is found with a non-empty fulfillment id and
    ''' ReturnBorrowLicense succeeds. BorrowedDate and BorrowedProduct are filled for the caller
    ''' by GetBorrowedProduct, with BorrowedProduct preset to the product's licence version. No
    ''' message is shown when nothing is borrowed.
    ''' </summary>
    Function DoReturn(ByRef BorrowedDate As String, ByRef BorrowedProduct As String) As Boolean
        Dim fulfillmentId As String = String.Empty

        'imposta la licenza a quella effettivamente ottenuta con il checkout

        BorrowedProduct = My.Resources.ProductLicenseVersion

        If ActivationUtilityInst.GetBorrowedProduct(fulfillmentId, BorrowedDate, BorrowedProduct) Then
            If fulfillmentId <> "" Then
                Dim returnInfo As String = String.Empty
                If ActivationUtilityInst.ReturnBorrowLicense(fulfillmentId, returnInfo) Then
                    Return True
                Else
                    ' Shows the server's return text when there is one, otherwise a generic
                    ' localized error.
                    If returnInfo <> String.Empty Then
                        MsgBox(oResManager.GetString("Error") & " " & returnInfo, MsgBoxStyle.Critical, MsgboxCaption)
                    Else
                        MsgBox(oResManager.GetString("ErrorOccurredWhileReturningTheLicense"), MsgBoxStyle.Critical, MsgboxCaption)
                    End If

                End If
            End If
        End If
        Return False
    End Function
#End Region


#Region "Authorization"


    ''' <summary>
    ''' Processa la richiesta di autorizzazione della licenza
    ''' </summary>
    ''' <returns>
    ''' True se la licenza è stata registrata senza problemi
    ''' </returns>
    Function AuthorizationRequired(ByRef strMsg As String) As Boolean


        ' The resource manager must be handed to LicenseAuthorization before the form is
        ' built. A valid permanent licence short-circuits to True without showing the dialog;
        ' otherwise Cancel gives False and any other dialog result gives True. Exceptions put
        ' their message in strMsg and give False.
        Try
            Call LicenseAuthorization.SetResourceManager(oResManager)
            Dim oForm As New LicenseAuthorization(ActivityModes.Activation, False)
            Log("Before oForm.HasValidPermanentLicense")
            If oForm.HasValidPermanentLicense Then
                Log("HasValidPermanentLicense=true")
                oForm = Nothing
                Return True
            End If
            If oForm.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                oForm = Nothing
                Return False
            Else
                oForm = Nothing
                Return True
            End If
        Catch exc As Exception
            strMsg = exc.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Uses a fresh ActivationUtility, replacing the field without disposing the previous one,
    ''' and disposes it after the reset. Afterwards the field still refers to this disposed
    ''' instance, and SetJobHandle recreates the object only when the field is Nothing.
    ''' </summary>
    Public Sub ResetTrialASR()
        ActivationUtilityInst = New ActivationUtility
        ActivationUtilityInst.ResetTrialASR()
        ActivationUtilityInst.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Guards Dispose so repeated calls do nothing more.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' Only records that disposal happened; releasing the licensing handles is left to
    ''' ClassUnInitialize.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Lazy initialization used by most licence calls: an instance without a handle adopts
    ''' SharedJobHandle when one exists, otherwise runs ClassInitialize. An instance that
    ''' already holds a handle keeps it even if the shared one has since changed.
    ''' </summary>
    Private Sub SetJobHandle()
        If mvarJobHandle = IntPtr.Zero Then
            If SharedJobHandle = IntPtr.Zero Then
                ClassInitialize()
            Else
                mvarJobHandle = SharedJobHandle
            End If

        End If
        ' Covers the case where a handle was adopted from the shared job but this instance
        ' never created its ActivationUtility.
        If ActivationUtilityInst Is Nothing Then ActivationUtilityInst = New ActivationUtility
    End Sub

    ' Questo codice è aggiunto da IntelliSense per implementare in modo corretto il modello dispose.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
