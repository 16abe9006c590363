Imports System.ServiceModel

''' <summary>
''' Tells the user what went wrong in a call to one of the program's web services: the fault the
''' service sent back, a service that could not be reached or did not answer, or a broken
''' connection, each with the error's own message.
''' </summary>
Public Class HyDrawException

    Private Const MessageCaption As String = "HyDraw CAD"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Shows the error in a message box. With ReThrow False the caller carries on after the
    ''' message (the ERP client then returns its empty result); with True the same exception is
    ''' passed on to the caller once the user has seen it.
    ''' </summary>
    Public Sub ProcessServiceException(ByVal Ex As Exception, ByVal ReThrow As Boolean)
        MessageBox.Show(DescribeServiceError(Ex), MessageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        If ReThrow Then
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Ex).Throw()
        End If
    End Sub

    Private Shared Function DescribeServiceError(ByVal Ex As Exception) As String
        Dim text As String
        If TypeOf Ex Is FaultException Then
            text = "The service reported an error: " & Ex.Message
        ElseIf TypeOf Ex Is EndpointNotFoundException Then
            text = "The service could not be reached: " & Ex.Message
        ElseIf TypeOf Ex Is TimeoutException Then
            text = "The service did not answer in time: " & Ex.Message
        ElseIf TypeOf Ex Is Security.MessageSecurityException Then
            text = "The service refused the connection's credentials: " & Ex.Message
        ElseIf TypeOf Ex Is CommunicationException Then
            text = "Communication with the service failed: " & Ex.Message
        Else
            text = Ex.Message
        End If
        If Ex.InnerException IsNot Nothing AndAlso Ex.InnerException.Message <> Ex.Message Then
            text &= Environment.NewLine & Ex.InnerException.Message
        End If
        Return text
    End Function
End Class
