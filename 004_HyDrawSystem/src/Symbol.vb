Imports System.Drawing.Design
Imports System.ComponentModel
Imports VestLocalization

''' <summary>
''' Exposes a hand-built property list to a property grid through ICustomTypeDescriptor instead of
''' reflected properties, and forwards each wrapped spec's ValueChanged as a symbol-level event.
''' Fields declared WithEvents are rewired by the language whenever they are reassigned, so swapping
''' a spec through its property setter moves the Handles subscription to the new spec.
''' </summary>
Public Class Symbol
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' Only the item and connection specs are created here; assembly, ferrule, balloon and symbol
    ''' type stay Nothing, so GetProperties hides them until the owner assigns a spec through the
    ''' matching property.
    ''' </summary>
    Public Sub New(ByVal ItemIdDisplayName As String)

        PropSymbolType = Nothing
        PropItemID = New PropertySpec("ItemID", ItemIdDisplayName)

        propOrifices = New Orifices
        DisplProps = New DisplayProperties

        ' ShowList is switched on for the connection spec only; no other spec in this class sets
        ' it.
        PropConnection = New PropertySpec("Connection", "Connection")
        PropConnection.ShowList = True
    End Sub


    ''' <summary>
    ''' These strings are kept for the owner but never appear in the grid, since GetProperties
    ''' builds descriptors only from the spec and collection fields.
    ''' </summary>
    Private strShapeNameUID As String
    Private strSymbolName As String
    Private strConnectionNet As String

    ''' <summary>
    ''' Reassigning this field, including through the ItemID setter, detaches
    ''' PropItemID_PropertyValueChanged from the old spec and attaches it to the new one.
    ''' </summary>
    Private WithEvents PropItemID As PropertySpec

    Public Event ItemIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)


    Private WithEvents PropAssyID As PropertySpec
    Public Event AssemblyIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)

    Private WithEvents PropBalloonType As PropertySpec
    Public Event BalloonTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)

    Private WithEvents PropSymbolType As PropertySpec
    Public Event SymbolTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)

    ''' <summary>
    ''' Raised when a setting inside DisplProps changes display state, relayed by
    ''' DisplProps_PropertyDisplayStateChanged.
    ''' </summary>
    Public Event PropertyDisplayStateChanged(ByVal sender As Object, ByVal e As DiaplayStateChangedEventArgs)

    ''' <summary>
    ''' Not WithEvents, so no change notification is relayed from the orifice collection.
    ''' </summary>
    Private propOrifices As Orifices
    Private WithEvents DisplProps As DisplayProperties

    Private WithEvents PropFerruleID As PropertySpec
    Public Event FerruleIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)

    Private WithEvents PropConnection As PropertySpec
    Public Event PhysicalConnectionChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)

    ''' <summary>
    ''' The grid list comes from GetProperties, which wraps DisplProps in its own descriptor rather
    ''' than reflecting this property.
    ''' </summary>
    <Category("Symbol"), DisplayName("Display Properties")>
    Public Property DisplayProperties As DisplayProperties
        Get
            Return DisplProps
        End Get
        Set(ByVal value As DisplayProperties)
            ' Because DisplProps is WithEvents, the new object's PropertyDisplayStateChanged is
            ' relayed from now on and the old one's is dropped.
            DisplProps = value
        End Set
    End Property

    Public Property PhysicalConnection As PropertySpec
        Get
            Return PropConnection
        End Get
        Set(value As PropertySpec)
            PropConnection = value
        End Set
    End Property

    Public Property Orifices As Orifices
        Get
            Return propOrifices
        End Get
        Set(ByVal value As Orifices)
            ' The grid shows orifices only while this collection is non-empty, so an assignment
            ' shows up the next time GetProperties runs.
            propOrifices = value
        End Set
    End Property
    Public Property BalloonType As PropertySpec
        Get
            Return PropBalloonType
        End Get
        Set(ByVal value As PropertySpec)
            ' Assigning Nothing removes the balloon entry from the grid and detaches its relay, so
            ' BalloonTypeChanged stops; assigning a spec makes the entry appear.
            PropBalloonType = value
        End Set
    End Property

    Public Property SymbolType As PropertySpec
        Get
            Return PropSymbolType
        End Get
        Set(ByVal value As PropertySpec)
            PropSymbolType = value
        End Set
    End Property
    Public Property AssemblyID As PropertySpec
        Get
            Return PropAssyID
        End Get
        Set(ByVal value As PropertySpec)
            PropAssyID = value
        End Set
    End Property

    Public Property ItemID As PropertySpec
        Get
            Return PropItemID
        End Get
        Set(ByVal value As PropertySpec)
            PropItemID = value
        End Set
    End Property


    Public Property FerruleID As PropertySpec
        Get
            Return PropFerruleID
        End Get
        Set(ByVal value As PropertySpec)
            PropFerruleID = value
        End Set
    End Property

    Public Property ShapeID() As String
        Get
            Return strShapeNameUID
        End Get
        Set(ByVal value As String)
            strShapeNameUID = value
        End Set
    End Property

    Public Property SymbolName() As String
        Get
            Return strSymbolName
        End Get
        Set(ByVal value As String)
            strSymbolName = value
        End Set
    End Property

    Public Property ConnectionNet() As String
        Get
            Return strConnectionNet
        End Get
        Set(ByVal value As String)
            strConnectionNet = value
        End Set
    End Property

    ''' <summary>
    ''' Each delegation passes True for noCustomTypeDesc, so TypeDescriptor uses reflection on this
    ''' type instead of calling back into this descriptor, which would otherwise recurse.
    ''' </summary>
    Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)

    End Function

    Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)

    End Function

    Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Private Function GetEditorDesigner(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents1(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)

    End Function

    ''' <summary>
    ''' The grid passes this object as the component when it reads or writes any descriptor in the
    ''' list.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function

    ''' <summary>
    ''' The attributes filter is never consulted; the list is rebuilt from current fields on every
    ''' call in a fixed order: item, assembly, ferrule, symbol type, balloon, connection, display
    ''' properties, then orifices. A freshly constructed symbol with an empty Orifices yields three
    ''' entries: ItemID, Connection and Display Properties.
    ''' </summary>
    Private Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties

        Dim coll As PropertyDescriptorCollection = New PropertyDescriptorCollection(Nothing)
        ' A new ResManager is created per call and used only for the balloon description text.
        Dim Res_manager As ResManager = New ResManager

        If PropItemID IsNot Nothing Then
            Dim Attrs(0) As Attribute
            ' The identifier specs share PropertySpecConverter; symbol type, balloon and
            ' connection each get their own converter below.
            Attrs(0) = New TypeConverterAttribute(GetType(PropertySpecConverter))

            Dim spec As PropertySpecDescriptor = New PropertySpecDescriptor(PropItemID, Attrs)
            coll.Add(spec)
        End If

        If PropAssyID IsNot Nothing Then
            Dim Attrs(0) As Attribute
            Attrs(0) = New TypeConverterAttribute(GetType(PropertySpecConverter))

            Dim spec As PropertySpecDescriptor = New PropertySpecDescriptor(PropAssyID, Attrs)
            coll.Add(spec)
        End If

        If PropFerruleID IsNot Nothing Then
            Dim Attrs(0) As Attribute
            Attrs(0) = New TypeConverterAttribute(GetType(PropertySpecConverter))

            Dim spec As PropertySpecDescriptor = New PropertySpecDescriptor(PropFerruleID, Attrs)
            coll.Add(spec)
        End If

        If PropSymbolType IsNot Nothing Then
            Dim Attrs(0) As Attribute
            Attrs(0) = New TypeConverterAttribute(GetType(SymbolTypeConverter))

            Dim spec As PropertySpecDescriptor = New PropertySpecDescriptor(PropSymbolType, Attrs)
            coll.Add(spec)
        End If

        If PropBalloonType IsNot Nothing Then
            Dim Attrs(1) As Attribute
            ' The description is looked up by resource key on each call, so it follows whatever
            ' string ResManager returns when the grid asks.
            Attrs(0) = New DescriptionAttribute(Res_manager.GetString("IndicateTheSymbolShouldHaveABalloon"))
            Attrs(1) = New TypeConverterAttribute(GetType(BalloonTypeConverter))

            Dim spec As PropertySpecDescriptor = New PropertySpecDescriptor(PropBalloonType, Attrs)
            coll.Add(spec)
        End If

        If PropConnection IsNot Nothing Then
            Dim Attrs(0) As Attribute
            Attrs(0) = New TypeConverterAttribute(GetType(ConnectionConverter))

            Dim spec As PropertySpecDescriptor = New PropertySpecDescriptor(PropConnection, Attrs)
            coll.Add(spec)
        End If


        ' Added without a Nothing check, so the Display Properties entry is always in the list.
        Dim CollectionAttrs(1) As Attribute

        CollectionAttrs(0) = New TypeConverterAttribute(GetType(DisplayPropertiesColConverter))
        ' The editor is named by assembly-qualified type name with UITypeEditor as its base, which
        ' is how the grid resolves the button editor for this entry.
        CollectionAttrs(1) = New System.ComponentModel.EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
        Dim propDisplayProperties As New DisplayPropertiesColDescriptor(DisplProps, CollectionAttrs)
        coll.Add(propDisplayProperties)

        'Add Orifice to the orifices table.
        If propOrifices IsNot Nothing Then
            ' An empty collection is left out entirely, so symbols without orifices show no
            ' orifice row.
            If propOrifices.Count > 0 Then
                Dim CollectionTypeConverterAttOrifice(1) As Attribute
                CollectionTypeConverterAttOrifice(0) = New EditorAttribute(GetType(OrificeEditor).AssemblyQualifiedName, GetType(UITypeEditor))
                CollectionTypeConverterAttOrifice(1) = New TypeConverterAttribute(GetType(OrificesColConverter))
                Dim objOrifice As OrificesColDescriptor = New OrificesColDescriptor(propOrifices, CollectionTypeConverterAttOrifice)
                coll.Add(objOrifice)
            End If
        End If

        Return coll
    End Function

    ''' <summary>
    ''' New Attribute(0) {} builds a one-element array holding Nothing, but GetProperties ignores
    ''' its argument, so both overloads return the same list.
    ''' </summary>
    Private Function GetProperties1() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return GetProperties(New Attribute(0) {})

    End Function

    ''' <summary>
    ''' Each relay replaces the sender with this symbol so listeners learn which symbol changed, and
    ''' passes the event arguments through unchanged.
    ''' </summary>
    Private Sub PropItemID_PropertyValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropItemID.ValueChanged
        RaiseEvent ItemIDChanged(Me, e)
    End Sub

    Private Sub PropassyID_PropertyValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropAssyID.ValueChanged
        RaiseEvent AssemblyIDChanged(Me, e)
    End Sub
    Private Sub PropBalloonType_ValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropBalloonType.ValueChanged
        RaiseEvent BalloonTypeChanged(Me, e)
    End Sub

    Private Sub PropSymbolType_ValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropSymbolType.ValueChanged
        RaiseEvent SymbolTypeChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Same relay for display state changes, passing on the DiaplayStateChangedEventArgs from
    ''' DisplProps.
    ''' </summary>
    Private Sub DisplProps_PropertyDisplayStateChanged(ByVal Sender As Object, ByVal e As DiaplayStateChangedEventArgs) Handles DisplProps.PropertyDisplayStateChanged
        RaiseEvent PropertyDisplayStateChanged(Me, e)
    End Sub

    Private Sub PropFerruleID_ValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropFerruleID.ValueChanged
        RaiseEvent FerruleIDChanged(Me, e)
    End Sub

    ''' <summary>
    ''' The constructor creates the connection spec, so this relay is live from construction.
    ''' </summary>
    Private Sub PropConnection_ValueChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropConnection.ValueChanged
        RaiseEvent PhysicalConnectionChanged(Me, e)
    End Sub

End Class
