''' <summary>
''' Raised while nets are built or read when the selection cannot give a valid net list (a port with
''' several lines, a missing or duplicate item ID, symbols without lines). The message is shown to
''' the user; ErrorID tells the kind.
''' </summary>
Public Class CreateNetException
    Inherits System.Exception

    Private ReadOnly mErrorID As CNetList.NetListErrorID

    Public Sub New(ByVal Message As String, ByVal ErrorID As CNetList.NetListErrorID)
        MyBase.New(Message)
        mErrorID = ErrorID
    End Sub

    Public ReadOnly Property ErrorID As CNetList.NetListErrorID
        Get
            Return mErrorID
        End Get
    End Property
End Class
