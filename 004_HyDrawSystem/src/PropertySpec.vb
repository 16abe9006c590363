Imports VestLocalization

''' <summary>
''' Holds one property's state in private fields behind plain properties. Only Value, Datatype and
''' ShowList add behavior, and the two events are the only way other code learns that something
''' happened.
''' </summary>
Public Class PropertySpec
    Dim strDisplayName As String = String.Empty
    Dim strInternalName As String = String.Empty
    Dim strvalue As String = String.Empty
    Dim bolDisplayable As Boolean = False
    Dim bolVisible As Boolean = False
    Dim intSortKey As Integer = 0
    Dim isShowList As Boolean = False
    Dim isListExclusive As Boolean = False
    Dim isValueFromMasterList As Boolean = False
    Dim bolDesignData As Boolean = False
    Dim strInitalValue As String = String.Empty
    Dim strPrimaryUnit As String = String.Empty
    Dim strHelp As String = String.Empty
    ''' <summary>
    ''' Stays Nothing unless a list-taking constructor, the SelectionList setter or a kBoolean
    ''' Datatype assignment fills it, so readers must allow for a null array.
    ''' </summary>
    Dim ArrSelectionList As String()
    Dim bolReadonly As Boolean = False
    'Combination of Display And Data Type Will Determine 
    'How Value should be Aquired from User,
    'How the Value of this should be checked,
    Public Enum EnumDataType
        kText = 1  'Regular Text Property, Value 
        kNumber = 2  'Value Should Be Number
        kCurrency = 3 ' Value should be monitery value
        kBoolean = 4
        Area = 5 ' Value is an area, a number that parts lists multiply by the quantity
    End Enum
    ''' <summary>
    ''' Defaults to kText and no constructor changes it, so a Boolean property needs Datatype set
    ''' after construction.
    ''' </summary>
    Dim intDataType As EnumDataType = EnumDataType.kText
    Dim mvrUnitCategory As Integer = 0

    ''' <summary>
    ''' Raised only from the Value setter, after the trimmed new value is stored, so handlers read
    ''' the new value through the sender and the previous one from OldValue.
    ''' </summary>
    Public Event ValueChanged(ByVal sender As Object, ByVal e As HyDrawSystem.PropertyValueChangedEventArgs)
    ''' <summary>
    ''' Raised only by InvokeEditValueFromMasterListEvent, never by a value change.
    ''' </summary>
    Public Event EditValueFromMasterListInvoked(ByVal sender As Object, ByVal e As HyDrawSystem.PropertyValueChangedEventArgs)
    Public Sub New()
        strInternalName = "NewProperty"
        strDisplayName = "New Property"
    End Sub

    Public Sub New(ByVal InternalName As String, ByVal Name As String)
        strInternalName = InternalName
        strDisplayName = Name
    End Sub

    Public Sub New(ByVal InternalName As String, ByVal Name As String, ByVal IsDesignProperty As Boolean)
        strInternalName = InternalName
        strDisplayName = Name
        bolDesignData = IsDesignProperty
    End Sub

    ''' <summary>
    ''' The value constructors store the value untrimmed and copy it into the initial value, so
    ''' ResetValue later restores exactly this text; no ValueChanged is raised here.
    ''' </summary>
    Public Sub New(ByVal InternalName As String, ByVal Name As String, ByVal Value As String)

        strInternalName = InternalName
        strDisplayName = Name
        strvalue = Value
        strInitalValue = Value
    End Sub

    Public Sub New(ByVal InternalName As String, ByVal Name As String, ByVal IsDesignProperty As Boolean, ByVal Value As String)
        strInternalName = InternalName
        strDisplayName = Name
        bolDesignData = IsDesignProperty
        strvalue = Value
        strInitalValue = Value
    End Sub
    ''' <summary>
    ''' Only this overload sets Displayable and Visible; every other constructor leaves both False.
    ''' </summary>
    Public Sub New(ByVal InternalName As String, ByVal Name As String, ByVal IsDesignProperty As Boolean, ByVal Value As String, ByVal Displayable As Boolean, ByVal Visible As Boolean)
        strInternalName = InternalName
        strDisplayName = Name
        bolDesignData = IsDesignProperty
        strvalue = Value
        strInitalValue = Value
        bolDisplayable = Displayable
        bolVisible = Visible
    End Sub
    Public Sub New(ByVal InternalName As String, ByVal Name As String, ByVal IsDesignProperty As Boolean, ByVal Value As String, ByVal ShowList As Boolean, ByVal SelectionList As String())
        strInternalName = InternalName
        strDisplayName = Name
        bolDesignData = IsDesignProperty
        strvalue = Value
        strInitalValue = Value
        isShowList = ShowList
        ArrSelectionList = SelectionList
    End Sub

    Public Sub New(ByVal InternalName As String, ByVal Name As String,  ByVal Value As String, ByVal ShowList As Boolean, ByVal SelectionList As String())

        strInternalName = InternalName
        strDisplayName = Name
        strvalue = Value
        strInitalValue = Value
        isShowList = ShowList
        ArrSelectionList = SelectionList
    End Sub

    ''' <summary>
    ''' Writes the field directly instead of going through the Value setter, so the restored value
    ''' is neither trimmed nor reported through ValueChanged.
    ''' </summary>
    Public Sub ResetValue()
        strvalue = strInitalValue
    End Sub

    Public Property SelectionList As String()
        Get
            ' Returns the stored array itself, so changing its elements changes this property's
            ' list.
            Return ArrSelectionList
        End Get
        Set(ByVal value As String())
            ArrSelectionList = value
        End Set
    End Property
    Public Property InitalValue As String
        Get
            Return strInitalValue
        End Get
        Set(ByVal value As String)
            strInitalValue = value
        End Set
    End Property
    Public Property Datatype As EnumDataType
        Get
            Return intDataType
        End Get
        Set(ByVal value As EnumDataType)
            intDataType = value
            ' Choosing kBoolean replaces any existing selection list with the ResManager strings
            ' for the keys Yes and No, makes the list exclusive and sets isShowList directly.
            ' ValueToBoolean later tests against the same No string.
            If value = EnumDataType.kBoolean Then
                Dim rsManager As ResManager = New ResManager
                ArrSelectionList = New String() {rsManager.GetString("Yes"), rsManager.GetString("No")}
                rsManager = Nothing
                isShowList = True
                isListExclusive = True
            End If
        End Set
    End Property
    Public Property PrimaryUnit As String
        Get
            Return strPrimaryUnit
        End Get
        Set(ByVal value As String)
            strPrimaryUnit = value
        End Set
    End Property

    Public Property DesignProperty As Boolean
        Get
            Return bolDesignData
        End Get
        Set(ByVal value As Boolean)
            bolDesignData = value
        End Set
    End Property
    Public Property ShowList As Boolean
        Get
            Return isShowList
        End Get
        Set(ByVal value As Boolean)
            ' A kBoolean property always gets True here whatever is passed, and a later assignment
            ' of kBoolean to Datatype sets it True as well.
            If intDataType = EnumDataType.kBoolean Then
                isShowList = True
            Else
                isShowList = value
            End If

        End Set
    End Property
    Public Property ExclusiveList As Boolean
        Get
            Return isListExclusive
        End Get
        Set(ByVal value As Boolean)
            isListExclusive = value
        End Set
    End Property
    Public Property ValueFromMasterList As Boolean
        Get
            Return isValueFromMasterList
        End Get
        Set(ByVal value As Boolean)
            isValueFromMasterList = value
        End Set
    End Property
    Public Property InternalName As String
        Get
            Return strInternalName
        End Get
        Set(ByVal value As String)
            strInternalName = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return strDisplayName
        End Get
        Set(ByVal value As String)
            strDisplayName = value
        End Set
    End Property
    Public Property Value As String
        Get
            Return strvalue
        End Get
        Set(ByVal value As String)
            ' Nothing is ignored and raises no event. Any other value is trimmed before storing,
            ' and the event fires even when the new text equals the old. The old text is captured
            ' before the assignment so OldValue holds it.
            If value IsNot Nothing Then
                Dim Args As PropertyValueChangedEventArgs = New PropertyValueChangedEventArgs
                Args.OldValue = strvalue
                Args.PropertyChanged = Me
                strvalue = value.Trim
                RaiseEvent ValueChanged(Me, Args)
            End If
        End Set
    End Property
    Public Property Displayable As Boolean
        Get
            Return bolDisplayable
        End Get
        Set(ByVal value As Boolean)
            bolDisplayable = value
        End Set
    End Property
    Public Property Visible As Boolean
        Get
            Return bolVisible
        End Get
        Set(ByVal value As Boolean)
            bolVisible = value
        End Set
    End Property
    Public Property IsReadonly As Boolean
        Get
            Return bolReadonly
        End Get
        Set(ByVal value As Boolean)
            bolReadonly = value
        End Set
    End Property
    Public Property SortKey As Integer
        Get
            Return intSortKey
        End Get
        Set(ByVal value As Integer)
            intSortKey = value
        End Set
    End Property

    Public Property UnitCategory As Integer
        Get
            Return mvrUnitCategory
        End Get
        Set(ByVal value As Integer)
            mvrUnitCategory = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Controls that display items through ToString show the display name rather than the
        ' value.
        Return strDisplayName
    End Function
    Public Function ValueToBoolean() As Boolean
        ' For kBoolean, anything other than the No string, compared case-insensitively, counts as
        ' True, so an empty value gives True. For other types, any non-empty value is True.
        If Datatype = EnumDataType.kBoolean Then
            Dim rsManager As New ResManager
            If Value.ToUpper = rsManager.GetString("No").ToUpper Then
                Return False
            Else
                Return True
            End If
        Else
            If Value = String.Empty Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Reports the current value as OldValue and leaves it untouched. Any change a handler makes
    ''' has to come back through Value, which then raises ValueChanged.
    ''' </summary>
    Public Sub InvokeEditValueFromMasterListEvent()
        Dim Args As PropertyValueChangedEventArgs = New PropertyValueChangedEventArgs
        Args.OldValue = strvalue
        Args.PropertyChanged = Me
        RaiseEvent EditValueFromMasterListInvoked(Me, Args)
    End Sub
End Class
