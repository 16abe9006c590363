Public Class HyDSystem
#Region "Public Event"
    ''' <summary>
    ''' Each Object... event re-raises a change from one of the five part collections and keeps the
    ''' original sender, so handlers receive the part collection's sender rather than this system.
    ''' </summary>
    Public Event ObjectFerruleIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectItemIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectAssemblyIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectBalloonTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectSymbolTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectPhysicalConnectionChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectDesignDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectModelDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ObjectDisplayStateChanged(sender As Object, e As ObjectDiaplayStateChangedEventArgs)
    ''' <summary>
    ''' The two ObjectAccesry events carry changes to accessories attached to an individual part,
    ''' while the two SystemAccesry events below come from the system-level Accessories collection.
    ''' </summary>
    Public Event ObjectAccesryItemIDChanged(sender As Object, e As ObjectAccesryChangedEventArgs)
    Public Event ObjectAccesryModelDataChanged(sender As Object, e As ObjectAccesryChangedEventArgs)
    ''' <summary>
    ''' These are raised with Me as sender, so a handler cannot tell from sender which accessory
    ''' collection reported the change and must use the event args instead.
    ''' </summary>
    Public Event SystemAccesryItemIDChanged(sender As Object, e As AccesryPropertyChangedEventArgs)
    Public Event SystemAccesryModelDataChanged(sender As Object, e As AccesryPropertyChangedEventArgs)
#End Region

#Region "Private Member Variables"

    ''' <summary>
    ''' WithEvents binds the Handles clauses below to whatever object each field holds, so assigning
    ''' a new collection to a field moves its event forwarding to that new object.
    ''' </summary>
    Private WithEvents hydMiscComps As MiscComponents
    Private WithEvents hydEnvelopes As Envelopes
    Private WithEvents hydComps As Components
    Private WithEvents hydPorts As Ports
    Private WithEvents hydConnections As Connections
    ''' <summary>
    ''' Accessories is kept and exposed but is never searched, selected, cleared or removed by the
    ''' identifier methods below.
    ''' </summary>
    Private WithEvents hydAccessories As Accessories
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Every collection is created here, so the properties, lookups and event forwarding never see
    ''' an unassigned field once construction finishes.
    ''' </summary>
    Public Sub New()

        hydComps = New Components()

        hydPorts = New Ports()

        hydConnections = New Connections()

        hydAccessories = New Accessories()

        hydEnvelopes = New Envelopes()

        hydMiscComps = New MiscComponents()

    End Sub

    ''' <summary>
    ''' Stores the caller's application object after the parameterless constructor has built all the
    ''' collections.
    ''' </summary>
    Public Sub New(ByVal Application As Object)

        ' This must stay the first statement, because VB only allows chaining to another
        ' constructor there, and it guarantees the collections exist before anything else runs.
        Me.New()
        oApp = Application

    End Sub

#End Region

#Region "Public Properties"


    Public ReadOnly Property MiscComponents() As MiscComponents
        Get
            Return hydMiscComps
        End Get
    End Property

    Public ReadOnly Property Accessories() As Accessories
        Get
            Return hydAccessories
        End Get
    End Property
    ''' <summary>
    ''' Gets the collection of Envelopes.
    ''' </summary>
    ''' <value>The returned value is Envelopes.</value>
    Public ReadOnly Property Envelopes() As Envelopes
        Get
            Return hydEnvelopes
        End Get
    End Property

    ''' <summary>
    ''' Returns the Collection of Selected Components.
    ''' </summary>
    ''' <value>The returned value is Components.</value>
    ''' <returns>Component Collection</returns>
    Public ReadOnly Property SelectedComponents() As Components
        Get
            ' A new Components collection is built on every read, so callers should read the
            ' property once rather than inside a loop; it is empty, not Nothing, when no component
            ' is selected.
            Dim SelectedComps As New Components
            For Each comp As Component In hydComps
                If comp.IsSelected Then
                    SelectedComps.Add(comp)
                End If
            Next

            ' Assigning the property name sets the return value, so the getter ends with this
            ' collection.
            SelectedComponents = SelectedComps

        End Get
    End Property

    ''' <summary>
    ''' Returns the Collection of Selected Ports.
    ''' </summary>
    ''' <value>The returned value is Ports.</value>
    ''' <returns>Port Collection</returns>
    Public ReadOnly Property SelectedPorts() As Ports
        Get
            ' Like SelectedComponents, this rescans every port on each read and keeps the order in
            ' which the Ports collection enumerates them.
            Dim Prts As New Ports
            For Each P As Port In hydPorts
                If P.IsSelected = True Then
                    Prts.Add(P)
                End If
            Next

            SelectedPorts = Prts

        End Get
    End Property

    ''' <summary>
    ''' Returns the Collection of Selected Connections.
    ''' </summary>
    ''' <value>The returned value is Connections.</value>
    ''' <returns>Connection Collection</returns>
    Public ReadOnly Property SelectedConnections() As Connections
        Get
            ' A fresh collection is filled on each read, so adding to or removing from the result
            ' does not change which connections the system holds.
            Dim Bconns As New Connections
            For Each Bconn As Connection In hydConnections
                If Bconn.IsSelected = True Then
                    Bconns.Add(Bconn)
                End If
            Next

            SelectedConnections = Bconns
        End Get
    End Property

    ''' <summary>
    ''' Returns the Collection of Selected Envelopes.
    ''' </summary>
    ''' <value>The returned value is Envelopes.</value>
    ''' <returns>Envelope Collection</returns>
    Public ReadOnly Property SelectedEnvelopes() As Envelopes
        Get
            ' Returns an empty Envelopes collection when nothing is selected, so callers can loop
            ' over it without a null check.
            Dim BEnvels As New Envelopes
            For Each Benvel As Envelope In hydEnvelopes
                If Benvel.IsSelected = True Then
                    BEnvels.Add(Benvel)
                End If
            Next

            SelectedEnvelopes = BEnvels
        End Get
    End Property
    ''' <summary>
    ''' Gets the collection of Components.
    ''' </summary>
    ''' <value>The returned value is Components.</value>
    ''' <returns>Component Collection</returns>

    Public ReadOnly Property Components() As Components
        Get
            Return hydComps
        End Get
    End Property
    ''' <summary>
    ''' Gets the collection of Ports.
    ''' </summary>
    ''' <value>The returned value is Ports.</value>
    ''' <returns>Port Collection</returns>
    Public ReadOnly Property Ports() As Ports
        Get
            Return hydPorts
        End Get
    End Property
    ''' <summary>
    ''' Gets the collection of Connections.
    ''' </summary>
    ''' <value>The returned value is Connections.</value>
    ''' <returns>Connection Collection</returns>
    Public ReadOnly Property Connections() As Connections
        Get
            Return hydConnections
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Remov Item varying on Item Name ID (Item, Port Or Branch ID) 
    ''' </summary>
    ''' <returns> If item removed True, otherwise False </returns>
    Public Function RemoveItembyID(ByVal SymbolNameID As String) As Boolean

        ' The collections are searched in a fixed order: Components, Ports, Connections,
        ' Envelopes, then MiscComponents. If the same identifier exists in two collections, only
        ' the first match is removed; calling again with that identifier removes the next one.
        If Not Components.ItembyNameID(SymbolNameID) Is Nothing Then
            ' The lookup runs twice for a hit, once to test and once inside RemoveItembyNameID.
            Components.RemoveItembyNameID(SymbolNameID)
            Return True
        ElseIf Not Ports.ItembyNameID(SymbolNameID) Is Nothing Then
            Ports.RemoveItembyNameID(SymbolNameID)
            Return True
        ElseIf Not Connections.ItembyNameID(SymbolNameID) Is Nothing Then
            Connections.RemoveItembyNameID(SymbolNameID)
            Return True
        ElseIf Not Envelopes.ItembyNameID(SymbolNameID) Is Nothing Then
            Envelopes.RemoveItembyNameID(SymbolNameID)
            Return True
        ElseIf Not hydMiscComps.ItembyNameID(SymbolNameID) Is Nothing Then
            hydMiscComps.RemoveItembyNameID(SymbolNameID)
            Return True
        Else
            ' False means no part collection held the identifier; Accessories is not consulted.
            Return False
        End If
    End Function

    ''' <summary>
    ''' The result is typed Object, so callers must cast it to Component, Port, Connection, Envelope
    ''' or the misc component type. It follows the same search order as RemoveItembyID, so a
    ''' duplicated identifier resolves to the first collection that holds it.
    ''' </summary>
    Public Function GetItembyID(ByVal SymbolNameID As String) As Object

        ' A found item costs two ItembyNameID calls, one for the test and one for the assignment.
        If Not Components.ItembyNameID(SymbolNameID) Is Nothing Then
            GetItembyID = Components.ItembyNameID(SymbolNameID)
        ElseIf Not Ports.ItembyNameID(SymbolNameID) Is Nothing Then
            GetItembyID = Ports.ItembyNameID(SymbolNameID)
        ElseIf Not Connections.ItembyNameID(SymbolNameID) Is Nothing Then
            GetItembyID = Connections.ItembyNameID(SymbolNameID)
        ElseIf Not Envelopes.ItembyNameID(SymbolNameID) Is Nothing Then
            GetItembyID = Envelopes.ItembyNameID(SymbolNameID)
        ElseIf Not hydMiscComps.ItembyNameID(SymbolNameID) Is Nothing Then
            GetItembyID = hydMiscComps.ItembyNameID(SymbolNameID)
        Else
            ' Nothing is returned both for an unknown identifier and for one that only an
            ' accessory might carry.
            GetItembyID = Nothing
        End If

    End Function
    ''' <summary>
    ''' SetSelected set properties "IsSelected" of item to true
    ''' </summary>
    Public Function AddToSelection(ByVal SymbolNameID As String) As Boolean

        ' Selection is additive: only the first match in the usual search order is marked, and
        ' nothing else is deselected, so call ClearSelection first for a single selection.
        If Not Components.ItembyNameID(SymbolNameID) Is Nothing Then
            Components.ItembyNameID(SymbolNameID).IsSelected = True
            ' Assigning the function name and falling through to End Function returns True, the
            ' same as the Return True in the other branches.
            AddToSelection = True
        ElseIf Not Ports.ItembyNameID(SymbolNameID) Is Nothing Then
            Ports.ItembyNameID(SymbolNameID).IsSelected = True
            Return True
        ElseIf Not Connections.ItembyNameID(SymbolNameID) Is Nothing Then
            Connections.ItembyNameID(SymbolNameID).IsSelected = True
            Return True
        ElseIf Not Envelopes.ItembyNameID(SymbolNameID) Is Nothing Then
            Envelopes.ItembyNameID(SymbolNameID).IsSelected = True
            Return True
        ElseIf Not hydMiscComps.ItembyNameID(SymbolNameID) Is Nothing Then
            hydMiscComps.ItembyNameID(SymbolNameID).IsSelected = True
            Return True
        Else
            ' An unknown identifier leaves every selection unchanged and reports False.
            Return False
        End If

    End Function

    ''' <summary>
    ''' Resets IsSelected on every part in all five part collections, so SelectedComponents,
    ''' SelectedPorts, SelectedConnections and SelectedEnvelopes all return empty collections
    ''' afterwards.
    ''' </summary>
    Public Sub ClearSelection()

        ' Declared as Object so that one variable can walk collections of different item types.
        ' IsSelected is therefore resolved by late binding at run time, which requires Option
        ' Strict Off and fails at run time for any item without that member.
        Dim oItem As Object
        For Each oItem In Components
            oItem.IsSelected = False
        Next
        For Each oItem In Ports
            oItem.IsSelected = False
        Next
        For Each oItem In Connections
            oItem.IsSelected = False
        Next
        For Each oItem In Envelopes
            oItem.IsSelected = False
        Next
        ' Accessories are not cleared, matching AddToSelection, which never selects them.
        For Each oItem In hydMiscComps
            oItem.IsSelected = False
        Next

    End Sub

#End Region

#Region "Events Methods"

    ''' <summary>
    ''' One handler serves all five part collections, so a new part collection only needs adding to
    ''' this Handles list to have its accessory item ID changes forwarded.
    ''' </summary>
    Private Sub hydComps_CompntAccesryItemIDChanged(sender As Object, e As ObjectAccesryChangedEventArgs) Handles hydMiscComps.AccesryItemIDChanged, hydEnvelopes.AccesryItemIDChanged, hydComps.AccesryItemIDChanged, hydPorts.AccesryItemIDChanged, hydConnections.AccesryItemIDChanged
        RaiseEvent ObjectAccesryItemIDChanged(sender, e)
    End Sub
    Private Sub hydComps_CompntAccesryModelDataChanged(sender As Object, e As ObjectAccesryChangedEventArgs) Handles hydMiscComps.AccesryModelDataChanged, hydEnvelopes.AccesryModelDataChanged, hydComps.AccesryModelDataChanged, hydPorts.AccesryModelDataChanged, hydConnections.AccesryModelDataChanged
        RaiseEvent ObjectAccesryModelDataChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Envelope and component assembly ID changes reach the same ObjectAssemblyIDChanged event
    ''' through two separate handlers; ports, connections and misc components are not wired to it.
    ''' </summary>
    Private Sub hydEnvelopes_AssemblyIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydEnvelopes.AssemblyIDChanged
        RaiseEvent ObjectAssemblyIDChanged(sender, e)
    End Sub
    Private Sub hydComps_CompntBalloonTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydMiscComps.BalloonTypeChanged, hydEnvelopes.BalloonTypeChanged, hydComps.BalloonTypeChanged, hydPorts.BalloonTypeChanged, hydConnections.BalloonTypeChanged
        RaiseEvent ObjectBalloonTypeChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Only the Connections collection reports physical connection changes.
    ''' </summary>
    Private Sub hydConnections_ConnectionChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydConnections.PhysicalConnectionChanged
        RaiseEvent ObjectPhysicalConnectionChanged(sender, e)
    End Sub
    Private Sub hydComps_CompntDesignDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydMiscComps.DesignDataValeChanged, hydEnvelopes.DesignDataValeChanged, hydComps.DesignDataValeChanged, hydPorts.DesignDataValeChanged, hydConnections.DesignDataValeChanged
        RaiseEvent ObjectDesignDataValeChanged(sender, e)
    End Sub
    Private Sub hydComps_CompntDisplayStateChanged(sender As Object, e As ObjectDiaplayStateChangedEventArgs) Handles hydMiscComps.DisplayStateChanged, hydEnvelopes.DisplayStateChanged, hydComps.DisplayStateChanged, hydPorts.DisplayStateChanged, hydConnections.DisplayStateChanged
        RaiseEvent ObjectDisplayStateChanged(sender, e)
    End Sub

    ''' <summary>
    ''' The sender from the Accessories collection is replaced by Me here, unlike the part handlers,
    ''' which pass the sender through unchanged.
    ''' </summary>
    Private Sub hydAccessories_ItemIDChanged(sender As Object, e As AccesryPropertyChangedEventArgs) Handles hydAccessories.ItemIDChanged
        RaiseEvent SystemAccesryItemIDChanged(Me, e)
    End Sub
    Private Sub hydAccessories_MdoelDataValueChanged(sender As Object, e As AccesryPropertyChangedEventArgs) Handles hydAccessories.MdoelDataValueChanged
        RaiseEvent SystemAccesryModelDataChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Ferrule ID changes are forwarded only from the misc components collection.
    ''' </summary>
    Private Sub hydMiscComps_FerruleIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydMiscComps.FerruleIDChanged
        RaiseEvent ObjectFerruleIDChanged(sender, e)
    End Sub

    Private Sub hydComps_CompntItemIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydMiscComps.ItemIDChanged, hydEnvelopes.ItemIDChanged, hydComps.ItemIDChanged, hydPorts.ItemIDChanged, hydConnections.ItemIDChanged
        RaiseEvent ObjectItemIDChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Component assembly ID changes are forwarded separately from envelope ones, but subscribers
    ''' see a single event and must use sender to tell them apart.
    ''' </summary>
    Private Sub hydComps_AssemblyIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydComps.AssemblyIDChanged
        RaiseEvent ObjectAssemblyIDChanged(sender, e)
    End Sub
    Private Sub hydComps_CompntModelDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydMiscComps.ModelDataValeChanged, hydEnvelopes.ModelDataValeChanged, hydComps.ModelDataValeChanged, hydPorts.ModelDataValeChanged, hydConnections.ModelDataValeChanged
        RaiseEvent ObjectModelDataValeChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Symbol type changes from all five part collections are funnelled into the one
    ''' ObjectSymbolTypeChanged event.
    ''' </summary>
    Private Sub hydComps_SymbolTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles hydMiscComps.SymbolTypeChanged, hydEnvelopes.SymbolTypeChanged, hydComps.SymbolTypeChanged, hydPorts.SymbolTypeChanged, hydConnections.SymbolTypeChanged
        RaiseEvent ObjectSymbolTypeChanged(sender, e)
    End Sub

#End Region

End Class
