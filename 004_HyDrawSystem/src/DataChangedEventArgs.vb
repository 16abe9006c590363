''' <summary>
''' Adds the changed object to the inherited property-change data; ObjectChanged stays Nothing until
''' a caller sets it.
''' </summary>
Public Class ObjectPropertyChangedEventArgs
    Inherits PropertyValueChangedEventArgs
    Sub New()
        MyBase.New()
    End Sub
    Private Comp = Nothing
    Public Property ObjectChanged As Object
        Get
            Return Comp
        End Get
        Set(ByVal value As Object)
            Comp = value

        End Set
    End Property

End Class

''' <summary>
''' Adds the changed object to the display-state data, so handlers get the object, the display
''' property and its previous state together.
''' </summary>
Public Class ObjectDiaplayStateChangedEventArgs
    Inherits DiaplayStateChangedEventArgs
    Sub New()
        MyBase.New()
    End Sub
    Private Comp = Nothing
    Public Property ObjectChanged As Object
        Get
            Return Comp
        End Get
        Set(ByVal value As Object)
            Comp = value

        End Set
    End Property

End Class

''' <summary>
''' Adds the changed object to the inherited accessory-change data, as the other wrappers do.
''' </summary>
Public Class ObjectAccesryChangedEventArgs
    Inherits AccesryPropertyChangedEventArgs
    Sub New()
        MyBase.New()
    End Sub
    Private Comp = Nothing
    Public Property ObjectChanged As Object
        Get
            Return Comp
        End Get
        Set(ByVal value As Object)
            Comp = value

        End Set
    End Property

End Class

''' <summary>
''' Holds which display property changed and the state it had before.
''' </summary>
Public Class DiaplayStateChangedEventArgs

    Private stroldValue As DisplayState
    Private strNewvalue As DisplayState

    ''' <summary>
    ''' Stays Nothing until PropertyChanged is assigned, so handlers should check it before use.
    ''' </summary>
    Private PropDisplaySpec As DisplayPropertySpec = Nothing
    Sub New()

    End Sub
    Public Property PropertyChanged As DisplayPropertySpec
        Get
            Return PropDisplaySpec
        End Get
        Set(value As DisplayPropertySpec)
            PropDisplaySpec = value
        End Set
    End Property
    ''' <summary>
    ''' Keeps the default DisplayState value if never assigned.
    ''' </summary>
    Public Property OldValue As DisplayState
        Get
            Return stroldValue
        End Get
        Set(value As DisplayState)
            stroldValue = value
        End Set
    End Property

End Class
