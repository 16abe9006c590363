Option Strict On
Option Explicit On


Namespace HyDrawDataTestService
    
    ''' <summary>
    ''' Request for the FetchUserDetails operation. With IsWrapped set, WCF writes both body members
    ''' inside one FetchUserDetails element in the tempuri.org namespace, so the wrapper name and
    ''' namespace must match the element the service reads. The GeneratedCode and
    ''' DebuggerStepThrough attributes mark the class as tool-made and let the debugger step over
    ''' its members; they do not change the XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="FetchUserDetails", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class FetchUserDetailsRequest
        
        ''' <summary>
        ''' Body member 0. No Name is given, so the field name Srno is also the XML element name,
        ''' and renaming the field changes the message on the wire.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public Srno As String
        
        ''' <summary>
        ''' Body member 1, after Srno. The response has a member with the same name, so the table
        ''' the service returns arrives in FetchUserDetailsResponse.UserDetails as a separate
        ''' DataTable; this field is not refilled by the call.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public UserDetails As System.Data.DataTable
        
        ''' <summary>
        ''' Leaves Srno and UserDetails as Nothing. It lets an empty message be created before its
        ''' fields are set one by one, so a caller using it must assign both fields before sending.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Takes the arguments in body Order (Srno, then UserDetails) and copies each into the
        ''' field of the same name.
        ''' </summary>
        Public Sub New(ByVal Srno As String, ByVal UserDetails As System.Data.DataTable)
            MyBase.New
            ' Me. is needed because each parameter shadows the field of the same name; a bare Srno
            ' = Srno would assign the parameter to itself and leave the field Nothing.
            Me.Srno = Srno
            Me.UserDetails = UserDetails
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to FetchUserDetails, unwrapped from a FetchUserDetailsResponse element. It pairs the
    ''' operation's Boolean result with the UserDetails table the service sends back.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="FetchUserDetailsResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class FetchUserDetailsResponse
        
        ''' <summary>
        ''' Boolean result at position 0. Being a value type it starts as False on a new object, so
        ''' a False here looks the same as a field that was never set.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public FetchUserDetailsResult As Boolean
        
        ''' <summary>
        ''' Table at position 1, under the same element name as the request's UserDetails; read the
        ''' service's data from here, not from the request object.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public UserDetails As System.Data.DataTable
        
        ''' <summary>
        ''' Leaves FetchUserDetailsResult False and UserDetails Nothing until fields are assigned.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: the Boolean result first, then the table.
        ''' </summary>
        Public Sub New(ByVal FetchUserDetailsResult As Boolean, ByVal UserDetails As System.Data.DataTable)
            MyBase.New
            Me.FetchUserDetailsResult = FetchUserDetailsResult
            Me.UserDetails = UserDetails
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for TotalUpdatedSymbols: a library name and two dates. Both dates are value-type
    ''' Date, so one left unset holds Date.MinValue (midnight on 1 January of year 1) and is sent
    ''' with that value instead of being absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="TotalUpdatedSymbols", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class TotalUpdatedSymbolsRequest
        
        ''' <summary>
        ''' Body member 0. A Nothing string is passed to the serializer as is; nothing here checks
        ''' it.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public LibraryName As String
        
        ''' <summary>
        ''' Order 1. The constructor takes this and LastModifiedDate next to each other and both are
        ''' Date, so passing them in swapped order compiles without any warning.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public UpdatedServerDate As Date
        
        ''' <summary>
        ''' Order 2. The response also carries LastModifiedDate, so the date the service returns is
        ''' read from TotalUpdatedSymbolsResponse.LastModifiedDate; this field keeps the value that
        ''' was sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public LastModifiedDate As Date
        
        ''' <summary>
        ''' Leaves LibraryName Nothing and both dates at Date.MinValue.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: library name, UpdatedServerDate, then LastModifiedDate.
        ''' </summary>
        Public Sub New(ByVal LibraryName As String, ByVal UpdatedServerDate As Date, ByVal LastModifiedDate As Date)
            MyBase.New
            Me.LibraryName = LibraryName
            Me.UpdatedServerDate = UpdatedServerDate
            Me.LastModifiedDate = LastModifiedDate
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to TotalUpdatedSymbols. It carries an Integer result and the LastModifiedDate value
    ''' the service sends back.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="TotalUpdatedSymbolsResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class TotalUpdatedSymbolsResponse
        
        ''' <summary>
        ''' Integer result at position 0. It is 0 on a new object, so 0 alone does not show whether
        ''' the service filled it in.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public TotalUpdatedSymbolsResult As Integer
        
        ''' <summary>
        ''' Position 1, the same element name as the request's LastModifiedDate; it holds
        ''' Date.MinValue until set.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public LastModifiedDate As Date
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: the count first, then the date.
        ''' </summary>
        Public Sub New(ByVal TotalUpdatedSymbolsResult As Integer, ByVal LastModifiedDate As Date)
            MyBase.New
            Me.TotalUpdatedSymbolsResult = TotalUpdatedSymbolsResult
            Me.LastModifiedDate = LastModifiedDate
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for FetchNewVisioFiles_new, with five body members at Orders 0 to 4.
    ''' IsWholeLibraryUpdated also appears in the response, so its value comes back there, next to
    ''' the array of results.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="FetchNewVisioFiles_new", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class FetchNewVisioFiles_newRequest
        
        ''' <summary>
        ''' Body member 0; the element name is the field name LibraryName.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public LibraryName As String
        
        ''' <summary>
        ''' Declared as Object(), so this contract does not fix what the elements hold; a new object
        ''' has Nothing here, not an empty array.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public DrawingNames As Object()
        
        ''' <summary>
        ''' Order 2. The same name appears in FetchNewVisioFiles_newResponse, where the service's
        ''' value is returned; this request field is not changed by the call.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public IsWholeLibraryUpdated As Boolean
        
        ''' <summary>
        ''' Order 3. XML names are case-sensitive and the element name is the field name, so the
        ''' lower-case start of tempTableNew is part of the message.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public tempTableNew As System.Data.DataTable
        
        ''' <summary>
        ''' Order 4, the second Boolean. It is separated from IsWholeLibraryUpdated by the table in
        ''' both the Order and the constructor.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public IsVisioUpdate As Boolean
        
        ''' <summary>
        ''' Leaves reference fields Nothing and both Booleans False.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order. The two Booleans sit at argument positions 3 and 5, so
        ''' swapping them compiles silently; named arguments such as IsVisioUpdate:=True make the
        ''' pairing visible.
        ''' </summary>
        Public Sub New(ByVal LibraryName As String, ByVal DrawingNames As Object(), ByVal IsWholeLibraryUpdated As Boolean, ByVal tempTableNew As System.Data.DataTable, ByVal IsVisioUpdate As Boolean)
            MyBase.New
            Me.LibraryName = LibraryName
            Me.DrawingNames = DrawingNames
            Me.IsWholeLibraryUpdated = IsWholeLibraryUpdated
            Me.tempTableNew = tempTableNew
            Me.IsVisioUpdate = IsVisioUpdate
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to FetchNewVisioFiles_new. It carries an array of VisioFilesData and the
    ''' IsWholeLibraryUpdated value from the service.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="FetchNewVisioFiles_newResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class FetchNewVisioFiles_newResponse
        
        ''' <summary>
        ''' The () after the field name makes this an array of VisioFilesData, the same as As
        ''' VisioFilesData(). A new object holds Nothing here, so code that indexes it must handle
        ''' Nothing as well as a zero-length array.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public FetchNewVisioFiles_newResult() As VisioFilesData
        
        ''' <summary>
        ''' Position 1; the service's value for the flag that the request also sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public IsWholeLibraryUpdated As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: the array, then the flag.
        ''' </summary>
        Public Sub New(ByVal FetchNewVisioFiles_newResult() As VisioFilesData, ByVal IsWholeLibraryUpdated As Boolean)
            MyBase.New
            Me.FetchNewVisioFiles_newResult = FetchNewVisioFiles_newResult
            Me.IsWholeLibraryUpdated = IsWholeLibraryUpdated
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for FetchUpdatedVisioFiles_new. It has the same five-member shape as
    ''' FetchNewVisioFiles_newRequest, except that the table at Order 3 is named tempTableModify, so
    ''' its element name differs from the other request's tempTableNew.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="FetchUpdatedVisioFiles_new", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class FetchUpdatedVisioFiles_newRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public LibraryName As String
        
        ''' <summary>
        ''' Object() with no fixed element type, as in the other fetch request; it is Nothing until
        ''' assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public DrawingNames As Object()
        
        ''' <summary>
        ''' Order 2. The value is also returned in
        ''' FetchUpdatedVisioFiles_newResponse.IsWholeLibraryUpdated.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public IsWholeLibraryUpdated As Boolean
        
        ''' <summary>
        ''' Order 3. The element name tempTableModify comes from the field name, so this field
        ''' cannot be renamed to match the other fetch request without changing the wire format.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public tempTableModify As System.Data.DataTable
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public IsVisioUpdate As Boolean
        
        ''' <summary>
        ''' Leaves reference fields Nothing and both Booleans False.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Same positional layout as the FetchNewVisioFiles_new constructor: string, Object(),
        ''' Boolean, DataTable, Boolean.
        ''' </summary>
        Public Sub New(ByVal LibraryName As String, ByVal DrawingNames As Object(), ByVal IsWholeLibraryUpdated As Boolean, ByVal tempTableModify As System.Data.DataTable, ByVal IsVisioUpdate As Boolean)
            MyBase.New
            Me.LibraryName = LibraryName
            Me.DrawingNames = DrawingNames
            Me.IsWholeLibraryUpdated = IsWholeLibraryUpdated
            Me.tempTableModify = tempTableModify
            Me.IsVisioUpdate = IsVisioUpdate
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to FetchUpdatedVisioFiles_new, shaped like the FetchNewVisioFiles_new reply but
    ''' wrapped in its own FetchUpdatedVisioFiles_newResponse element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="FetchUpdatedVisioFiles_newResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class FetchUpdatedVisioFiles_newResponse
        
        ''' <summary>
        ''' Array of VisioFilesData; Nothing on a new object, so check for Nothing before reading
        ''' Length.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public FetchUpdatedVisioFiles_newResult() As VisioFilesData
        
        ''' <summary>
        ''' Position 1; the returned counterpart of the request's IsWholeLibraryUpdated.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public IsWholeLibraryUpdated As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: array, then flag.
        ''' </summary>
        Public Sub New(ByVal FetchUpdatedVisioFiles_newResult() As VisioFilesData, ByVal IsWholeLibraryUpdated As Boolean)
            MyBase.New
            Me.FetchUpdatedVisioFiles_newResult = FetchUpdatedVisioFiles_newResult
            Me.IsWholeLibraryUpdated = IsWholeLibraryUpdated
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for GetLinkedCompDataNew, with 22 body members at Orders 0 to 21. Three filter
    ''' groups (param1, param2 and param3, each with two value fields) come at Orders 6 to 14. Their
    ''' condition fields, Param1Cond to Param3Cond, come after all three groups at Orders 15 to 17,
    ''' not beside their own group. MaxData is also carried back in the response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetLinkedCompDataNew", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetLinkedCompDataNewRequest
        
        ''' <summary>
        ''' Order 0. The element name HydrawSerialNo matches the field in the other two search
        ''' requests, at the same position.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public HydrawSerialNo As String
        
        ''' <summary>
        ''' Unlike ComponentTypeId in the other two search requests, this is a String named
        ''' compTypeId, so a numeric id must be turned into text before it is assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public compTypeId As String
        
        ''' <summary>
        ''' String array at Order 2. It is Nothing on a new object; this contract does not tell
        ''' Nothing apart from a zero-length array.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public manufacturer() As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public modelCode As String
        
        ''' <summary>
        ''' Order 4. symbolName and libraryID appear only in this request, so Orders from param1
        ''' onward are two higher than in GetModelsLinkedByModelFamilyNewRequest, which has no such
        ''' fields.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public symbolName As String
        
        ''' <summary>
        ''' Integer, so it is sent as 0 when not set instead of being left out.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public libraryID As Integer
        
        ''' <summary>
        ''' First filter group at Orders 6 to 8: a name followed by param1value1 and param1value2.
        ''' The param2 and param3 groups repeat this pattern at Orders 9 to 14.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6)>  _
        Public param1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7)>  _
        Public param1value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8)>  _
        Public param1value2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9)>  _
        Public param2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=10)>  _
        Public param2value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=11)>  _
        Public param2value2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=12)>  _
        Public param3 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=13)>  _
        Public param3value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=14)>  _
        Public param3value2 As String
        
        ''' <summary>
        ''' Conditions are named Param1Cond to Param3Cond here, while the other two search requests
        ''' use propCond1 to propCond3 at different Orders, so the groups do not line up between the
        ''' three message types.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=15)>  _
        Public Param1Cond As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=16)>  _
        Public Param2Cond As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=17)>  _
        Public Param3Cond As String
        
        ''' <summary>
        ''' Order 18, typed as SettingsEnumUnitType, so only values of that type can be assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=18)>  _
        Public UnitType As SettingsEnumUnitType
        
        ''' <summary>
        ''' Order 19. MaxData also appears in GetLinkedCompDataNewResponse, so the service's value
        ''' is read from there; this field keeps what was sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=19)>  _
        Public MaxData As Integer
        
        ''' <summary>
        ''' Order 20. Boolean, so False when not set.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=20)>  _
        Public IsMyOnlineData As Boolean
        
        ''' <summary>
        ''' Last body member, Order 21.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=21)>  _
        Public DiskID As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' 22 positional arguments, 17 of them String and most of those next to each other, so
        ''' transposing two strings (for example param1value1 and param1value2) compiles and sends
        ''' the values under the wrong elements. Argument order matches body Order.
        ''' </summary>
        Public Sub New(ByVal HydrawSerialNo As String, ByVal compTypeId As String, ByVal manufacturer() As String, ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal param1 As String, ByVal param1value1 As String, ByVal param1value2 As String, ByVal param2 As String, ByVal param2value1 As String, ByVal param2value2 As String, ByVal param3 As String, ByVal param3value1 As String, ByVal param3value2 As String, ByVal Param1Cond As String, ByVal Param2Cond As String, ByVal Param3Cond As String, ByVal UnitType As SettingsEnumUnitType, ByVal MaxData As Integer, ByVal IsMyOnlineData As Boolean, ByVal DiskID As String)
            MyBase.New
            Me.HydrawSerialNo = HydrawSerialNo
            Me.compTypeId = compTypeId
            Me.manufacturer = manufacturer
            Me.modelCode = modelCode
            Me.symbolName = symbolName
            Me.libraryID = libraryID
            Me.param1 = param1
            Me.param1value1 = param1value1
            Me.param1value2 = param1value2
            Me.param2 = param2
            Me.param2value1 = param2value1
            Me.param2value2 = param2value2
            Me.param3 = param3
            Me.param3value1 = param3value1
            Me.param3value2 = param3value2
            Me.Param1Cond = Param1Cond
            Me.Param2Cond = Param2Cond
            Me.Param3Cond = Param3Cond
            Me.UnitType = UnitType
            Me.MaxData = MaxData
            Me.IsMyOnlineData = IsMyOnlineData
            Me.DiskID = DiskID
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to GetLinkedCompDataNew: a DataTable result and the MaxData value from the service.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetLinkedCompDataNewResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetLinkedCompDataNewResponse
        
        ''' <summary>
        ''' Position 0; Nothing on a new object, so check before reading Rows.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public GetLinkedCompDataNewResult As System.Data.DataTable
        
        ''' <summary>
        ''' Position 1, the returned counterpart of the request's MaxData; 0 until set.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public MaxData As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: table, then MaxData.
        ''' </summary>
        Public Sub New(ByVal GetLinkedCompDataNewResult As System.Data.DataTable, ByVal MaxData As Integer)
            MyBase.New
            Me.GetLinkedCompDataNewResult = GetLinkedCompDataNewResult
            Me.MaxData = MaxData
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for GetSearchDataBaseModelNew, with 22 members at Orders 0 to 21. Compared with the
    ''' GetLinkedCompDataNew request it has an Integer ComponentTypeId, no symbolName or libraryID,
    ''' and adds SearchBy and ApplicationID. Its conditions are propCond1 to propCond3 at Orders 16
    ''' to 18, after UnitType. MaxData is again returned in the response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetSearchDataBaseModelNew", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetSearchDataBaseModelNewRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public HydrawSerialNo As String
        
        ''' <summary>
        ''' Integer at Order 1; 0 when not set.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public ComponentTypeId As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public manufacturer() As String
        
        ''' <summary>
        ''' Order 3. The filter groups follow at Orders 4 to 12, two positions earlier than in the
        ''' GetLinkedCompDataNew request.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public modelCode As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public param1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public param1value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6)>  _
        Public param1value2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7)>  _
        Public param2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8)>  _
        Public param2value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9)>  _
        Public param2value2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=10)>  _
        Public param3 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=11)>  _
        Public param3value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=12)>  _
        Public param3value2 As String
        
        ''' <summary>
        ''' Order 13, a String found only in this request; the GetModelsLinkedByModelFamilyNew
        ''' request has no such member, so its later Orders are one lower.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=13)>  _
        Public SearchBy As String
        
        ''' <summary>
        ''' Integer at Order 14; sent as 0 if never assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=14)>  _
        Public ApplicationID As Integer
        
        ''' <summary>
        ''' Order 15, before the conditions. In the GetLinkedCompDataNew request UnitType comes
        ''' after them.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=15)>  _
        Public UnitType As SettingsEnumUnitType
        
        ''' <summary>
        ''' Conditions for the three filter groups at Orders 16 to 18, named propCond instead of
        ''' ParamNCond.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=16)>  _
        Public propCond1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=17)>  _
        Public propCond2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=18)>  _
        Public propCond3 As String
        
        ''' <summary>
        ''' Order 19. The service's value comes back in GetSearchDataBaseModelNewResponse.MaxData.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=19)>  _
        Public MaxData As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=20)>  _
        Public IsMyOnlineData As Boolean
        
        ''' <summary>
        ''' Last member, Order 21.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=21)>  _
        Public DiskID As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' 22 positional arguments in body Order, mixing 18 Strings with Integers, an enum and a
        ''' Boolean. Strings that are next to each other can be swapped without a compile error.
        ''' </summary>
        Public Sub New(ByVal HydrawSerialNo As String, ByVal ComponentTypeId As Integer, ByVal manufacturer() As String, ByVal modelCode As String, ByVal param1 As String, ByVal param1value1 As String, ByVal param1value2 As String, ByVal param2 As String, ByVal param2value1 As String, ByVal param2value2 As String, ByVal param3 As String, ByVal param3value1 As String, ByVal param3value2 As String, ByVal SearchBy As String, ByVal ApplicationID As Integer, ByVal UnitType As SettingsEnumUnitType, ByVal propCond1 As String, ByVal propCond2 As String, ByVal propCond3 As String, ByVal MaxData As Integer, ByVal IsMyOnlineData As Boolean, ByVal DiskID As String)
            MyBase.New
            Me.HydrawSerialNo = HydrawSerialNo
            Me.ComponentTypeId = ComponentTypeId
            Me.manufacturer = manufacturer
            Me.modelCode = modelCode
            Me.param1 = param1
            Me.param1value1 = param1value1
            Me.param1value2 = param1value2
            Me.param2 = param2
            Me.param2value1 = param2value1
            Me.param2value2 = param2value2
            Me.param3 = param3
            Me.param3value1 = param3value1
            Me.param3value2 = param3value2
            Me.SearchBy = SearchBy
            Me.ApplicationID = ApplicationID
            Me.UnitType = UnitType
            Me.propCond1 = propCond1
            Me.propCond2 = propCond2
            Me.propCond3 = propCond3
            Me.MaxData = MaxData
            Me.IsMyOnlineData = IsMyOnlineData
            Me.DiskID = DiskID
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to GetSearchDataBaseModelNew: a result table and MaxData.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetSearchDataBaseModelNewResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetSearchDataBaseModelNewResponse
        
        ''' <summary>
        ''' Nothing on a new object, so check before use.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public GetSearchDataBaseModelNewResult As System.Data.DataTable
        
        ''' <summary>
        ''' Returned counterpart of the request's MaxData; 0 until set.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public MaxData As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: table, then MaxData.
        ''' </summary>
        Public Sub New(ByVal GetSearchDataBaseModelNewResult As System.Data.DataTable, ByVal MaxData As Integer)
            MyBase.New
            Me.GetSearchDataBaseModelNewResult = GetSearchDataBaseModelNewResult
            Me.MaxData = MaxData
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for GetModelsLinkedByModelFamilyNew, with 21 members at Orders 0 to 20. It matches
    ''' GetSearchDataBaseModelNewRequest except that BaseModel replaces modelCode and there is no
    ''' SearchBy. Every member from ApplicationID on is therefore one Order lower: for example,
    ''' ApplicationID is 13 here and 14 there.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetModelsLinkedByModelFamilyNew", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetModelsLinkedByModelFamilyNewRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public HydrawSerialNo As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public ComponentTypeId As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public manufacturer() As String
        
        ''' <summary>
        ''' Order 3, where the search request has modelCode; the element name is BaseModel.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public BaseModel As String
        
        ''' <summary>
        ''' Filter groups at Orders 4 to 12, the same positions as in the search request.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public param1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public param1value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6)>  _
        Public param1value2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7)>  _
        Public param2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8)>  _
        Public param2value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9)>  _
        Public param2value2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=10)>  _
        Public param3 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=11)>  _
        Public param3value1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=12)>  _
        Public param3value2 As String
        
        ''' <summary>
        ''' Order 13. With no SearchBy before it, this sits one position earlier than in
        ''' GetSearchDataBaseModelNewRequest.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=13)>  _
        Public ApplicationID As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=14)>  _
        Public UnitType As SettingsEnumUnitType
        
        ''' <summary>
        ''' Conditions for the three groups at Orders 15 to 17.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=15)>  _
        Public propCond1 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=16)>  _
        Public propCond2 As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=17)>  _
        Public propCond3 As String
        
        ''' <summary>
        ''' Order 18; returned in GetModelsLinkedByModelFamilyNewResponse.MaxData.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=18)>  _
        Public MaxData As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=19)>  _
        Public IsMyOnlineData As Boolean
        
        ''' <summary>
        ''' Last member, Order 20.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=20)>  _
        Public DiskID As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' 21 positional arguments in body Order. Copying an argument list from the search
        ''' request's constructor drops SearchBy, so every later argument moves one place.
        ''' </summary>
        Public Sub New(ByVal HydrawSerialNo As String, ByVal ComponentTypeId As Integer, ByVal manufacturer() As String, ByVal BaseModel As String, ByVal param1 As String, ByVal param1value1 As String, ByVal param1value2 As String, ByVal param2 As String, ByVal param2value1 As String, ByVal param2value2 As String, ByVal param3 As String, ByVal param3value1 As String, ByVal param3value2 As String, ByVal ApplicationID As Integer, ByVal UnitType As SettingsEnumUnitType, ByVal propCond1 As String, ByVal propCond2 As String, ByVal propCond3 As String, ByVal MaxData As Integer, ByVal IsMyOnlineData As Boolean, ByVal DiskID As String)
            MyBase.New
            Me.HydrawSerialNo = HydrawSerialNo
            Me.ComponentTypeId = ComponentTypeId
            Me.manufacturer = manufacturer
            Me.BaseModel = BaseModel
            Me.param1 = param1
            Me.param1value1 = param1value1
            Me.param1value2 = param1value2
            Me.param2 = param2
            Me.param2value1 = param2value1
            Me.param2value2 = param2value2
            Me.param3 = param3
            Me.param3value1 = param3value1
            Me.param3value2 = param3value2
            Me.ApplicationID = ApplicationID
            Me.UnitType = UnitType
            Me.propCond1 = propCond1
            Me.propCond2 = propCond2
            Me.propCond3 = propCond3
            Me.MaxData = MaxData
            Me.IsMyOnlineData = IsMyOnlineData
            Me.DiskID = DiskID
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to GetModelsLinkedByModelFamilyNew: a result table and MaxData.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetModelsLinkedByModelFamilyNewResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetModelsLinkedByModelFamilyNewResponse
        
        ''' <summary>
        ''' Nothing on a new object.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public GetModelsLinkedByModelFamilyNewResult As System.Data.DataTable
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public MaxData As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: table, then MaxData.
        ''' </summary>
        Public Sub New(ByVal GetModelsLinkedByModelFamilyNewResult As System.Data.DataTable, ByVal MaxData As Integer)
            MyBase.New
            Me.GetModelsLinkedByModelFamilyNewResult = GetModelsLinkedByModelFamilyNewResult
            Me.MaxData = MaxData
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for ValidateUserBySerialNumber. It sends a serial number plus three subscription
    ''' fields, and those three fields come back by name in ValidateUserBySerialNumberResponse with
    ''' the service's values.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ValidateUserBySerialNumber", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class ValidateUserBySerialNumberRequest
        
        ''' <summary>
        ''' Order 0; the only member not repeated in the response.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public SerialNumber As String
        
        ''' <summary>
        ''' Boolean at Order 1; False when not set. The value after the call is in the response's
        ''' field of the same name.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public SubscriptionExpireFlag As Boolean
        
        ''' <summary>
        ''' Start and end dates at Orders 2 and 3. Both are value-type Date, so when not set they
        ''' hold Date.MinValue and are sent with that value.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public SubscriptionStartDate As Date
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public SubscriptionEndDate As Date
        
        ''' <summary>
        ''' Leaves SerialNumber Nothing, the flag False and both dates at Date.MinValue.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order. Start date comes before end date, and both are Date, so
        ''' swapping them compiles without error.
        ''' </summary>
        Public Sub New(ByVal SerialNumber As String, ByVal SubscriptionExpireFlag As Boolean, ByVal SubscriptionStartDate As Date, ByVal SubscriptionEndDate As Date)
            MyBase.New
            Me.SerialNumber = SerialNumber
            Me.SubscriptionExpireFlag = SubscriptionExpireFlag
            Me.SubscriptionStartDate = SubscriptionStartDate
            Me.SubscriptionEndDate = SubscriptionEndDate
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply to ValidateUserBySerialNumber. It carries the Boolean result at position 0 and the
    ''' service's values for the three subscription fields at positions 1 to 3.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ValidateUserBySerialNumberResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class ValidateUserBySerialNumberResponse
        
        ''' <summary>
        ''' False on a new object, so False alone does not show whether the service replied.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public ValidateUserBySerialNumberResult As Boolean
        
        ''' <summary>
        ''' The service's value for the flag the request also sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public SubscriptionExpireFlag As Boolean
        
        ''' <summary>
        ''' Returned start and end dates. They are Date.MinValue until set, so that value cannot be
        ''' told apart from an unset field.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public SubscriptionStartDate As Date
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public SubscriptionEndDate As Date
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow body Order: result, flag, start date, end date.
        ''' </summary>
        Public Sub New(ByVal ValidateUserBySerialNumberResult As Boolean, ByVal SubscriptionExpireFlag As Boolean, ByVal SubscriptionStartDate As Date, ByVal SubscriptionEndDate As Date)
            MyBase.New
            Me.ValidateUserBySerialNumberResult = ValidateUserBySerialNumberResult
            Me.SubscriptionExpireFlag = SubscriptionExpireFlag
            Me.SubscriptionStartDate = SubscriptionStartDate
            Me.SubscriptionEndDate = SubscriptionEndDate
        End Sub
    End Class
End Namespace
