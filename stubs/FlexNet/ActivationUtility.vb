' Stands in for the licensing runtime's activation side and the licence server behind it
' (trusted storage, trial, activation, borrowing). It always refuses: no trial, activation,
' borrow or return succeeds and no licence record exists; a request file may be generated, but a
' response is never accepted. Each refusal carries a runtime error message.
Imports System.Text
Imports System.Xml

Public Enum CommunicationTypes
    none
    licenseServer
    operationsServer
End Enum

Public Enum TrustFlags
    none
    fullyTrusted
End Enum

Public Enum FulfillmentTypes
    trial
    publisherActivation
End Enum

Public Delegate Sub StatusCallback(ByVal status As String)

''' <summary>
''' Thrown by LocalActivate when the trial cannot be started.
''' </summary>
Public Class ActivateTrialLicException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' A licence record in trusted storage. The refusing runtime holds none, so none is handed out.
''' </summary>
Public Class ProductLicenseSpecification
    Private ReadOnly mFulfillmentId, mEntitlementId, mVendorData As String
    Private ReadOnly mFulfillmentType As FulfillmentTypes
    Private ReadOnly mTrustFlags As TrustFlags
    Private ReadOnly mExpired As Boolean

    Friend Sub New(ByVal fulfillmentId As String, ByVal entitlementId As String, ByVal vendorData As String, ByVal fulfillmentType As FulfillmentTypes, ByVal trust As TrustFlags, ByVal expired As Boolean)
        mFulfillmentId = fulfillmentId
        mEntitlementId = entitlementId
        mVendorData = vendorData
        mFulfillmentType = fulfillmentType
        mTrustFlags = trust
        mExpired = expired
    End Sub

    Public Function GetFulfillmentId() As String
        Return mFulfillmentId
    End Function

    Public Function GetEntitlementId() As String
        Return mEntitlementId
    End Function

    Public Function GetVendorData() As String
        Return mVendorData
    End Function

    Public Function GetFulfillmentType() As FulfillmentTypes
        Return mFulfillmentType
    End Function

    Public Function GetTrustFlags() As TrustFlags
        Return mTrustFlags
    End Function

    Public Function IsProductLicenseExpired() As Boolean
        Return mExpired
    End Function
End Class

''' <summary>
''' Trial, activation, repair, transfer and borrowing against trusted storage or a licence server.
''' Trusted storage is empty and every request is refused with a message.
''' </summary>
Public Class ActivationUtility
    Implements IDisposable

    Private mStatusCallback As StatusCallback

    Public Property CommunicationType As CommunicationTypes = CommunicationTypes.none

    ''' <summary>
    ''' The licence server as "port@host".
    ''' </summary>
    Public Property ActivationServer As String = String.Empty

    ''' <summary>
    ''' The licence record in trusted storage, one field a line; empty, as there is none.
    ''' </summary>
    Public ReadOnly Property TrustedStorageContents As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Expiry of the trial or term licence; empty, as there is none.
    ''' </summary>
    Public ReadOnly Property Expiration As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' -1 when a licence record in trusted storage is broken; 0, as there is no record.
    ''' </summary>
    Public ReadOnly Property IsRepairNeeded As Integer
        Get
            Return 0
        End Get
    End Property

    Public Sub SetStatusCallback(ByVal callback As StatusCallback)
        mStatusCallback = callback
    End Sub

    Private Sub Report(ByVal status As String)
        If mStatusCallback IsNot Nothing Then mStatusCallback(status)
    End Sub

    Public Function IsTrialLicense() As Boolean
        Return False
    End Function

    Public Function IsPermanentSALicenseExist() As Boolean
        Return False
    End Function

    Public Function IsNewerVersionSALicense() As Boolean
        Return False
    End Function

    Public Function IsProductActivated() As Boolean
        Return False
    End Function

    Public Function GetPermanentSALicense() As ProductLicenseSpecification
        Return Nothing
    End Function

    Public Function GetProductLicenseSpecification(ByVal validOnly As Boolean) As ProductLicenseSpecification
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the dictionary with the contact details and key stored with the licence record; with
    ''' no record it stays empty.
    ''' </summary>
    Public Sub GetVendorDictionary(ByVal vendorDictionary As Dictionary(Of String, String), ByVal isActivation As Boolean)
        vendorDictionary.Clear()
    End Sub

    ''' <summary>
    ''' Starts the trial. Refused: the trial counts as used up.
    ''' </summary>
    Public Sub LocalActivate()
        Dim message As String = "The licensing runtime refused the trial: no trial licence is available on this computer."
        Report(message)
        Throw New ActivateTrialLicException(message)
    End Sub

    ''' <summary>
    ''' Clears the trial's activation record; there is none to clear.
    ''' </summary>
    Public Sub ResetTrialASR()
    End Sub

    Public Function BorrowLicense(ByVal untilDate As Date, ByVal version As String, ByRef errorMessage As String) As Boolean
        errorMessage = ServerName() & " refused to lend version " & version & " until " & untilDate.ToShortDateString() & ": no licence is available to borrow."
        Report(errorMessage)
        Return False
    End Function

    ''' <summary>
    ''' The licence borrowed onto this computer; nothing is ever borrowed.
    ''' </summary>
    Public Function GetBorrowedProduct(ByRef fulfillmentId As String, ByRef borrowedDate As String, ByRef version As String) As Boolean
        fulfillmentId = String.Empty
        Return False
    End Function

    Public Function ReturnBorrowLicense(ByVal fulfillmentId As String, ByRef errorMessage As String) As Boolean
        errorMessage = ServerName() & " refused the return of " & fulfillmentId & ": no borrowed licence is held on this computer."
        Report(errorMessage)
        Return False
    End Function

    ''' <summary>
    ''' Applies an authorization response. Never accepted.
    ''' </summary>
    Public Function ProcessResponse(ByVal response As String, ByRef message As String) As Boolean
        message = "The licensing runtime refused the authorization response: it answers no request made on this computer."
        Report(message)
        Return False
    End Function

    Public Sub DeleteTrialAndOldVersionFulfilmentRecords()
    End Sub

    Public Sub DeleteFulfilmentRecord()
    End Sub

    Public Function GenerateActivationRequest(ByVal vendorDictionary As Dictionary(Of String, String)) As String
        Return BuildRequest("Activation", vendorDictionary)
    End Function

    Public Function GenerateRepairRequest(ByVal vendorDictionary As Dictionary(Of String, String)) As String
        Return BuildRequest("Repair", vendorDictionary)
    End Function

    Public Function GenerateReturnRequest(ByVal vendorDictionary As Dictionary(Of String, String)) As String
        Return BuildRequest("Return", vendorDictionary)
    End Function

    ''' <summary>
    ''' A request file for the publisher: its kind, when it was made, and the contact details and
    ''' key the user entered. It grants nothing by itself. It declares utf-8, the encoding the
    ''' wizard writes the file in (a string builder would otherwise make the writer declare utf-16).
    ''' </summary>
    Private Function BuildRequest(ByVal kind As String, ByVal vendorDictionary As Dictionary(Of String, String)) As String
        Dim text As New StringBuilder
        Using writer As XmlWriter = XmlWriter.Create(text, New XmlWriterSettings With {.Indent = True})
            writer.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8""")
            writer.WriteStartElement("LicenseRequest")
            writer.WriteAttributeString("type", kind)
            writer.WriteAttributeString("created", Date.UtcNow.ToString("o"))
            For Each entry As KeyValuePair(Of String, String) In vendorDictionary
                writer.WriteStartElement("Data")
                writer.WriteAttributeString("name", entry.Key)
                writer.WriteString(entry.Value)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        End Using
        Return text.ToString()
    End Function

    Private Function ServerName() As String
        If ActivationServer Is Nothing OrElse ActivationServer.Trim("@"c, " "c) = String.Empty Then Return "The licence server"
        Return "Licence server " & ActivationServer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mStatusCallback = Nothing
    End Sub
End Class
