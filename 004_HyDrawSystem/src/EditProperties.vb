Option Explicit On

Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Threading
Imports System.EventArgs
Imports System.Reflection.Assembly
Imports System.Type
Imports VestLocalization
Partial Public Class Editproperties
    ''' <summary>
    ''' Extends the stock PropertyGrid so that Tab moves the selection to the next visible property
    ''' row instead of moving focus out of the grid.
    ''' </summary>
    Public Class MyPropertygrid
        Inherits PropertyGrid
        ''' <summary>
        ''' Standard Win32 codes: the key-down window message and the Tab virtual key, compared
        ''' against the raw message below.
        ''' </summary>
        Const WM_KEYDOWN As Int32 = &H100
        Const VK_TAB As Int32 = &H9

        ''' <summary>
        ''' Climbs from the selected row up to the root, flattens the visible rows in display order
        ''' with FindItems, and selects the row after the current one. If the selected row is not in
        ''' that list, such as a category row, IndexOf gives -1, so the first property row is
        ''' chosen. On the last row the selection stays put.
        ''' </summary>
        Protected Overrides Function ProcessKeyPreview(ByRef m As System.Windows.Forms.Message) As Boolean

            If m.Msg = WM_KEYDOWN Then

                Dim keyDown = m.WParam

                If keyDown = VK_TAB Then
                    Dim gi As GridItem = Me.SelectedGridItem
                    Dim cGridItem As GridItem
                    ' With nothing selected, Tab is reported as unhandled and the base preview is
                    ' not consulted.
                    If gi Is Nothing Then Return False
                    cGridItem = gi
                    Do Until cGridItem.GridItemType = GridItemType.Root
                        cGridItem = cGridItem.Parent
                    Loop
                    Dim gridItems As List(Of GridItem) = New List(Of GridItem)
                    Me.FindItems(cGridItem, gridItems)
                    Dim selCurrent As Integer = gridItems.IndexOf(gi)

                    If selCurrent + 1 < gridItems.Count Then
                        ' Interlocked.Increment raises selCurrent by one and returns the new
                        ' value, so this picks the following row. With 3 rows and the second
                        ' selected, selCurrent goes from 1 to 2 and the third row is selected.
                        Me.SelectedGridItem = gridItems.Item(Interlocked.Increment(selCurrent))
                        Me.SelectedGridItem.Select()
                        ' Sends an F4 keystroke and waits for it to be processed, aimed at the row
                        ' that now has focus.
                        SendKeys.SendWait("{F4}")

                    End If
                    ' Tab is consumed even when no next row exists, so focus never leaves the grid
                    ' by Tab.
                    Return True
                End If

            End If

            Return MyBase.ProcessKeyPreview(m)

        End Function
        Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As GridItem)

            Dim formrect As System.Drawing.Rectangle
            formrect = Me.RectangleToScreen(Me.ClientRectangle)
            If formrect.Contains(Cursor.Position) Then
            Else
                Exit Sub
            End If
        End Sub
        ''' <summary>
        ''' Depth-first walk that appends property rows in display order. Root and category rows add
        ''' only their children. A property row adds itself, then its children only while expanded.
        ''' Array-value rows and their subtrees add nothing.
        ''' </summary>
        Private Sub FindItems(ByVal item As GridItem, ByVal gridItems As List(Of GridItem))
            Select Case item.GridItemType()
                Case GridItemType.Category, GridItemType.Root
                    For Each gi As GridItem In item.GridItems
                        Me.FindItems(gi, gridItems)
                    Next
                Case GridItemType.Property
                    gridItems.Add(item)
                    If item.Expanded Then
                        For Each gi As GridItem In item.GridItems
                            Me.FindItems(gi, gridItems)
                        Next
                    End If
                Case GridItemType.ArrayValue
            End Select
        End Sub
    End Class
    ''' <summary>
    ''' Re-raised from the inner grid's SelectedGridItemChanged with this control as sender, so
    ''' handlers never see the inner grid.
    ''' </summary>
    Public Delegate Sub SelectedGridItemChangedEventHandler(sender As Object, e As SelectedGridItemChangedEventArgs)
    Public Event SelectedGridItemChanged As SelectedGridItemChangedEventHandler
    ''' <summary>
    ''' Raised from both the grid's Enter and GotFocus handlers, so one focus change can deliver it
    ''' twice.
    ''' </summary>
    Friend Delegate Sub GridEnterEventHandler(sender As Object, e As GridItem)
    Friend Event GridEnter As GridEnterEventHandler

    Friend Delegate Sub GridMouseClickEventHandler(sender As Object, e As GridItem)
    ''' <summary>
    ''' Raised after any mouse click on a direct child of the grid, carrying the row selected at
    ''' that moment.
    ''' </summary>
    Friend Event GridMouseClick As GridMouseClickEventHandler

    Friend Delegate Sub GridKeyDownEventHandler(sender As Object, e As GridItem)
    ''' <summary>
    ''' Raised from the key-down hook set up in AddChildControlHandlers, with the sender of the key
    ''' event rather than this control.
    ''' </summary>
    Friend Event GridKeyDown As GridKeyDownEventHandler
    ''' <summary>
    ''' Like the other button events that take a SelectedItem, it passes the Value of the selected
    ''' grid row, not the object shown in the grid.
    ''' </summary>
    Public Delegate Sub DeleteButtonClickEventHandler(sender As Object, e As EventArgs, SelectedItem As Object)
    Public Event DeleteButtonClick As DeleteButtonClickEventHandler
    ''' <summary>
    ''' True when the checkbox becomes checked and false when unchecked. An indeterminate state
    ''' raises nothing.
    ''' </summary>
    Friend Delegate Sub IncludeInPartListClickEventHandler(checkedstatus As Boolean)
    Friend Event IncludeInPartListClick As IncludeInPartListClickEventHandler

    ''' <summary>
    ''' ConfigureCartridge, CompleteCartridgeInfo and ConnectionLineSize are raised by
    ''' BtnConfCartridge_Click, BtncmpCardInfo_Click and BtnLineSize_Click with the selected row's
    ''' value.
    ''' </summary>
    Friend Delegate Sub ConfigureCartridgeEventHandler(sender As Object, e As EventArgs, SelectedItem As Object)
    Friend Event ConfigureCartridge As ConfigureCartridgeEventHandler

    Friend Delegate Sub CompleteCartridgeInfoEventHandler(sender As Object, e As EventArgs, SelectedItem As Object)
    Friend Event CompleteCartridgeInfo As CompleteCartridgeInfoEventHandler
    Friend Delegate Sub ConnectionLineSizeEventHandler(sender As Object, e As EventArgs, SelectedItem As Object)
    Friend Event ConnectionLineSize As ConnectionLineSizeEventHandler

    Friend Delegate Sub EditPortConnectionDataEventHandler(sender As Object, e As EventArgs, SelectedItem As Object)
    Friend Event EditPortConnectionData As EditPortConnectionDataEventHandler

    ''' <summary>
    ''' FetchDocument and FetchCADFiles are raised by BtnDocument_Click and BtnCADFiles_Click with
    ''' no selected value.
    ''' </summary>
    Friend Delegate Sub FetchDocumentEventHandler(sender As Object, e As EventArgs)
    Friend Event FetchDocument As FetchDocumentEventHandler

    Friend Delegate Sub FetchCADFilesEventHandler(sender As Object, e As EventArgs)
    Friend Event FetchCADFiles As FetchCADFilesEventHandler

    Friend Delegate Sub NewButtonClickEventHandler(sender As Object, e As EventArgs)
    Friend Event NewButtonClick As NewButtonClickEventHandler

    Public Delegate Sub FetchButtonClickEventHandler(sender As Object, e As EventArgs)
    Public Event FetchButtonClick As FetchButtonClickEventHandler

    Friend Delegate Sub SaveButtonClickEventHandler(sender As Object, e As EventArgs, SelectedItem As Object)
    Friend Event SaveButtonClick As SaveButtonClickEventHandler

    Friend Delegate Sub NoteButtonClickEventHandler(sender As Object, e As EventArgs)
    Friend Event NoteButtonClick As NoteButtonClickEventHandler

    ''' <summary>
    ''' Same state mapping as IncludeInPartListClick, driven by the Plug Port checkbox.
    ''' </summary>
    Friend Delegate Sub PortPluggedClickEventHandler(checkedstatus As Boolean)
    Friend Event PortPluggedClick As PortPluggedClickEventHandler
    ''' <summary>
    ''' Splitter position, in pixels, applied to the grid when the control loads and whenever
    ''' InitialColumnWidth is set.
    ''' </summary>
    Dim m_InitialColumnWidth As Integer = 100
    Dim m_PropertyGridView As Control
    ''' <summary>
    ''' The grid's inline text editor, found by type name in Editproperties_Load. The clipboard
    ''' methods below read it, so they need the control to have loaded first.
    ''' </summary>
    Dim m_PropertyGridViewEdit As TextBox
    ''' <summary>
    ''' Supplies the culture for the type-name comparisons in Load and localizes texts and tooltips
    ''' in the constructor.
    ''' </summary>
    Dim resManager As New ResManager
    ''' <summary>
    ''' Created with the control but placed into the lower split pane only in Editproperties_Load.
    ''' </summary>
    Friend WithEvents propgrid As New MyPropertygrid

    ''' <summary>
    ''' Acts only when hwnd matches the string form of the inline editor's window handle, and only
    ''' when the editor text does not begin with "{". Paste replaces any selected text, or inserts
    ''' at the caret when nothing is selected.
    ''' </summary>
    Friend Sub PasteText(ByVal hwnd As String)
        Dim selStart, selLength As Integer
        If m_PropertyGridViewEdit.Handle.ToString() = hwnd Then
            If Not m_PropertyGridViewEdit.Text.StartsWith("{") Then
                selStart = m_PropertyGridViewEdit.SelectionStart
                selLength = m_PropertyGridViewEdit.SelectionLength
                m_PropertyGridViewEdit.Paste()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same handle and "{" checks as PasteText. It cuts only when some text is selected, so an
    ''' empty selection leaves the clipboard unchanged.
    ''' </summary>
    Friend Sub CutText(ByVal hwnd As String)
        Dim selStart, selLength As Integer
        If m_PropertyGridViewEdit.Handle.ToString() = hwnd Then
            If Not m_PropertyGridViewEdit.Text.StartsWith("{") Then
                selStart = m_PropertyGridViewEdit.SelectionStart
                selLength = m_PropertyGridViewEdit.SelectionLength
                If m_PropertyGridViewEdit.SelectionLength > 0 Then m_PropertyGridViewEdit.Cut()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same checks as CutText, but copies the selection and leaves the text unchanged.
    ''' </summary>
    Friend Sub CopyText(ByVal hwnd As String)
        Dim selStart, selLength As Integer
        If m_PropertyGridViewEdit.Handle.ToString() = hwnd Then
            If Not m_PropertyGridViewEdit.Text.StartsWith("{") Then
                selStart = m_PropertyGridViewEdit.SelectionStart
                selLength = m_PropertyGridViewEdit.SelectionLength
                If m_PropertyGridViewEdit.SelectionLength > 0 Then m_PropertyGridViewEdit.Copy()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like the Delete key. With "12345", start 1 and length 2, the text becomes "145". With
    ''' no selection and the caret at 1, one character goes and the text becomes "1345". With the
    ''' caret at the end, nothing changes.
    ''' </summary>
    Friend Sub DeleteText(ByVal hwnd As String)
        Dim selStart, selLength As Integer
        If m_PropertyGridViewEdit.Handle.ToString() = hwnd Then
            If Not m_PropertyGridViewEdit.Text.StartsWith("{") Then
                selStart = m_PropertyGridViewEdit.SelectionStart
                selLength = m_PropertyGridViewEdit.SelectionLength
                If m_PropertyGridViewEdit.SelectionLength > 0 Then
                    m_PropertyGridViewEdit.Text = m_PropertyGridViewEdit.Text.Remove(selStart, selLength)
                    ' Assigning Text moves the caret, so it is put back at the deletion point when
                    ' that point is past the start.
                    If selStart > 0 Then m_PropertyGridViewEdit.SelectionStart = selStart
                ElseIf selStart < m_PropertyGridViewEdit.Text.Length Then
                    m_PropertyGridViewEdit.Text = m_PropertyGridViewEdit.Text.Remove(selStart, 1)
                    If selStart > 0 Then m_PropertyGridViewEdit.SelectionStart = selStart
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects the first row whose label equals ItemLabel exactly. Only the root's direct children
    ''' are searched, so rows nested under categories or expanded properties are not reached. It
    ''' does nothing when no row is selected or the grid pane is collapsed.
    ''' </summary>
    Friend Sub HighligtItem(ByVal ItemLabel As String)
        Dim CurGridItem As GridItem = getGridRoot(propgrid.SelectedGridItem)
        Dim ItemCount As Integer
        If CurGridItem IsNot Nothing And PropSplContainer.Panel2Collapsed = False Then
            ItemCount = CurGridItem.GridItems.Count
            For Each aGridItem As GridItem In CurGridItem.GridItems
                If aGridItem.Label = ItemLabel Then
                    propgrid.SelectedGridItem = aGridItem
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Public Property InitialColumnWidth() As Integer

        Get
            Return m_InitialColumnWidth
        End Get
        Set(ByVal value As Integer)
            m_InitialColumnWidth = value
            ' The new width takes effect at once through the reflection call, not only at the next
            ' load.
            SetPropertyGridColumnWidth(m_InitialColumnWidth)

        End Set
    End Property
    ''' <summary>
    ''' The getter and setter map directly to Panel2Collapsed, so true means the grid pane is
    ''' collapsed.
    ''' </summary>
    Public Property PropertyVisible() As Boolean
        Get
            PropertyVisible = PropSplContainer.Panel2Collapsed
        End Get
        Set(ByVal value As Boolean)
            PropSplContainer.Panel2Collapsed = value
        End Set
    End Property

    Public Property SelectedObjects() As Object()
        Get
            SelectedObjects = propgrid.SelectedObjects
        End Get
        Set(ByVal value As Object())
            ' Clears the grid before assigning, then enables or disables the five header buttons
            ' by whether value is Nothing. Pending window messages are pumped around the refresh.
            ' Any exception is discarded, leaving the buttons in whatever state they had reached.
            ' Unlike SelectedObject, this setter does not touch the part-list checkbox.
            Try
                Application.DoEvents()
                Application.DoEvents()
                Application.DoEvents()
                propgrid.SelectedObjects = Nothing
                propgrid.SelectedObjects = value
                If value Is Nothing Then
                    SaveButton.Enabled = False
                    NewButton.Enabled = False
                    FetchButton.Enabled = False
                    DeleteButton.Enabled = False
                    NoteButton.Enabled = False
                Else
                    NoteButton.Enabled = True
                    SaveButton.Enabled = True
                    NewButton.Enabled = True
                    FetchButton.Enabled = True
                    DeleteButton.Enabled = True
                End If
                Application.DoEvents()
                Application.DoEvents()
                Application.DoEvents()
                propgrid.Refresh()
                Application.DoEvents()
                Application.DoEvents()
                Application.DoEvents()
                Application.DoEvents()
                Application.DoEvents()
                Application.DoEvents()

            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Property SelectedObject() As Object
        Get
            SelectedObject = propgrid.SelectedObject
        End Get
        Set(ByVal value As Object)
            Try
                ' If we don't reset the selected object, the value doesn't
                ' get properly updated.
                propgrid.SelectedObject = Nothing
                ' A Nothing value leaves the grid empty after the reset above. Only a real object
                ' is assigned and refreshed.
                If Not value Is Nothing Then propgrid.SelectedObject = value : propgrid.Refresh()

                ' Resizes the control to fit the rows of the newly shown object.
                SetGridMinHeight()
            Catch ex As Exception

            Finally
                ' Button state is taken from what the grid actually holds, so it is right even if
                ' the assignment threw. This also overrides any earlier DeleteButtonEnabled
                ' setting on every new selection.
                If propgrid.SelectedObject Is Nothing Then
                    SaveButton.Enabled = False
                    NewButton.Enabled = False
                    FetchButton.Enabled = False
                    DeleteButton.Enabled = False
                    NoteButton.Enabled = False
                    ChkIncludePartList.Enabled = False
                Else
                    NoteButton.Enabled = True
                    SaveButton.Enabled = True
                    NewButton.Enabled = True
                    FetchButton.Enabled = True
                    DeleteButton.Enabled = True
                    ChkIncludePartList.Enabled = True
                End If
            End Try

        End Set
    End Property
    Public Property CaptionFontBold() As Boolean
        Get
            CaptionFontBold = True
        End Get
        Set(ByVal value As Boolean)
            ' Builds a new Font from the current one, keeping family and size and changing only
            ' the style.
            If value Then
                lblCatagory.Font = New System.Drawing.Font(lblCatagory.Font, FontStyle.Bold)
            Else
                lblCatagory.Font = New System.Drawing.Font(lblCatagory.Font, FontStyle.Regular)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The designer starts Save and Fetch visible and the other header buttons and checkboxes
    ''' hidden. These properties let the host show each one.
    ''' </summary>
    Public Property FetchButtonVisible() As Boolean
        Get
            FetchButtonVisible = FetchButton.Visible
        End Get
        Set(ByVal value As Boolean)
            FetchButton.Visible = value
        End Set
    End Property
    Public Property ExpandCollapseButtonVisible() As Boolean
        Get
            ExpandCollapseButtonVisible = ExColButton.Visible
        End Get
        Set(ByVal value As Boolean)
            ExColButton.Visible = value
        End Set
    End Property

    Public Property NewButtonVisible() As Boolean
        Get
            NewButtonVisible = NewButton.Visible
        End Get
        Set(ByVal value As Boolean)
            NewButton.Visible = value
        End Set
    End Property
    Public Property IncludeinPartListVisible() As Boolean
        Get
            IncludeinPartListVisible = ChkIncludePartList.Visible
        End Get
        Set(ByVal value As Boolean)
            ChkIncludePartList.Visible = value
        End Set
    End Property

    Public Property SaveButtonVisible() As Boolean
        Get
            SaveButtonVisible = SaveButton.Visible
        End Get
        Set(ByVal value As Boolean)
            SaveButton.Visible = value
        End Set
    End Property
    Public Property NoteButtonVisible() As Boolean
        Get
            NoteButtonVisible = NoteButton.Visible
        End Get
        Set(ByVal value As Boolean)
            NoteButton.Visible = value
        End Set
    End Property
    Public Property DeleteButtonVisible() As Boolean
        Get
            DeleteButtonVisible = DeleteButton.Visible
        End Get
        Set(ByVal value As Boolean)
            DeleteButton.Visible = value
        End Set
    End Property
    Public Property DeleteButtonEnabled() As Boolean
        Get
            DeleteButtonEnabled = DeleteButton.Enabled
        End Get
        Set(ByVal value As Boolean)
            DeleteButton.Enabled = value
        End Set
    End Property
    Public Property Caption() As String
        Get
            Caption = lblCatagory.Text
        End Get
        Set(ByVal value As String)
            lblCatagory.Text = value
        End Set
    End Property
    ''' <summary>
    ''' Handles CheckStateChanged, so the event fires once per state change. An indeterminate state
    ''' raises nothing.
    ''' </summary>
    Public Sub ChkPluggedPort_CheckedChanged(sender As Object, e As EventArgs) Handles ChkPlugPort.CheckStateChanged

        If ChkPlugPort.CheckState = CheckState.Checked Then
            RaiseEvent PortPluggedClick(True)
        ElseIf ChkPlugPort.CheckState = CheckState.Unchecked Then
            RaiseEvent PortPluggedClick(False)
        Else

        End If
    End Sub
    ''' <summary>
    ''' Hooks MouseClick on every direct child of the grid, and KeyDown on the second child of the
    ''' grid's third child control. It depends on the grid having built its child controls, which is
    ''' why Load calls it only after the grid is set up.
    ''' </summary>
    Private Sub AddChildControlHandlers()
        ' Adding control to detect clicking on the property (name, e.g.)
        ' portion of each grid item.
        For Each ctl As Control In Me.propgrid.Controls

            AddHandler ctl.MouseClick, AddressOf OnChildControlMouseDown
        Next

        ' Adding control to detect clicking on item's value portion, e.g.
        ' When a dropdown button is to be exposed.
        ' Mono's PropertyGrid has no such child; there the value editor gets no extra handler.
        If Me.propgrid.Controls.Count > 2 AndAlso Me.propgrid.Controls(2).Controls.Count > 1 Then
            AddHandler Me.propgrid.Controls(2).Controls(1).KeyDown,
                AddressOf OnChildControlKeyDown
        End If
    End Sub
    ''' <summary>
    ''' Recomputes the control height on each click, because a click may have expanded or collapsed
    ''' a row. Layout is suspended around the resize, and GridMouseClick is raised even when no
    ''' object is shown.
    ''' </summary>
    Private Sub OnChildControlMouseDown(ByVal sender As Object,
                ByVal e As MouseEventArgs)

        Me.propgrid.SuspendLayout()
        If Not Me.SelectedObject Is Nothing Then

            Dim objType As Type = Me.propgrid.SelectedObject.GetType()
            Dim objName As String = ""
            Dim objProperties() As PropertyInfo = objType.GetProperties()
            SetGridMinHeight()

        End If
        Me.propgrid.ResumeLayout()
        RaiseEvent GridMouseClick(Me, Me.propgrid.SelectedGridItem)
    End Sub

    Private Sub OnChildControlKeyDown(ByVal sender As Object,
                ByVal e As KeyEventArgs)
        RaiseEvent GridKeyDown(sender, Me.propgrid.SelectedGridItem)
    End Sub
    ''' <summary>
    ''' Toggles the grid pane from the arrow button or a double-click on either header panel.
    ''' Collapsing fixes the height at 24 and shows image 0. Expanding shows image 1 and sizes to
    ''' the rows. The designer starts with image 1, matching the expanded state.
    ''' </summary>
    Private Sub ExpandORCollapse(sender As Object, ByVal e As EventArgs) Handles ExColButton.Click, Panel1.DoubleClick, Panel2.DoubleClick
        If PropSplContainer.Panel2Collapsed = False Then
            PropSplContainer.Panel2Collapsed = True
            ExColButton.Image = ImageList1.Images(0)
            Me.Height = 24
        Else
            PropSplContainer.Panel2Collapsed = False
            ExColButton.Image = ImageList1.Images(1)
            SetGridMinHeight()
        End If
    End Sub
    ''' <summary>
    ''' Height is scale × 16 × (rows + 1) + 14, where scale is the screen's vertical DPI over 96,
    ''' rounded to two places. With 4 top-level rows, one expanded with 2 children, rows = 6, so at
    ''' 96 DPI the height is 126 and at 144 DPI it is 182. Any failure leaves the height unchanged.
    ''' </summary>
    Public Function SetGridMinHeight() As Integer
        Try

            Dim dpiy As Integer
            Using g As Graphics = Me.CreateGraphics()
                dpiy = CInt(g.DpiY)
            End Using

            Dim ScaleFactor As Double = Math.Round((dpiy / 96), 2)
            Dim CurGridItem As GridItem = getGridRoot(propgrid.SelectedGridItem)
            If CurGridItem IsNot Nothing And PropSplContainer.Panel2Collapsed = False Then
                ' Counts the root's direct children, then adds every row revealed under expanded
                ' items.
                Dim ItemCount As Integer = CurGridItem.GridItems.Count
                For Each aGridItem As GridItem In CurGridItem.GridItems
                    ItemCount = ItemCount + getGridCount(aGridItem)
                Next
                Me.Height = CInt(ScaleFactor * 16 * (ItemCount + 1) + 20 - 6)
            Else
                ' Header-only height. At 96 DPI this is 16 + 8 = 24, the same height
                ' ExpandORCollapse sets when collapsing.
                Me.Height = CInt(ScaleFactor * 16 * 1 + 20 - 12)

            End If
        Catch ex As Exception

        End Try

    End Function

    Private Sub Editproperties_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' CheckForIllegalCrossThreadCalls is a shared property of Control, so this turns off the
        ' cross-thread access check for every control in the process, not just this one.
        CheckForIllegalCrossThreadCalls = False
        propgrid.BackColor = SystemColors.ButtonFace
        propgrid.Dock = DockStyle.Fill
        propgrid.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        propgrid.HelpVisible = False
        propgrid.LineColor = SystemColors.Control
        propgrid.Location = New Point(0, 0)
        propgrid.Name = "PropGrid"
        propgrid.PropertySort = PropertySort.NoSort
        propgrid.SelectedObject = Nothing
        propgrid.Size = New System.Drawing.Size(463, 54)
        propgrid.TabIndex = 0
        propgrid.TabStop = False
        propgrid.ToolbarVisible = False
        ' The grid has to sit in its pane and have its child controls before the editor search and
        ' handler hookup below run.
        PropSplContainer.Panel2.Controls.Add(propgrid)

        For Each propgridcontrol As Control In propgrid.Controls
            ' Finds the grid's internal view and its inline edit box by comparing upper-cased type
            ' names under the culture from resManager. If no match is found, the fields stay
            ' Nothing.
            If propgridcontrol.GetType.Name.ToUpper(resManager.GetEnCurrentCulture) = "PROPERTYGRIDVIEW" Then
                m_PropertyGridView = propgridcontrol
                For Each propgridviewcontrol As Control In propgridcontrol.Controls
                    If propgridviewcontrol.GetType.Name.ToUpper(resManager.GetEnCurrentCulture) = "GRIDVIEWEDIT" Then
                        m_PropertyGridViewEdit = propgridviewcontrol
                        Exit For
                    End If
                Next propgridviewcontrol
                Exit For
            End If
        Next propgridcontrol
        ' Hooks mouse and key events, then applies the stored column width. Both reach into the
        ' grid's child controls by position.
        AddChildControlHandlers()
        SetPropertyGridColumnWidth(m_InitialColumnWidth)
    End Sub

    Private Sub PropGrid_Enter(sender As Object, e As EventArgs) Handles propgrid.Enter

        RaiseEvent GridEnter(Me, Me.propgrid.SelectedGridItem)
    End Sub

    Private Sub PropGrid_GotFocus(sender As Object, e As EventArgs) Handles propgrid.GotFocus
        RaiseEvent GridEnter(Me, Me.propgrid.SelectedGridItem)
    End Sub

    ''' <summary>
    ''' The empty Try block has no effect, so the event is always forwarded to subscribers.
    ''' </summary>
    Private Sub PropGrid_SelectedGridItemChanged(sender As Object, e As SelectedGridItemChangedEventArgs) Handles propgrid.SelectedGridItemChanged
        Try
        Catch ex As Exception

        End Try
        RaiseEvent SelectedGridItemChanged(Me, e)

    End Sub

    ''' <summary>
    ''' Redraws the whole grid after an edit, so values that depend on the edited one are shown
    ''' fresh.
    ''' </summary>
    Private Sub PropGrid_PropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles propgrid.PropertyValueChanged
        propgrid.Refresh()
    End Sub

    ''' <summary>
    ''' Walks up through Parent until it reaches a Root item. Nothing in gives Nothing out.
    ''' </summary>
    Private Function getGridRoot(ByVal Item As GridItem) As GridItem
        'Return the Root node of this item
        If Item IsNot Nothing Then
            If Item.GridItemType = GridItemType.Root Then
                getGridRoot = Item
            ElseIf Item.Parent.GridItemType = GridItemType.Root Then
                getGridRoot = Item.Parent
            Else
                getGridRoot = getGridRoot(Item.Parent)
            End If
        Else
            getGridRoot = Nothing
        End If

    End Function

    ''' <summary>
    ''' Counts the rows shown under Item, excluding Item itself. A collapsed item counts 0. If Item
    ''' is expanded with 3 children and one of them is expanded with 2, the result is 3 + 2 = 5.
    ''' </summary>
    Private Function getGridCount(ByVal Item As GridItem) As Integer
        'Return the number of items underneath this item including the any expanded sub items
        If Item IsNot Nothing Then
            If Item.Expanded Then
                getGridCount += Item.GridItems.Count
                For Each aGridItem As GridItem In Item.GridItems
                    getGridCount += getGridCount(aGridItem)
                Next
            Else
                getGridCount = 0
            End If
        Else
            getGridCount = 0
        End If
    End Function

    Private Sub NoteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoteButton.Click
        RaiseEvent NoteButtonClick(Me, e)
    End Sub

    Private Sub FetchButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FetchButton.Click
        RaiseEvent FetchButtonClick(Me, e)
    End Sub

    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        ' Sends the Value of the currently selected grid row.
        RaiseEvent SaveButtonClick(Me, e, propgrid.SelectedGridItem.Value)
    End Sub
    ''' <summary>
    ''' Moves the split between the name and value columns by calling MoveSplitterTo, through
    ''' reflection, on the grid's third child control.
    ''' </summary>
    Public Sub SetPropertyGridColumnWidth(ByVal width As Integer)
        Dim propctrl As Control = DirectCast(propgrid.Controls(2), Control)
        RunInstanceMethod(propctrl.GetType(), "MoveSplitterTo", propctrl, New Object() {width})
    End Sub
    ''' <summary>
    ''' Includes non-public members in the search, so methods that are not public can be invoked.
    ''' </summary>
    Private Shared Function RunInstanceMethod(t As System.Type, strMethod As String, objInstance As Object, aobjParams As Object()) As Object
        Dim eFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Return RunMethod(t, strMethod, objInstance, aobjParams, eFlags)
    End Function
    ''' <summary>
    ''' Any exception is rethrown unchanged. An exception thrown inside the invoked method reaches
    ''' the caller wrapped in a TargetInvocationException by MethodInfo.Invoke.
    ''' </summary>
    Private Shared Function RunMethod(t As Type, strMethod As String, objInstance As Object, aobjParams As Object(), eFlags As BindingFlags) As Object

        Try
            Dim m As Reflection.MethodInfo = t.GetMethod(strMethod, eFlags)
            If m Is Nothing Then
                Return Nothing
            End If
            Return m.Invoke(objInstance, aobjParams)
        Catch
            Throw
        End Try
    End Function

    Private Sub NewButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewButton.Click
        RaiseEvent NewButtonClick(Me, e)
    End Sub
    Private Sub DeleteButton_Click(sender As Object, e As EventArgs) Handles DeleteButton.Click
        ' Passes the selected row's Value, as Save does, rather than the grid's SelectedObject.
        RaiseEvent DeleteButtonClick(Me, e, propgrid.SelectedGridItem.Value)
    End Sub
    Private Sub ChkIncludePartList_CheckedChanged(sender As Object, e As EventArgs) Handles ChkIncludePartList.CheckedChanged
        If ChkIncludePartList.CheckState = CheckState.Checked Then
            RaiseEvent IncludeInPartListClick(True)
        ElseIf ChkIncludePartList.CheckState = CheckState.Unchecked Then
            RaiseEvent IncludeInPartListClick(False)
        Else

        End If
    End Sub
    Private Sub BtnConfCartridge_Click(sender As Object, e As EventArgs)
        RaiseEvent ConfigureCartridge(Me, e, propgrid.SelectedGridItem.Value)
    End Sub

    Private Sub BtncmpCardInfo_Click(sender As Object, e As EventArgs)
        RaiseEvent CompleteCartridgeInfo(Me, e, propgrid.SelectedGridItem.Value)
    End Sub

    Private Sub BtnLineSize_Click(sender As Object, e As EventArgs)
        RaiseEvent ConnectionLineSize(Me, e, propgrid.SelectedGridItem.Value)
    End Sub

    Private Sub BtnEditData_Click(sender As Object, e As EventArgs) Handles BtnEditData.Click
        RaiseEvent EditPortConnectionData(Me, e, propgrid.SelectedGridItem.Value)
    End Sub
    Private Sub BtnDocument_Click(sender As Object, e As EventArgs)
        RaiseEvent FetchDocument(Me, e)
    End Sub
    Private Sub BtnCADFiles_Click(sender As Object, e As EventArgs)
        RaiseEvent FetchCADFiles(Me, e)
    End Sub

    ''' <summary>
    ''' Localization has to follow InitializeComponent, because it walks the controls and the
    ''' tooltip component that InitializeComponent creates.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)
        resManager.UpdateToolTipFromResourseFile(Me.Controls, Me.ToolTip1)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
