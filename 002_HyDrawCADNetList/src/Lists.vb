Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Ordered collection of NetList nets. Order matters, because UpdateNetNameWithOldName treats lower
''' indexes as rows above and settles name clashes by position.
''' </summary>
Public Class NetLists
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Returns Nothing when the collection is empty. Otherwise an index outside 0 to Count-1 makes
    ''' the underlying list throw ArgumentOutOfRangeException, and the setter throws the same way.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As NetList
        Get
            If Count > 0 Then
                Return CType(List.Item(index), NetList)
            End If
            Return Nothing
        End Get
        Set(ByVal Value As NetList)
            List.Item(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Looks up a net by exact, case-sensitive name. The getter returns the first matching net or
    ''' Nothing. The setter replaces every matching net, since nothing stops names from repeating.
    ''' </summary>
    Default Public Property Item(ByVal NetName As String) As NetList
        Get
            Dim oItem As NetList
            For Each oItem In List
                If oItem.NetName = NetName Then
                    Return oItem
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal Value As NetList)
            For iLoop As Integer = 0 To List.Count - 1
                If List.Item(iLoop).NetName = NetName Then List.Item(iLoop) = Value
            Next
        End Set
    End Property


    ''' <summary>
    ''' Gives a net back its OldName only when it is the best claimant. Among the other nets sharing
    ''' that old name it must have strictly more elements, or tie with the last largest match while
    ''' that match sits at a lower index. It takes the name only if no net above already carries it.
    ''' A net below that carries it gets this net's previous name in exchange. Example: index 0 "N1"
    ''' with old "P1" and 3 elements, index 1 "N2" with old "P1" and 5 elements; at i=0 nothing
    ''' changes, at i=1 5 &gt; 3 and nothing above is named "P1", so index 1 becomes "P1".
    ''' </summary>
    Public Sub UpdateNetNameWithOldName()
        Dim i As Integer, j As Integer, icount As Integer, oldnamerowpos As Integer, strOldName As String
        Dim strNetname As String
        For i = 0 To List.Count - 1
            strOldName = List.Item(i).OldName
            icount = 0 : oldnamerowpos = 0
            ' icount ends as the largest ElementCount among the other nets with the same OldName,
            ' and oldnamerowpos as the last index holding that count. With no match both stay 0.
            For j = 0 To List.Count - 1
                'If blank is used in OLD name then it should not get any net name
                If Not (i = j) AndAlso List.Item(j).OldName = strOldName AndAlso icount <= List.Item(j).ElementCount Then
                    icount = List.Item(j).ElementCount
                    oldnamerowpos = j
                End If
            Next
            ' A net with any elements wins an old name that no other net shares, because icount is
            ' then 0.
            If List.Item(i).ElementCount > icount Then
                ' OldName must be set on every net that reaches here, as Trim is called on it.
                ' Nets made by the one-argument AddNewNet leave it Nothing.
                If Not (List.Item(i).OldName.trim = String.Empty) Then
                    If Not IsNetNameUsedAbove(i - 1, List.Item(i).OldName) Then
                        ' The previous name is kept so that a later net already holding OldName
                        ' can take it over, which keeps the two names from colliding.
                        strNetname = List.Item(i).NetName
                        List.Item(i).NetName = List.Item(i).OldName
                        ResetNetNameIfUsedBelow(i + 1, List.Item(i).OldName, strNetname)
                    End If
                End If
            ElseIf List.Item(i).ElementCount = icount AndAlso oldnamerowpos < i AndAlso Not (List.Item(i).OldName.trim = String.Empty) Then
                'When matching row is above but both have same element count then first row gets Net Name
                If Not IsNetNameUsedAbove(i - 1, List.Item(i).OldName) Then
                    strNetname = List.Item(i).NetName
                    List.Item(i).NetName = List.Item(i).OldName
                    ResetNetNameIfUsedBelow(i + 1, List.Item(i).OldName, strNetname)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renames only the first net at or after StartIndex whose NetName equals oldName; any further
    ''' holders keep it. Callers pass i + 1, so StartIndex equals Count for the last net.
    ''' </summary>
    Private Sub ResetNetNameIfUsedBelow(StartIndex As Integer, oldName As String, NewName As String)
        If StartIndex >= List.Count Then Exit Sub
        For iloop As Integer = StartIndex To List.Count - 1
            If List.Item(iloop).NetName = oldName Then
                List.Item(iloop).NetName = NewName
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scans indexes 0 through EndIndex inclusive. For the first net EndIndex is -1, so the result
    ''' is False.
    ''' </summary>
    Private Function IsNetNameUsedAbove(EndIndex As Integer, NetName As String) As Boolean
        If EndIndex < 0 Then Return False
        For iloop As Integer = 0 To EndIndex
            If List.Item(iloop).NetName = NetName Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Appends without checking for a duplicate name.
    ''' </summary>
    Public Sub AddNet(Item As NetList)
        List.Add(Item)
    End Sub

    ''' <summary>
    ''' Returns the new net so the caller can add its elements. OldName stays Nothing.
    ''' </summary>
    Public Function AddNewNet(NetName As String) As NetList
        Dim oNetList As NetList = New NetList()
        oNetList.NetName = NetName
        List.Add(oNetList)
        Return oNetList
    End Function

    ''' <summary>
    ''' Works like the one-argument overload but also records the earlier name, which
    ''' UpdateNetNameWithOldName later tries to restore.
    ''' </summary>
    Public Function AddNewNet(NetName As String, OldName As String) As NetList
        Dim oNetList As NetList = New NetList()
        oNetList.NetName = NetName
        oNetList.OldName = OldName
        List.Add(oNetList)
        Return oNetList
    End Function

    ''' <summary>
    ''' Always equals Count.
    ''' </summary>
    Public ReadOnly Property NetCount As Integer
        Get
            Return List.Count
        End Get
    End Property

End Class

''' <summary>
''' One net: the ordered NetElement items that are connected together, plus its name, its earlier
''' name, pressure, unit and an error flag.
''' </summary>
Public Class NetList
    Inherits System.Collections.CollectionBase
    ' Declare local variables for each property
    Private mvarNetName As String
    Private mvarNetPressure As String
    Private mvarNetUnit As String
    Private mvarOldName As String

    ''' <summary>
    ''' Starts False and changes only through ErrorInNet.
    ''' </summary>
    Private mvarError As Boolean = False

    Default Public Property Item(ByVal index As Integer) As NetElement
        Get
            If Count > 0 Then
                Return CType(List.Item(index), NetElement)
            End If
            Return Nothing
        End Get
        Set(ByVal Value As NetElement)
            List.Item(index) = Value
        End Set
    End Property

    Public Sub AddElement(Item As NetElement)
        List.Add(Item)
    End Sub
    ''' <summary>
    ''' index may range from 0 to ElementCount; passing ElementCount appends at the end.
    ''' </summary>
    Public Sub AddElementAt(index As Integer, item As NetElement)
        List.Insert(index, item)
    End Sub

    Public Property NetName() As String
        Get
            Return mvarNetName
        End Get
        Set(ByVal Value As String)
            mvarNetName = Value
        End Set
    End Property

    Public Property NetPressure() As String 'Set As String
        Get
            Return mvarNetPressure
        End Get
        Set(ByVal Value As String)
            mvarNetPressure = Value
        End Set
    End Property

    Public Property NetUnit() As String ' Set As String
        Get
            Return mvarNetUnit
        End Get
        Set(ByVal Value As String)
            mvarNetUnit = Value
        End Set
    End Property

    Public Property OldName() As String
        Get
            Return mvarOldName
        End Get
        Set(ByVal Value As String)
            mvarOldName = Value
        End Set
    End Property

    Public Property ErrorInNet() As Boolean
        Get
            Return mvarError
        End Get
        Set(ByVal Value As Boolean)
            mvarError = Value
        End Set
    End Property

    ''' <summary>
    ''' Counts every element, connector elements included. So the counts compared when restoring old
    ''' names include items that NetListString leaves out.
    ''' </summary>
    Public ReadOnly Property ElementCount As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds the comma-separated text of the net, skipping connector elements. An external port
    ''' symbol shows only its DisplayID; any other element shows DisplayID-PortName. Example: valve
    ''' "V1" on port "A", then a connector, then port symbol "P3" give "V1-A, P3".
    ''' </summary>
    Public ReadOnly Property NetListString As String
        Get
            Dim strName As String = String.Empty, i As Integer
            For i = 0 To Count - 1
                If Not (Me.Item(i).IsConnectorElement) Then
                    ' A port symbol with an empty DisplayID leaves strName empty, so the next
                    ' element is written without a leading comma.
                    If strName = String.Empty Then
                        If Me.Item(i).IsExternalPortSymbol Then
                            strName = Me.Item(i).DisplayID.ToString
                        Else
                            strName = Me.Item(i).DisplayID & "-" & Me.Item(i).PortName
                        End If
                    Else
                        If Me.Item(i).IsExternalPortSymbol Then
                            strName = strName & ", " & Me.Item(i).DisplayID
                        Else
                            strName = strName & ", " & Me.Item(i).DisplayID & "-" & Me.Item(i).PortName
                        End If
                    End If
                End If
            Next
            Return strName
        End Get
    End Property

End Class


''' <summary>
''' One component port, or a connector element, as it takes part in a net. String fields start empty
''' so the comparisons below work on unset values.
''' </summary>
Public Class NetElement

    Private mvarItemID As String = String.Empty
    Private mvrShapeName As String = String.Empty
    Private mvarIsConnector As Boolean = False
    Private mvarPortName As String = String.Empty
    Private mvarPorInternaltName As String = String.Empty
    Private mvarPortID As Long
    Private mvarComponentType As String = String.Empty
    Private mvarComponentGroup As String = String.Empty
    Private mvarDisplayItemID As String = String.Empty

    Private mvarComponentHandle As String = String.Empty
    Private mvarConnIDentity As String = String.Empty
    ''' <summary>
    ''' Nothing here gives the default value of the ObjectId structure.
    ''' </summary>
    Private mvarObjectID As ObjectId = Nothing

    ''' <summary>
    ''' Compares ComponentType with "PORT" after upper-casing both under a fixed en-US culture, so
    ''' the result does not depend on the thread's culture. ComponentType must not be Nothing.
    ''' </summary>
    Public ReadOnly Property IsExternalPortSymbol() As Boolean
        Get
            Dim objCultureInfo = New System.Globalization.CultureInfo("en-US")
            If mvarComponentType.ToUpper(objCultureInfo) = "Port".ToUpper(objCultureInfo) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' A non-empty ComponentTypeGroup decides alone, and ComponentType is checked only when the
    ''' group is empty. Both tests are case-sensitive substring matches for "Slipin" or "Slip-in".
    ''' Example: group "Valves" with type "Slip-in valve" gives False.
    ''' </summary>
    Public ReadOnly Property IsSlipInCartridgeSymbol() As Boolean
        Get
            If Not (mvarComponentGroup = String.Empty) Then
                If (mvarComponentGroup.Contains("Slipin") Or mvarComponentGroup.Contains("Slip-in")) Then
                    Return True
                End If
                Return False
            End If

            If (mvarComponentType.Contains("Slipin") Or mvarComponentType.Contains("Slip-in")) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property ComponentType() As String
        Get
            Return mvarComponentType
        End Get
        Set(ByVal Value As String)
            mvarComponentType = Value
        End Set
    End Property

    Public Property ComponentTypeGroup() As String
        Get
            Return mvarComponentGroup
        End Get
        Set(ByVal Value As String)
            mvarComponentGroup = Value
        End Set
    End Property
    Public Property PortID As Long
        Get
            Return mvarPortID
        End Get
        Set(ByVal Value As Long)
            mvarPortID = Value
        End Set
    End Property
    Public Property IsConnectorElement() As Boolean
        Get
            Return mvarIsConnector
        End Get
        Set(ByVal Value As Boolean)
            mvarIsConnector = Value
        End Set
    End Property
    Public Property PortName() As String
        Get
            Return mvarPortName
        End Get
        Set(ByVal Value As String)
            mvarPortName = Value
        End Set
    End Property

    Public Property PortInternalName() As String
        Get
            Return mvarPorInternaltName
        End Get
        Set(ByVal Value As String)
            mvarPorInternaltName = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the display value when one is set, otherwise ItemID. The setter writes only the
    ''' display value, so setting it to an empty string restores the ItemID fallback.
    ''' </summary>
    Public Property DisplayID() As String
        Get
            If Not (mvarDisplayItemID = String.Empty) Then
                Return mvarDisplayItemID
            End If
            Return mvarItemID
        End Get
        Set(ByVal Value As String)
            mvarDisplayItemID = Value
        End Set
    End Property

    Public Property ItemID() As String
        Get
            Return mvarItemID
        End Get
        Set(ByVal Value As String)
            mvarItemID = Value
        End Set
    End Property

    Public Property ShapeName() As String
        Get
            Return mvrShapeName
        End Get
        Set(ByVal Value As String)
            mvrShapeName = Value
        End Set
    End Property
    Public Property ComponentHandle() As String
        Get
            Return mvarComponentHandle
        End Get
        Set(ByVal Value As String)
            mvarComponentHandle = Value
        End Set
    End Property

    Public Property ConnIdentity() As String
        Get
            Return mvarConnIDentity
        End Get
        Set(ByVal Value As String)
            mvarConnIDentity = Value
        End Set
    End Property

    Public Property ObjectID() As ObjectId
        Get
            Return mvarObjectID
        End Get
        Set(ByVal Value As ObjectId)
            mvarObjectID = Value
        End Set
    End Property


End Class
