Class CPortSizeList
    ''' <summary>
    ''' Number of rows added so far; the last valid row index is also this value, because rows start
    ''' at 1.
    ''' </summary>
    Private mvarCount As Integer
    ''' <summary>
    ''' Cursor row that every field property reads and writes. Nothing checks it against Count.
    ''' </summary>
    Private mvarIndex As Integer
    ''' <summary>
    ''' Parallel arrays with one element per row, at indexes 1 through Count. Element 0 exists but
    ''' is never filled by AddItem or picked by DefaultPortIndex.
    ''' </summary>
    Private mvarID() As Integer
    Private mvarPortSize() As String
    Private mvarDescription() As String
    Private mvarPortType() As String
    Private mvarMaxPressurePSI() As String
    Private mvarPressureMaxFlowGPM() As String
    Private mvarReturnMaxFlowGPM() As String
    Private mvarCavityFootprintName() As String
    Private mvarMounting() As String
    Private mvarNominalID() As String
    Private mvarWithOring() As Boolean
    Private mvarWithThroughBoltHoles() As Boolean

    ''' <summary>
    ''' Appends an empty row and moves the cursor onto it, so the property sets that follow fill in
    ''' that new row.
    ''' </summary>
    Friend Sub AddItem()
        mvarCount = mvarCount + 1
        mvarIndex = mvarCount
        ' ReDim Preserve keeps existing rows, so each call copies every array once. Adding n rows
        ' copies on the order of n squared elements.
        ReDim Preserve mvarID(mvarCount)
        ReDim Preserve mvarPortSize(mvarCount)
        ReDim Preserve mvarDescription(mvarCount)
        ReDim Preserve mvarPortType(mvarCount)
        ReDim Preserve mvarMaxPressurePSI(mvarCount)
        ReDim Preserve mvarPressureMaxFlowGPM(mvarCount)
        ReDim Preserve mvarReturnMaxFlowGPM(mvarCount)
        ReDim Preserve mvarCavityFootprintName(mvarCount)
        ReDim Preserve mvarMounting(mvarCount)
        ReDim Preserve mvarNominalID(mvarCount)
        ReDim Preserve mvarWithOring(mvarCount)
        ReDim Preserve mvarWithThroughBoltHoles(mvarCount)
    End Sub

    ''' <summary>
    ''' Every field property works on row mvarIndex. Set Index first to read or write another row;
    ''' an index above Count throws IndexOutOfRangeException.
    ''' </summary>
    Public Property WithThroughBoltHoles() As Boolean
        Get
            WithThroughBoltHoles = mvarWithThroughBoltHoles(mvarIndex)
        End Get
        Set(ByVal value As Boolean)
            mvarWithThroughBoltHoles(mvarIndex) = value
        End Set
    End Property

    Public Property WithOring() As Boolean
        Get
            WithOring = mvarWithOring(mvarIndex)
        End Get
        Set(ByVal value As Boolean)
            mvarWithOring(mvarIndex) = value
        End Set
    End Property

    Public Property NominalID() As String
        Get
            NominalID = mvarNominalID(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarNominalID(mvarIndex) = value
        End Set
    End Property

    Public Property Mounting() As String
        Get
            Mounting = mvarMounting(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarMounting(mvarIndex) = value
        End Set
    End Property

    Public Property CavityFootprintName() As String
        Get
            CavityFootprintName = mvarCavityFootprintName(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarCavityFootprintName(mvarIndex) = value
        End Set
    End Property

    Public Property ReturnMaxFlowGPM() As String
        Get
            ReturnMaxFlowGPM = mvarReturnMaxFlowGPM(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarReturnMaxFlowGPM(mvarIndex) = value
        End Set
    End Property

    Public Property PressureMaxFlowGPM() As String
        Get
            PressureMaxFlowGPM = mvarPressureMaxFlowGPM(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarPressureMaxFlowGPM(mvarIndex) = value
        End Set
    End Property

    Public Property MaxPressurePSI() As String
        Get
            MaxPressurePSI = mvarMaxPressurePSI(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarMaxPressurePSI(mvarIndex) = value
        End Set
    End Property

    Public Property PortType() As String
        Get
            PortType = mvarPortType(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarPortType(mvarIndex) = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = mvarDescription(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarDescription(mvarIndex) = value
        End Set
    End Property

    Public Property PortSize() As String
        Get
            PortSize = mvarPortSize(mvarIndex)
        End Get
        Set(ByVal value As String)
            mvarPortSize(mvarIndex) = value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            ID = mvarID(mvarIndex)
        End Get
        Set(ByVal value As Integer)
            mvarID(mvarIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' Row cursor for the field properties. Valid rows are 1 to Count.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Index = mvarIndex
        End Get
        Set(ByVal value As Integer)
            mvarIndex = value
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mvarCount
        End Get
    End Property

    ''' <summary>
    ''' Starts with Count 0 and arrays of length one that hold only the unused slot 0.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mvarCount = 0
        ReDim mvarID(mvarCount)
        ReDim mvarPortSize(mvarCount)
        ReDim mvarDescription(mvarCount)
        ReDim mvarPortType(mvarCount)
        ReDim mvarMaxPressurePSI(mvarCount)
        ReDim mvarPressureMaxFlowGPM(mvarCount)
        ReDim mvarReturnMaxFlowGPM(mvarCount)
        ReDim mvarCavityFootprintName(mvarCount)
        ReDim mvarMounting(mvarCount)
        ReDim mvarNominalID(mvarCount)
        ReDim mvarWithOring(mvarCount)
        ReDim mvarWithThroughBoltHoles(mvarCount)
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Exchange sort on PressureMaxFlowGPM: each position j takes the smallest remaining flow by
    ''' swapping with any later row k that is lower. Flows "10","4","7" become "4","10","7", then
    ''' "4","7","10". CDbl parses the text on every comparison, so a non-numeric entry throws
    ''' InvalidCastException.
    ''' </summary>
    Public Sub SortAscOnFlow()
        Dim k As Integer
        For j As Integer = 1 To mvarCount
            For k = (j + 1) To mvarCount
                If CDbl(mvarPressureMaxFlowGPM(j)) > CDbl(mvarPressureMaxFlowGPM(k)) Then
                    Dim vTemp As String = String.Empty
                    Dim nTemp As Integer = 0
                    ' Exchanges rows j and k in every column array below, one
                    ' field at a time, through the temporaries.
                    nTemp = mvarID(j)
                    mvarID(j) = mvarID(k)
                    mvarID(k) = nTemp
                    vTemp = mvarPortSize(j) : mvarPortSize(j) = mvarPortSize(k) : mvarPortSize(k) = vTemp
                    vTemp = mvarDescription(j) : mvarDescription(j) = mvarDescription(k) : mvarDescription(k) = vTemp
                    vTemp = mvarPortType(j) : mvarPortType(j) = mvarPortType(k) : mvarPortType(k) = vTemp
                    vTemp = CStr(mvarMaxPressurePSI(j)) : mvarMaxPressurePSI(j) = mvarMaxPressurePSI(k) : mvarMaxPressurePSI(k) = vTemp
                    vTemp = CStr(mvarPressureMaxFlowGPM(j)) : mvarPressureMaxFlowGPM(j) = mvarPressureMaxFlowGPM(k) : mvarPressureMaxFlowGPM(k) = vTemp
                    vTemp = CStr(mvarReturnMaxFlowGPM(j)) : mvarReturnMaxFlowGPM(j) = mvarReturnMaxFlowGPM(k) : mvarReturnMaxFlowGPM(k) = vTemp
                    vTemp = mvarCavityFootprintName(j) : mvarCavityFootprintName(j) = mvarCavityFootprintName(k) : mvarCavityFootprintName(k) = vTemp
                    vTemp = mvarMounting(j) : mvarMounting(j) = mvarMounting(k) : mvarMounting(k) = vTemp
                    vTemp = mvarNominalID(j) : mvarNominalID(j) = mvarNominalID(k) : mvarNominalID(k) = vTemp
                    Dim bTemp As Boolean = mvarWithOring(j) : mvarWithOring(j) = mvarWithOring(k) : mvarWithOring(k) = bTemp
                    bTemp = mvarWithThroughBoltHoles(j) : mvarWithThroughBoltHoles(j) = mvarWithThroughBoltHoles(k) : mvarWithThroughBoltHoles(k) = bTemp
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the first row from 1 upward whose pressure or return flow rating is at least Flow,
    ''' or 0 when no row qualifies. After SortAscOnFlow, pressure flows "4","7","10" with Flow 6
    ''' give 2, and Flow 12 gives 0. Only the pressure column is sorted, so a return-line lookup is
    ''' the first fit in stored order. As the default property it is called as list(True, 6.0).
    ''' </summary>
    Default Public ReadOnly Property DefaultPortIndex(ByVal Pressureline As Boolean, ByVal Flow As Double) As Integer
        Get
            For i As Integer = 1 To mvarCount
                If Pressureline Then
                    ' An equal rating counts as a fit, so Flow 7 picks the row rated "7".
                    If (CDbl(mvarPressureMaxFlowGPM(i)) >= Flow) Then
                        DefaultPortIndex = i
                        Exit For
                    End If
                Else
                    If (CDbl(mvarReturnMaxFlowGPM(i)) >= Flow) Then
                        DefaultPortIndex = i
                        Exit For
                    End If
                End If
            Next
        End Get
    End Property
End Class
