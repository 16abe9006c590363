Option Strict Off
Option Explicit On

<System.Serializable(), System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategoryAttribute("code")> _
Partial Public Class ListSettings
    
    Private itemsField As Lists
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("Lists", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
    Public Property Lists() As Lists
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property

    Public Sub New()
        Me.itemsField = New HyDrawCAD_NetList.Lists()
    End Sub
End Class

<System.Serializable(), System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), System.Diagnostics.DebuggerStepThrough(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Partial Public Class Lists
    
    Private itemsLists() As ListFormats
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("List", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
    Public Property Formats() As ListFormats()
        Get
            Return Me.itemsLists
        End Get
        Set
            Me.itemsLists = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property Formats(ByVal oListName As String) As ListFormats
        Get
            Dim iLoop As Integer
            If itemsLists Is Nothing Then Return Nothing
            For iLoop = 0 To itemsLists.Length - 1
                If itemsLists(iLoop).ListName.ToUpper = oListName.ToUpper Then
                    Return itemsLists(iLoop)
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal Value As ListFormats)
            Dim iLoop As Integer
            If itemsLists Is Nothing Then Exit Property
            For iLoop = 0 To itemsLists.Length - 1
                If itemsLists(iLoop).ListName.ToUpper = oListName.ToUpper Then
                    itemsLists(iLoop) = Value
                End If
            Next
        End Set
    End Property

    Friend Sub AddFormats(ByVal Format As ListFormats)
        If itemsLists Is Nothing Then
            ReDim Preserve itemsLists(0)
            itemsLists(0) = Format
        Else
            ReDim Preserve itemsLists(itemsLists.Length)
            itemsLists(itemsLists.Length - 1) = Format
        End If
    End Sub
End Class

<System.SerializableAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Partial Public Class ListFormats

    Private formatField() As Formats
    Private mvarDefaultFormat As String

    Private mvarLists As String


    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("Format", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
    Public Property Format() As Formats()
        Get
            Return Me.formatField
        End Get
        Set
            Me.formatField = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("ListName")> _
    Public Property ListName() As String
        Get
            Return mvarLists
        End Get
        Set(ByVal value As String)
            mvarLists = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("DefaultFormat")> _
    Public Property DefaultFormat() As String
        Get
            Return mvarDefaultFormat
        End Get
        Set(ByVal value As String)
            mvarDefaultFormat = Value
        End Set
    End Property

    Friend Sub AddFormat(ByVal Format As Formats)
        If formatField Is Nothing Then
            ReDim Preserve formatField(0)
            formatField(0) = Format
            mvarDefaultFormat = Format.Name
        Else
            ReDim Preserve formatField(formatField.Length)
            formatField(formatField.Length - 1) = Format
        End If
    End Sub

End Class


<System.Serializable(), System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Partial Public Class Formats

    Private columnsField() As Columns
    Private nameField As String

    Private mvrHeaderunit As Boolean
    Private mvrUpperCase As Boolean
    Private mvrTextSizeInch As String 'Decimal
    Private mvrTextSizeMM As String 'Decimal
    Private mvrHeading As String
    Private mvrAscending As Boolean
    Private mvrTemplatepath As String
    Private mvrStartRow As String
    Private mvrStartColumn As String

    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), _
    System.Xml.Serialization.XmlArrayItemAttribute("Column", GetType(Columns), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)> _
    Public Property Columns() As Columns()
        Get
            Return Me.columnsField
        End Get
        Set
            Me.columnsField = Value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("Name")> _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(ByVal value As String)
            Me.nameField = Value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("HeaderUnit")> _
    Public Property HeaderUnit() As Boolean
        Get
            Return mvrHeaderunit
        End Get
        Set(ByVal value As Boolean)
            Me.mvrHeaderunit = value
        End Set
    End Property


    <Xml.Serialization.XmlAttribute("UpperCase")> _
    Public Property UpperCase() As Boolean
        Get
            Return mvrUpperCase
        End Get
        Set(ByVal value As Boolean)
            Me.mvrUpperCase = value
        End Set
    End Property


    <Xml.Serialization.XmlAttribute("TextSizeInch")> _
    Public Property TextSizeInch() As String 'Decimal
        Get
            Return mvrTextSizeInch
        End Get
        Set(ByVal value As String) 'Decimal)
            mvrTextSizeInch = Value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("TextSizeMM")> _
    Public Property TextSizeMM() As String 'Decimal
        Get
            Return mvrTextSizeMM
        End Get
        Set(ByVal value As String) 'Decimal)
            mvrTextSizeMM = Value
        End Set
    End Property


    <Xml.Serialization.XmlAttribute("Heading")> _
    Public Property Heading() As String
        Get
            Return mvrHeading
        End Get
        Set(ByVal value As String)
            mvrHeading = Value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("Ascending")> _
    Public Property Ascending As Boolean
        Get
            Return mvrAscending
        End Get
        Set(ByVal value As Boolean)
            mvrAscending = Value
        End Set
    End Property


    <Xml.Serialization.XmlAttribute("TemplatePath")> _
    Public Property TemplatePath() As String
        Get
            Return mvrTemplatepath
        End Get
        Set(ByVal value As String)
            mvrTemplatepath = Value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("StartRow")> _
    Public Property StartRow() As String
        Get
            Return mvrStartRow
        End Get
        Set(ByVal value As String)
            mvrStartRow = Value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("StartColumn")> _
    Public Property StartColumn() As String
        Get
            Return mvrStartColumn
        End Get
        Set(ByVal value As String)
            mvrStartColumn = Value
        End Set
    End Property

    Public Sub AddColumn(ByVal oCol As Columns)
        Dim iIndex As Integer = 0
        If columnsField IsNot Nothing Then iIndex = columnsField.Length
        ReDim Preserve columnsField(iIndex)
        columnsField(iIndex) = oCol
    End Sub
    Public Sub RemoveColumn(ByVal quantityIndex As Integer)
        Dim iIndex As Integer = Columns.Length
        For iloop As Integer = quantityIndex To Columns.Length - 2
            columnsField(iloop) = columnsField(iloop + 1)
        Next
        ReDim Preserve columnsField(Columns.Length - 2)
    End Sub

End Class

<System.Serializable(), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), System.Diagnostics.DebuggerStepThroughAttribute(), _
System.ComponentModel.DesignerCategoryAttribute("code")> _
Partial Public Class Columns

    Private mvrItemID As String
    Private mvrQuan As String
    Private mvrname As String
    Private mvrInternalName As String
    Private mvrcolAlignment As String 'Decimal
    Private mvarIsDesignProperty As Boolean = False

    Private mvrcolWidthIN As Double 'Decimal
    Private mvrcolWidthMM As Double 'Decimal

    <Xml.Serialization.XmlAttribute()> _
    Public Property IsDesignProperty() As Boolean
        Get
            Return Me.mvarIsDesignProperty
        End Get
        Set(ByVal value As Boolean)
            Me.mvarIsDesignProperty = Value
        End Set
    End Property

   <Xml.Serialization.XmlAttribute()> _
    Public Property Name() As String
        Get
            Return mvrname
        End Get
        Set(ByVal value As String)
            mvrname = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute()> _
    Public Property InternalName() As String
        Get
            Return mvrInternalName
        End Get
        Set(ByVal value As String)
            mvrInternalName = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute()> _
    Public Property ColAlignment() As String
        Get
            Return mvrcolAlignment
        End Get
        Set(ByVal value As String)
            mvrcolAlignment = value
        End Set
    End Property

    Public ReadOnly Property IntColAlignment() As String
        Get
            Dim objCultureInfo = New System.Globalization.CultureInfo("en-US")
            If mvrcolAlignment Is Nothing Then Return 0
            If mvrcolAlignment.ToUpper(objCultureInfo) = "LEFT" Then
                Return 0
            ElseIf mvrcolAlignment.ToUpper(objCultureInfo) = "CENTER" Then
                Return 1
            ElseIf mvrcolAlignment.ToUpper(objCultureInfo) = "RIGHT" Then
                Return 2
            End If
            Return 0
        End Get
    End Property

    <Xml.Serialization.XmlAttribute()> _
        Public Property ColWidthIN() As Double
        Get
            Return mvrcolWidthIN
        End Get
        Set(ByVal value As Double)
            mvrcolWidthIN = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute()> _
       Public Property ColWidthMM() As Double
        Get
            Return mvrcolWidthMM
        End Get
        Set(ByVal value As Double)
            mvrcolWidthMM = value
        End Set
    End Property

    Public Function GetWidthinCurrentUnit(ByVal CurrentUnit As HyDrawCAD2020_Utility.Settings.EnumUnitType) As Double
        If CurrentUnit = HyDrawCAD2020_Utility.Settings.EnumUnitType.Imperial Then
            If mvrcolWidthIN > 0 Then Return mvrcolWidthIN
            If mvrcolWidthMM > 0 Then Return Math.Round(mvrcolWidthMM / 25.4, 2)
            Return 1.5
        Else
            If mvrcolWidthMM > 0 Then Return mvrcolWidthMM
            If mvrcolWidthIN > 0 Then Return Math.Round(mvrcolWidthIN * 25.4, 1)
            Return 40
        End If
    End Function

    Public Function SetWidthInCurrentUnit(ByVal CurrentUnit As HyDrawCAD2020_Utility.Settings.EnumUnitType, ByVal Value As Double) As Double
        If CurrentUnit = HyDrawCAD2020_Utility.Settings.EnumUnitType.Imperial Then
            mvrcolWidthIN = Value
        Else
            Try
                If Value.ToString = "" Then
                    mvrcolWidthMM = 25.4
                Else
                    mvrcolWidthMM = Value
                End If
            Catch ex As Exception
            End Try
        End If
    End Function


End Class
