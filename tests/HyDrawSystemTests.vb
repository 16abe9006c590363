' Tests for the HyDrawSystem model and the VestLocalization text store. They cover how parts are
' ordered and found, how an accessory's numbered names close up after a removal, how a model-data
' edit reaches the owning system as an event, how number rows are validated through the property
' grid's converter, and how ResManager looks up texts and fills a form's controls. NewComponent
' and NewAccessory build bare parts with only their IDs set. GridContext supplies the context that
' a converter call needs. Each test builds its own objects, so no state is shared between tests.
Imports System.ComponentModel
Imports System.Globalization
Imports HyDrawSystem
Imports VestLocalization

''' <summary>
''' The system model's rules that the drawing jobs rest on, and the text store the forms use.
''' </summary>
Public Class HyDrawSystemTests

    ''' <summary>
    ''' Only the item ID and shape ID are set; every other member keeps what the Component
    ''' constructor gives it.
    ''' </summary>
    Private Shared Function NewComponent(ByVal ItemID As String, ByVal ShapeID As String) As HyDrawSystem.Component
        Dim comp As New HyDrawSystem.Component
        comp.Symbol.ItemID.Value = ItemID
        comp.Symbol.ShapeID = ShapeID
        Return comp
    End Function

    ''' <summary>
    ''' NameID is the numbered name that RemoveItem rewrites, as the renumbering test below shows.
    ''' </summary>
    Private Shared Function NewAccessory(ByVal ItemID As String, ByVal NameID As String) As Accessory
        Dim acc As New Accessory
        acc.ItemID.Value = ItemID
        acc.NameID = NameID
        Return acc
    End Function

    <Fact>
    Public Sub ComponentsAreKeptInItemIDOrder()
        Dim sys As New HyDSystem
        ' The parts are added out of order. The expected AB2, AB12, AC3 shows that the letter
        ' prefix decides first (AB before AC) and the numeric tail is compared as a number: AB2
        ' comes before AB12, although "AB12" sorts before "AB2" as plain text.
        sys.Components.Add(NewComponent("AC3", "1A"))
        sys.Components.Add(NewComponent("AB12", "1B"))
        sys.Components.Add(NewComponent("AB2", "1C"))

        ' The list is read back by position through its indexer, so the assertion checks the order
        ' the list stores, not a sort done here.
        Dim ids = Enumerable.Range(0, sys.Components.Count).Select(Function(i) sys.Components(i).Symbol.ItemID.Value)
        Assert.Equal({"AB2", "AB12", "AC3"}, ids)
    End Sub

    <Fact>
    Public Sub AccessoriesAreKeptInItemIDOrder()
        Dim accs As New Accessories
        ' Add is called with True here. XY10 is expected first although it is added second, so the
        ' list orders by item ID on insertion.
        accs.Add(NewAccessory("XZ5", "AccessoryID1"), True)
        accs.Add(NewAccessory("XY10", "AccessoryID2"), True)

        Assert.Equal("XY10", accs(0).ItemID.Value)
        Assert.Equal("XZ5", accs(1).ItemID.Value)
    End Sub

    <Fact>
    Public Sub PartsAreFoundAndRemovedByShapeID()
        Dim sys As New HyDSystem
        ' The component and the port get different shape IDs, so the lookup below must search both
        ' the Components and the Ports lists to find the port.
        Dim comp As HyDrawSystem.Component = NewComponent("V1", "2F0")
        Dim port As New Port
        port.Symbol.ShapeID = "2F1"
        sys.Components.Add(comp)
        sys.Ports.Add(port)

        Assert.Same(port, sys.GetItembyID("2F1"))
        Assert.True(sys.RemoveItembyID("2F0"))
        Assert.Null(sys.GetItembyID("2F0"))
        Assert.Equal(0, sys.Components.Count)
        Assert.False(sys.RemoveItembyID("2F0"))
    End Sub

    <Fact>
    Public Sub RemovingAnAccessoryRenumbersTheOnesAfterIt()
        Dim accs As New Accessories
        ' This accessory is created before the others but added last. All item IDs are empty, so
        ' only the order of the Add calls fixes the positions.
        Dim third As Accessory = NewAccessory("", "AccessoryID3")
        accs.Add(NewAccessory("", "AccessoryID1"))
        Dim second As Accessory = NewAccessory("", "AccessoryID2")
        accs.Add(second)
        accs.Add(third)

        ' Removing the middle accessory leaves the same object in position 1 (Assert.Same), but
        ' its NameID goes from AccessoryID3 to AccessoryID2, so the numbering has no gap.
        accs.RemoveItem(second)

        Assert.Equal(2, accs.Count)
        Assert.Equal("AccessoryID1", accs(0).NameID)
        Assert.Same(third, accs(1))
        Assert.Equal("AccessoryID2", third.NameID)
    End Sub

    <Fact>
    Public Sub ModelDataChangeReachesTheSystem()
        Dim sys As New HyDSystem
        Dim comp As HyDrawSystem.Component = NewComponent("P1", "3A")
        ' The arguments are the property name, the label shown in the grid ("Model Code"), and the
        ' starting value "A-1", which the event later reports as OldValue.
        Dim spec As New PropertySpec("ModelCode", "Model Code", "A-1")
        comp.ModelData.AddProperty(spec)
        sys.Components.Add(comp)
        Dim seen As ObjectPropertyChangedEventArgs = Nothing
        ' The handler is attached to the system, not to the spec. The change therefore has to pass
        ' from the PropertySpec through ModelData and the component up to HyDSystem.
        AddHandler sys.ObjectModelDataValeChanged, Sub(s, e) seen = e

        ' The value is set with spaces around it. It is stored trimmed ("B-2"), and the event
        ' carries the old "A-1" together with the component and the spec that changed.
        spec.Value = " B-2 "

        Assert.NotNull(seen)
        Assert.Same(comp, seen.ObjectChanged)
        Assert.Same(spec, seen.PropertyChanged)
        Assert.Equal("A-1", seen.OldValue)
        Assert.Equal("B-2", spec.Value)
    End Sub

    ''' <summary>
    ''' What the property grid hands a converter: the edited collection and the edited row.
    ''' </summary>
    Private Class GridContext
        Implements ITypeDescriptorContext
        ''' <summary>
        ''' Instance and PropertyDescriptor can be set so the test can pass in the edited ModelData
        ''' and its row. Container and GetService give Nothing, and OnComponentChanging returns
        ''' True, so a change is always allowed.
        ''' </summary>
        Public Property Instance As Object Implements ITypeDescriptorContext.Instance
        Public Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
            Get
                Return Nothing
            End Get
        End Property
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub NumberRowsTakeOnlyNumbersNotBelowZero()
        Dim data As New ModelData
        Dim flow As New PropertySpec("Flow", "Flow", "0")
        ' kNumber is what makes the row's converter validate its input as a number.
        flow.Datatype = PropertySpec.EnumDataType.kNumber
        data.AddProperty(flow)
        ' ModelData exposes each PropertySpec as a property under its name, which is why the row
        ' is found by the key "Flow".
        Dim row As PropertyDescriptor = TypeDescriptor.GetProperties(data)("Flow")
        Dim context As New GridContext With {.Instance = data, .PropertyDescriptor = row}

        ' A valid number comes back as the same string "2.5", not as a Double.
        Assert.Equal("2.5", row.Converter.ConvertFrom(context, CultureInfo.InvariantCulture, "2.5"))
        ' Both a negative value and text that is not a number are rejected with ArgumentException
        ' rather than being stored.
        Assert.Throws(Of ArgumentException)(Function() row.Converter.ConvertFrom(context, CultureInfo.InvariantCulture, "-1"))
        Assert.Throws(Of ArgumentException)(Function() row.Converter.ConvertFrom(context, CultureInfo.InvariantCulture, "abc"))
    End Sub

    <Fact>
    Public Sub OnePartShowsItsModelDataInItsSection()
        Dim comp As HyDrawSystem.Component = NewComponent("2", "30")
        comp.ModelData.AddProperty(New PropertySpec("ModelCode", "Model code", "DCV-10"))
        ' The grid is placed on a shown form before it is given the selection, so its nested
        ' sections are created as on screen.
        Using form As New Form, grid As New HyDrawPropertyGrid With {.Dock = DockStyle.Fill}
            form.Controls.Add(grid)
            form.Show()
            grid.SelectedObjects = {comp}

            ' Find with True searches nested controls. Indexing with (0) takes the first match and
            ' fails if there is none.
            Dim section As Control = grid.Controls.Find("PropModelDataGrid", True)(0)
            Dim rows As PropertyGrid = section.Controls.Find("PropGrid", True)(0)
            ' With a single model-data property, the selected row is that property: its label is
            ' the spec's display name and its value is the spec's value.
            Assert.Equal("Model code", rows.SelectedGridItem.Label)
            Assert.Equal("DCV-10", rows.SelectedGridItem.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ResManagerGivesTheTextForAKey()
        Dim res As New ResManager
        ' A known key gives its text. An unknown key gives back the key itself, not Nothing and
        ' not an exception.
        Assert.Equal("No model data available.", res.GetString("NoModelDataAvailable"))
        Assert.Equal("NoSuchKey", res.GetString("NoSuchKey"))
    End Sub

    <Fact>
    Public Sub ResManagerFillsAFormsControls()
        ' The form's Name is what selects its texts. The caption goes in through a variable,
        ' because UpdateFromResourceFile replaces it through the ByRef argument.
        Using form As New Form With {.Name = "FExcludeAccessories", .Text = "caption"}
            Dim panel As New Panel With {.Name = "Panel1"}
            ' The check box sits inside a panel, so filling must go down into child containers.
            ' The text box has no entry and keeps the "typed" text it was given.
            Dim check As New CheckBox With {.Name = "CheckBoxDontAskAgain", .Text = ""}
            Dim free As New TextBox With {.Name = "txtFree", .Text = "typed"}
            panel.Controls.Add(check)
            form.Controls.Add(panel)
            form.Controls.Add(free)

            Dim caption As String = form.Text
            Dim res As New ResManager
            res.UpdateFromResourceFile(form.Controls, caption)

            Assert.Equal("Exclude Accessories", caption)
            Assert.Equal("Don't show again.", check.Text)
            Assert.Equal("typed", free.Text)
        End Using
    End Sub
End Class
