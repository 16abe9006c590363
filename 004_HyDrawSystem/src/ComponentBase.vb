Imports System
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Represents Base class for Componenets
''' </summary>
Public Class ComponentBase

#Region "Declarations"

    ''' <summary>
    ''' Each of these events is raised only by the relay handlers at the end of the class. They pass
    ''' the inner part's event args on unchanged but use this component as sender, so a listener
    ''' sees which component changed rather than which inner part did.
    ''' </summary>
    Public Event FerruleIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event ItemIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event BalloonTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event SymbolTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event IncludePartList(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event AssemblyIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event PhysicalConnectionChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event DesignDataValeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event ModelDataValeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event ModelDataEditValeInvoked(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event DisplayStateChanged(ByVal sender As Object, ByVal e As DiaplayStateChangedEventArgs)
    Public Event AccesryItemIDChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
    Public Event AccesryModelDataChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
    Public Event AccesryModelDataEditValueInvoked(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)

    ''' <summary>
    ''' The constructor leaves PropSymbol unset, so Symbol returns Nothing until a derived class
    ''' assigns this protected field. Because it is declared WithEvents, assigning it attaches the
    ''' Handles PropSymbol handlers below to the new symbol, and replacing it detaches them from the
    ''' old one.
    ''' </summary>
    Protected WithEvents PropSymbol As Symbol
    Protected WithEvents PropDesignData As DesignData
    Protected WithEvents PropModelData As ModelData
    Protected WithEvents PropAccessories As Accessories
    ''' <summary>
    ''' Unlike the other parts, this field is not WithEvents, so no change notifications from the
    ''' internal properties are relayed. SymbolName, Application, ComponentType and Library read it
    ''' afresh on every access.
    ''' </summary>
    Protected PropInternal As InternalProps
    Protected WithEvents PropLinkedData As LinkedData

#End Region

#Region "Member Variables"

    Private CompType As String
    Private CompApplicationType As String
    Private CompLibrary As String
    ''' <summary>
    ''' A plain flag: changing IsSelected raises no event.
    ''' </summary>
    Private bolSelected As Boolean

#End Region

#Region "Constructor "
    ''' <summary>
    ''' Every part except the symbol is created here, so DesignData, ModelData, Accessories,
    ''' InternalProperties and LinkedData are non-Nothing on a newly constructed component.
    ''' </summary>
    Public Sub New()
        PropDesignData = New DesignData()
        PropModelData = New ModelData()
        PropAccessories = New Accessories()
        PropInternal = New InternalProps()
        PropLinkedData = New LinkedData()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Set/Get the Component selection status
    ''' </summary>
    ''' <value>New Status(True/False)</value>
    ''' <returns>Status(True/False)</returns>
    Public Property IsSelected() As Boolean
        Get
            Return bolSelected
        End Get
        Set(value As Boolean)
            bolSelected = value
        End Set
    End Property
    ''' <summary>
    ''' Set/Get internal properties of the component
    ''' </summary>
    ''' <value>Component Internal Properties</value>
    ''' <returns>Component Internal Properties</returns>
    Public Property InternalProperties() As InternalProps
        Get
            Return PropInternal
        End Get
        Set(value As InternalProps)
            ' Replacing the internal properties at once changes what SymbolName, Application,
            ' ComponentType and Library return. If this is set to Nothing, their reads throw and
            ' fall into their catch blocks: empty strings, or "Hydraulic" for Application.
            PropInternal = value
        End Set
    End Property
    ''' <summary>
    ''' Set/Get LinkedData of the component
    ''' </summary>
    ''' <value>New LinkedData</value>
    ''' <returns>LinkedData of the component</returns>
    Public Property LinkedData() As LinkedData
        Get
            Return PropLinkedData
        End Get
        Set(value As LinkedData)
            ' The new object is assigned through the WithEvents field, so any handler declared for
            ' PropLinkedData moves to it.
            PropLinkedData = value
        End Set
    End Property
    ''' <summary>
    ''' Get Component Symbol
    ''' </summary>
    ''' <returns>Component Symbol</returns>
    <System.ComponentModel.DisplayName("Symbol"), System.ComponentModel.Category("Component")>
    ReadOnly Property Symbol() As Symbol
        Get
            Return PropSymbol
        End Get
    End Property
    ''' <summary>
    ''' Get Component <see cref="DesignData"/>
    ''' </summary>
    ''' <returns>Component DesignData</returns>
    <System.ComponentModel.Category("Component"), System.ComponentModel.DisplayName("Design Data")>
    ReadOnly Property DesignData() As DesignData
        Get
            Return PropDesignData
        End Get
    End Property
    ''' <summary>
    ''' Get Component <see cref="ModelData"/>
    ''' </summary>
    ''' <returns>Component ModelData</returns>
    <System.ComponentModel.DisplayName("Model Data"), System.ComponentModel.Category("Component")>
    ReadOnly Property ModelData() As ModelData
        Get
            Return PropModelData
        End Get
    End Property
    ''' <summary>
    ''' Get Component <see cref="Accessories"/>
    ''' </summary>
    ''' <returns>Component Accessories</returns>
    <System.ComponentModel.DisplayName("Accessories"), System.ComponentModel.Category("Component")>
    ReadOnly Property Accessories() As Accessories
        Get
            Return PropAccessories
        End Get
    End Property
    ''' <summary>
    ''' Returns symbol Name
    ''' </summary>
    ''' <returns>returns the symbol name</returns>
    ''' <remarks>Use this Function to get components symbolname</remarks>
    ReadOnly Property SymbolName() As String
        Get
            Dim value As String
            Try
                ' Free10 is read as a semicolon-separated list. By these getters' use, field 0 is
                ' the application, 1 the component type, 2 the symbol name and 3 the library. For
                ' "A;B;C;D" this returns "C". Any exception while reading, such as a Nothing value
                ' reaching Split, yields String.Empty.
                value = GetValueSemiColnSeprtdString(PropInternal.GetPropertyByName("Free10").Value, 2)
                Return value
            Catch ex As Exception
                value = String.Empty
                Return value
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns symbol's application type
    ''' </summary>
    ''' <returns>returns symbols application type</returns>
    ReadOnly Property Application() As String
        Get
            Dim value As String
            Dim strName As String
            Try
                ' The order of precedence is a non-blank SymbolType, then field 0 of Free10, then
                ' "Hydraulic". The blank test trims, but the value returned is untrimmed, so "
                ' Pneumatic " comes back with its spaces.
                If PropInternal("SymbolType") IsNot Nothing Then
                    If PropInternal("SymbolType").Value.ToString.Trim <> String.Empty Then
                        value = PropInternal("SymbolType").Value.ToString
                        Return value
                    End If
                End If
                ' Reached when SymbolType is missing or blank. For Free10
                ' "Pneumatic;Valve;Sym;Lib" this gives "Pneumatic", and for ";Valve" it gives ""
                ' and so falls to "Hydraulic".
                strName = GetValueSemiColnSeprtdString(PropInternal.GetPropertyByName("Free10").Value, 0)
                If strName.Trim <> String.Empty Then
                    value = strName
                    Return value
                Else
                    value = "Hydraulic"
                    Return value
                End If
            Catch ex As Exception
                ' Any failure, including a missing Free10, yields the default rather than an empty
                ' string, so Application never returns empty.
                value = "Hydraulic"
                Return value
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns component type
    ''' </summary>
    ''' <returns>returns Component Type</returns>
    ReadOnly Property ComponentType() As String
        Get
            Dim value As String
            Try
                ' Unlike Application, this test does not trim, so a whitespace-only ComponentType
                ' is returned as it is instead of falling back to field 1 of Free10.
                If PropInternal("ComponentType") IsNot Nothing AndAlso PropInternal("ComponentType").Value <> String.Empty Then
                    value = PropInternal("ComponentType").Value
                    Return value
                Else
                    ' Field 1, so "Pneumatic;Valve;Sym;Lib" gives "Valve". Fewer than two fields
                    ' give String.Empty.
                    value = GetValueSemiColnSeprtdString(PropInternal.GetPropertyByName("Free10").Value, 1)
                    Return value
                End If
            Catch ex As Exception
                value = String.Empty
                Return value
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns component library path
    ''' </summary>
    ''' <returns>returns Component library name</returns>
    ReadOnly Property Library() As String
        Get
            Dim value As String
            Try
                ' This uses the same precedence as ComponentType: a non-empty LibraryName wins.
                ' Otherwise field 3 of Free10 is used, so a Free10 with only three fields gives
                ' String.Empty.
                If PropInternal("LibraryName") IsNot Nothing AndAlso PropInternal("LibraryName").Value <> String.Empty Then
                    value = PropInternal("LibraryName").Value
                    Return value
                Else
                    value = GetValueSemiColnSeprtdString(PropInternal.GetPropertyByName("Free10").Value, 3)
                    Return value
                End If
            Catch ex As Exception
                value = String.Empty
                Return value
            End Try
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Get the value from Free10 property value seprated by semicolon(;)
    ''' </summary>
    ''' <returns>fetched value from the input string</returns>
    Private Function GetValueSemiColnSeprtdString(ByVal Input As String, ByVal Position As Integer) As String
        Dim value As String()

        ' Split keeps empty entries, so positions stay aligned with the semicolons. "A;;C" at
        ' position 1 gives "" and at position 2 gives "C". A Nothing Input throws, which the
        ' calling getters catch.
        value = Input.Split(";"c)
        ' This guards against short lists. "A;B" has length 2, so position 3 returns String.Empty
        ' instead of throwing. Callers pass only 0 to 3, so the negative case does not arise here.
        If value.Length > Position Then
            Return value(Position)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' This and the handlers below share one pattern: each catches one inner part's event and
    ''' raises this component's matching event with Me as sender and the same args. They fire only
    ''' while the part is held in its WithEvents field.
    ''' </summary>
    Private Sub PropSymbol_AssemblyIDChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropSymbol.AssemblyIDChanged
        RaiseEvent AssemblyIDChanged(Me, e)
    End Sub

    Private Sub PropSymbol_BalloonTypeChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropSymbol.BalloonTypeChanged
        RaiseEvent BalloonTypeChanged(Me, e)
    End Sub

    Private Sub PropSymbol_FerruleIDChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropSymbol.FerruleIDChanged
        RaiseEvent FerruleIDChanged(Me, e)
    End Sub

    Private Sub PropSymbol_ItemIDChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropSymbol.ItemIDChanged
        RaiseEvent ItemIDChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Every value change in the design data is reported as DesignDataValeChanged. Design data has
    ''' no separate edit-invoked event.
    ''' </summary>
    Private Sub PropDesignData_PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropDesignData.PropertyValueChanged
        RaiseEvent DesignDataValeChanged(Me, e)
    End Sub

    Private Sub PropSymbol_PhysicalConnectionChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropSymbol.PhysicalConnectionChanged
        RaiseEvent PhysicalConnectionChanged(Me, e)
    End Sub

    ''' <summary>
    ''' The symbol's event name differs from the outer one: PropertyDisplayStateChanged surfaces as
    ''' DisplayStateChanged, with its display-state args.
    ''' </summary>
    Private Sub PropSymbol_PropertyDisplayStateChanged(sender As Object, e As DiaplayStateChangedEventArgs) Handles PropSymbol.PropertyDisplayStateChanged
        RaiseEvent DisplayStateChanged(Me, e)
    End Sub

    ''' <summary>
    ''' A request to edit a model-data value from the master list surfaces as
    ''' ModelDataEditValeInvoked. This is separate from ModelDataValeChanged, which reports the
    ''' value change itself.
    ''' </summary>
    Private Sub PropModelData_PropertyEditValueFromMasterListInvoked(sender As Object, e As PropertyValueChangedEventArgs) Handles PropModelData.PropertyEditValueFromMasterListInvoked
        RaiseEvent ModelDataEditValeInvoked(Me, e)
    End Sub

    Private Sub PropModelData_PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropModelData.PropertyValueChanged
        RaiseEvent ModelDataValeChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Accessory events carry their own args type, so listeners use the Accesry events rather than
    ''' the plain property-changed ones.
    ''' </summary>
    Private Sub PropAccessories_ItemIDChanged(sender As Object, e As AccesryPropertyChangedEventArgs) Handles PropAccessories.ItemIDChanged
        RaiseEvent AccesryItemIDChanged(Me, e)
    End Sub

    Private Sub PropAccessories_MdoelDataEditValueInvoked(sender As Object, e As AccesryPropertyChangedEventArgs) Handles PropAccessories.MdoelDataEditValueInvoked
        RaiseEvent AccesryModelDataEditValueInvoked(Me, e)
    End Sub

    ''' <summary>
    ''' The accessory's MdoelDataValueChanged surfaces as AccesryModelDataChanged, the one outer
    ''' name that drops "Value".
    ''' </summary>
    Private Sub PropAccessories_MdoelDataValueChanged(sender As Object, e As AccesryPropertyChangedEventArgs) Handles PropAccessories.MdoelDataValueChanged
        RaiseEvent AccesryModelDataChanged(Me, e)
    End Sub

    ''' <summary>
    ''' This is the last symbol relay. Together with the five above, it forwards the symbol events
    ''' handled here to the outer events of the same purpose.
    ''' </summary>
    Private Sub PropSymbol_SymbolTypeChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PropSymbol.SymbolTypeChanged
        RaiseEvent SymbolTypeChanged(Me, e)
    End Sub
#End Region

End Class
