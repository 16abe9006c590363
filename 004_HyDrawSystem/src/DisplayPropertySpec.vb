Public Class DisplayPropertySpec
    Public Event DisplayStateChanged(ByVal Sender As Object, ByVal e As DiaplayStateChangedEventArgs)
    Private strInternalName As String, strDisplayName As String, strValue As String
    ''' <summary>
    ''' dsInitialValue keeps the state given at construction, or set through InitalValue,
    ''' separate from dsVisible, which Visible changes.
    ''' </summary>
    Private dsVisible As DisplayState, dsInitialValue As DisplayState, dsValue As String
    Private IsDesignProp As Boolean
    Public Property IsDesignProperty() As Boolean
        Get
            Return IsDesignProp
        End Get
        Set(ByVal Value As Boolean)
            IsDesignProp = Value
        End Set
    End Property
    ''' <summary>
    ''' Maps the Boolean to Show or Hide and gives the current and initial state the same value,
    ''' so they agree until Visible is first assigned.
    ''' </summary>
    Public Sub New(ByVal InternalName As String, ByVal DisplayName As String, ByVal Visible As Boolean)
        strInternalName = InternalName
        strDisplayName = DisplayName
        If Visible = True Then
            dsVisible = DisplayState.Show
            dsInitialValue = DisplayState.Show
        Else
            dsVisible = DisplayState.Hide
            dsInitialValue = DisplayState.Hide
        End If

    End Sub
    Friend Property Value() As String
        Get
            Return strValue
        End Get
        Set(ByVal Val As String)
            strValue = Val
        End Set
    End Property
    Friend Property InitalValue() As DisplayState
        Get
            Return dsInitialValue
        End Get
        Set(ByVal Val As DisplayState)
            dsInitialValue = Val
        End Set
    End Property
    Public Property Visible() As DisplayState
        Get
            Return dsVisible
        End Get
        Set(ByVal Value As DisplayState)
            ' OldValue is captured before dsVisible is overwritten, and the new value is read
            ' from the spec itself through PropertyChanged. The event is raised on every
            ' assignment, even when the value is unchanged.
            Dim ds As New DiaplayStateChangedEventArgs
            ds.OldValue = dsVisible
            ds.PropertyChanged = Me
            dsVisible = Value
            RaiseEvent DisplayStateChanged(Me, ds)
        End Set
    End Property
    ''' <summary>
    ''' This is the key DisplayProperties matches on in its lookups, so changing it changes
    ''' which name finds this spec.
    ''' </summary>
    Public Property InternalName() As String
        Get
            Return strInternalName
        End Get
        Set(ByVal Value As String)
            strInternalName = Value
        End Set
    End Property
    Public Property DispalyName() As String
        Get
            Return strDisplayName
        End Get
        Set(ByVal Value As String)
            strDisplayName = Value
        End Set
    End Property
    ''' <summary>
    ''' Returning the display name means lists and grids that show the object as text use that
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return strDisplayName

    End Function
End Class
