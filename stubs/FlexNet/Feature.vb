' Stands in for the licensing runtime and the licence server behind it (the job, checkout,
' checkin, error-string and licence-info calls). It always refuses: no checkout succeeds and no
' licence information is returned; each refusal leaves a runtime error message on the job.
Imports System.ComponentModel

''' <summary>
''' Jobs of the licensing runtime. Handles are real, non-zero and tracked until freed; a job
''' remembers its licence type and server, and the message of its last refusal.
''' </summary>
Public Class Feature

    Public Enum ReturnValues
        <Description("The request succeeded.")> success = 0
        <Description("The licensing runtime refused the request.")> failed = 1
    End Enum

    Private Class JobState
        Public IsNetwork As Boolean
        Public Server As String = String.Empty
        Public LastError As String = String.Empty
    End Class

    Private Shared ReadOnly Jobs As New Dictionary(Of IntPtr, JobState)
    Private Shared ReadOnly InitHandles As New HashSet(Of IntPtr)
    Private Shared LastHandle As Integer = &H1000

    Private Shared Function NewHandle() As IntPtr
        Return New IntPtr(Threading.Interlocked.Increment(LastHandle))
    End Function

    Private Shared Function GetJob(ByVal job As IntPtr) As JobState
        SyncLock Jobs
            Dim state As JobState = Nothing
            Jobs.TryGetValue(job, state)
            Return state
        End SyncLock
    End Function

    Public Shared Sub InitializeHandle(ByRef handle As IntPtr)
        handle = NewHandle()
        SyncLock Jobs
            InitHandles.Add(handle)
        End SyncLock
    End Sub

    Public Shared Sub CleanupHandle(ByVal handle As IntPtr)
        SyncLock Jobs
            InitHandles.Remove(handle)
        End SyncLock
    End Sub

    Public Shared Sub CreateJob(ByRef job As IntPtr)
        job = NewHandle()
        SyncLock Jobs
            Jobs(job) = New JobState
        End SyncLock
    End Sub

    Public Shared Sub FreeJob(ByVal job As IntPtr)
        SyncLock Jobs
            Jobs.Remove(job)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the job up for a network (licence server) or a standalone (trusted storage) licence and
    ''' puts the activation utility on the same footing. ForCheckout is True when a licence check
    ''' sets the job up and False when the settings dialog only switches the mode; both are
    ''' recorded alike.
    ''' </summary>
    Public Shared Sub SetAttrForLicenseType(ByVal job As IntPtr, ByVal isNetwork As Boolean, ByVal ForCheckout As Boolean, ByVal utility As ActivationUtility)
        Dim state As JobState = GetJob(job)
        If state IsNot Nothing Then
            state.IsNetwork = isNetwork
            If Not isNetwork Then state.Server = String.Empty
        End If
        If utility IsNot Nothing Then
            utility.CommunicationType = If(isNetwork, CommunicationTypes.licenseServer, CommunicationTypes.none)
        End If
    End Sub

    ''' <summary>
    ''' Points the job at a licence server given as "port@host"; an empty string means the
    ''' standalone licence in trusted storage.
    ''' </summary>
    Public Shared Sub SetAttribute(ByVal job As IntPtr, ByVal server As String)
        Dim state As JobState = GetJob(job)
        If state Is Nothing Then Return
        state.Server = If(server, String.Empty).Trim
        state.IsNetwork = state.Server <> String.Empty
    End Sub

    ''' <summary>
    ''' Always refused: no seat is granted and no vendor string is returned.
    ''' </summary>
    Public Shared Function CheckOut(ByVal job As IntPtr, ByVal feature As String, ByVal version As String, ByVal quantity As Integer, ByRef vendorString As IntPtr) As ReturnValues
        vendorString = IntPtr.Zero
        Refuse(job, feature, version)
        Return ReturnValues.failed
    End Function

    ''' <summary>
    ''' Nothing is ever checked out, so there is no seat to give back.
    ''' </summary>
    Public Shared Function CheckIn(ByVal job As IntPtr, ByVal feature As String) As ReturnValues
        Return ReturnValues.failed
    End Function

    ''' <summary>
    ''' The message of the job's last refusal; empty for a job that was never refused.
    ''' </summary>
    Public Shared Function GetErrorString(ByVal job As IntPtr) As String
        Dim state As JobState = GetJob(job)
        If state Is Nothing Then Return "Invalid job handle."
        Return state.LastError
    End Function

    ''' <summary>
    ''' Always refused: no seats in use or in total and no version details.
    ''' </summary>
    Public Shared Function FetchLicenseInfo(ByVal job As IntPtr, ByVal feature As String, ByVal version As String, ByRef used As Integer, ByRef total As Integer, ByRef details As String) As Boolean
        used = 0
        total = 0
        details = String.Empty
        Refuse(job, feature, version)
        Return False
    End Function

    Private Shared Sub Refuse(ByVal job As IntPtr, ByVal feature As String, ByVal version As String)
        Dim state As JobState = GetJob(job)
        If state Is Nothing Then Return
        If state.IsNetwork Then
            state.LastError = "Licence server " & state.Server & " refused feature """ & feature & """ version " & version & ": no licence is available."
        Else
            state.LastError = "No licence for feature """ & feature & """ version " & version & " in trusted storage: the product is not activated on this computer."
        End If
    End Sub
End Class

Public Class CommonLibrary
    ''' <summary>
    ''' The Description attribute of an enum value, or its name when it has none.
    ''' </summary>
    Public Shared Function GetDescriptionForEnum(ByVal value As [Enum]) As String
        Dim field As Reflection.FieldInfo = value.GetType().GetField(value.ToString())
        If field IsNot Nothing Then
            Dim description As DescriptionAttribute = CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute)
            If description IsNot Nothing Then Return description.Description
        End If
        Return value.ToString()
    End Function
End Class
