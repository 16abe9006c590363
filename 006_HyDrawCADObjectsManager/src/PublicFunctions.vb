Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports HyDrawCAD_Connections
Imports HyDrawCAD_InsertSymbol

''' <summary>
''' The display texts of a connection line: the texts showing its values, linked both ways (the
''' line lists their handles under their internal names, each text names its line). Connection
''' lines keep them as envelopes do (README, "Data formats"), so these go through the same readers
''' and writers.
''' </summary>
Public Module PublicFunctions

    ''' <summary>The handles (decimal handle values) of the line's display texts.</summary>
    Public Function GetDisplayTextHandles(ByVal oConnection As Polyline) As Collection
        Return New ConnectionProperties(Core.Application.DocumentManager.MdiActiveDocument).GetConnectionDisplayTextHandles(oConnection)
    End Function

    ''' <summary>Makes the text a display text of the line with that handle.</summary>
    Public Sub AddXdataToDisplayText(ByVal oDocument As Document, ByVal acTrans As Transaction, ByVal oText As DBText, ByVal ConnectionHandle As String)
        Call New SymbolProperty(oDocument).AddXdataToDisplayText(oDocument, acTrans, oText, ConnectionHandle)
    End Sub

    ''' <summary>Records in the line's data the handle of the text that shows InternalName.</summary>
    Public Sub AddDisplayTextHandle(ByVal oConnection As Polyline, ByVal InternalName As String, ByVal TextHandle As String)
        Call New SymbolProperty(Core.Application.DocumentManager.MdiActiveDocument).AddEnvelopeDisplayTextHandle(oConnection, InternalName, TextHandle)
    End Sub

End Module
