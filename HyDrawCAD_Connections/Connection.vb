''' <summary>
''' One connection line of a Connections read and what its two ends are joined to. An end is joined
''' to a symbol's port (isStart/EndContsToSymbol with the symbol and the PORT block inside its
''' definition) or else to another line (isStart/EndContsToConnection with that line). FromConnectsId
''' holds the further lines met at this line's ends, ToConnectsId the lines whose end lies part-way
''' along this line (taps). Ids not set are ObjectId.Null.
''' </summary>
Public Class Connection

    Private ReadOnly mObjectId As ObjectId

    Friend Sub New(ByVal LineID As ObjectId, ByVal StartPoint As Point3d, ByVal EndPoint As Point3d)
        mObjectId = LineID
        Me.StartPoint = StartPoint
        Me.EndPoint = EndPoint
        FromConnectsId = New ObjectIdCollection
        ToConnectsId = New ObjectIdCollection
    End Sub

    Public ReadOnly Property ObjectId As ObjectId
        Get
            Return mObjectId
        End Get
    End Property

    Public Property StartPoint As Point3d
    Public Property EndPoint As Point3d

    Public Property FromConnectsId As ObjectIdCollection
    Public Property ToConnectsId As ObjectIdCollection

    Public Property isStartContsToSymbol As Boolean
    Public Property isEndContsToSymbol As Boolean
    Public Property isStartContsToConnection As Boolean
    Public Property isEndContsToConnection As Boolean

    Public Property StartConnectedToSymbolID As ObjectId = ObjectId.Null
    Public Property EndConnectedToSymbolID As ObjectId = ObjectId.Null
    Public Property StartConnectedToPortID As ObjectId = ObjectId.Null
    Public Property EndConnectedToPortID As ObjectId = ObjectId.Null
    Public Property StartConnectedToConnectionID As ObjectId = ObjectId.Null
    Public Property EndConnectedToConnectionID As ObjectId = ObjectId.Null

End Class
