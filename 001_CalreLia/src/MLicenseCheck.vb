''' <summary>
''' What the licence check, the licence manager and the authorization wizard share: the licence
''' lock settings (oUtility), the log, DPI scaling of form sizes, the product's display name, the
''' licensing runtime's status callback, and the modes and states of a licence.
''' </summary>
Public Module MLicenseCheck

    ''' <summary>
    ''' What the authorization wizard is opened for: a new activation, a repair of a broken
    ''' licence, a transfer (return) of this computer's licence, or the renewal of a term licence.
    ''' </summary>
    Public Enum ActivityModes
        Activation
        Repair
        RReturn
        Renew
    End Enum

    Public Enum LicenseType
        None
        Permanent
        Trial
        Subscrption
    End Enum

    Public Enum LicenseStatus
        Valid
        Broken
        Expired
    End Enum

    ''' <summary>
    ''' Standalone or network licence and the licence server, kept in the user's settings.
    ''' </summary>
    Public ReadOnly oUtility As New LicenseLockSettings

    Private ReadOnly LogFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "HyDrawLicense.log")

    ''' <summary>
    ''' Appends a time-stamped line to HyDrawLicense.log in the temporary folder; a log that cannot
    ''' be written never stops the licence check.
    ''' </summary>
    Public Sub Log(ByVal message As String)
        Try
            IO.File.AppendAllText(LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Scales a size laid out for 96 DPI to the DPI the form is shown at.
    ''' </summary>
    Public Function ChangeDimValueAccordingToDPI(ByVal value As Integer, ByVal frm As Form) As Integer
        Using g As Graphics = frm.CreateGraphics()
            Return CInt(Math.Round(value * g.DpiX / 96.0F))
        End Using
    End Function

    ''' <summary>
    ''' The name shown for a licensed feature: this product's feature id gives the product's name,
    ''' any other id is shown as it is.
    ''' </summary>
    Public Function GetProductDisplayName(ByVal productId As String) As String
        If String.Equals(productId.Trim, My.Resources.ProductID, StringComparison.OrdinalIgnoreCase) Then Return "HyDraw CAD"
        Return productId
    End Function

    ''' <summary>
    ''' Receives the licensing runtime's progress and error reports and writes them to the log.
    ''' </summary>
    Public Sub MStatusCallback(ByVal status As String)
        Log("Licensing runtime: " & status)
    End Sub
End Module

''' <summary>
''' The licence lock settings. Each change is saved in the user's settings at once, so it holds
''' whichever dialog made it.
''' </summary>
Public Class LicenseLockSettings

    Public Property LockIsStandAlone() As Boolean
        Get
            Return My.Settings.LockIsStandAlone
        End Get
        Set(ByVal value As Boolean)
            My.Settings.LockIsStandAlone = value
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' Host name or IP address of the licence server.
    ''' </summary>
    Public Property LockComputerName() As String
        Get
            Return If(My.Settings.LockComputerName, String.Empty)
        End Get
        Set(ByVal value As String)
            My.Settings.LockComputerName = value
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' Port of the licence server; "0" when none has been set.
    ''' </summary>
    Public Property LockServerPort() As String
        Get
            Return If(My.Settings.LockServerPort, String.Empty)
        End Get
        Set(ByVal value As String)
            My.Settings.LockServerPort = value
            My.Settings.Save()
        End Set
    End Property
End Class
