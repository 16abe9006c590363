''' <summary>
''' Reads the data of connection lines (and connector blocks): polylines whose VESTHyDraw data has
''' the root HyDrawConnection (README, "Data formats").
''' </summary>
Public Class ConnectionProperties

    Private ReadOnly mDocument As Document

    Public Sub New(ByVal oDocument As Document)
        mDocument = oDocument
    End Sub

    ''' <summary>A polyline carrying connection data.</summary>
    Public Function IsValidConnectionLine(ByVal oEntity As Entity) As Boolean
        If Not TypeOf oEntity Is Polyline Then Return False
        Dim root As XElement = HyDrawXData.ReadXml(oEntity)
        Return root IsNot Nothing AndAlso root.Name.LocalName = HyDrawXData.ConnectionRoot
    End Function

    ''' <summary>
    ''' Fills the model connection from the entity's data. Its net (Symbol.ConnectionNet) is the net
    ''' name the net list stored on the line (HyDrawNetInfo), when there is one.
    ''' </summary>
    Public Sub ReadData(ByVal oEntity As Entity, ByRef oConnection As HyDrawSystem.Connection)
        If oEntity Is Nothing OrElse oConnection Is Nothing Then Exit Sub
        Dim root As XElement = HyDrawXData.ReadXml(oEntity)
        HyDrawXData.FillComponent(root, oConnection, oEntity, HyDrawXData.Attr(root, "ItemID"))
        Dim netInfo As ResultBuffer = oEntity.GetXDataForApplication(HyDrawXData.NetInfoApp)
        If netInfo IsNot Nothing Then
            For Each tv As TypedValue In netInfo
                If tv.TypeCode = DxfCode.ExtendedDataAsciiString Then
                    If CStr(tv.Value).Trim() <> String.Empty Then oConnection.Symbol.ConnectionNet = CStr(tv.Value)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>The handles (decimal handle values) of the line's display texts.</summary>
    Public Function GetConnectionDisplayTextHandles(ByVal oEntity As Entity) As Collection
        Return New SymbolProperty(mDocument).GetEnvDisplayTextHandles(oEntity)
    End Function

End Class
