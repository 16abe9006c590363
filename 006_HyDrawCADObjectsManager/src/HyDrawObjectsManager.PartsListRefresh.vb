Imports System.Drawing.Design
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.BoundaryRepresentation
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports HyDrawCAD.DesignTools
Imports HyDrawCAD2020_Utility
Imports HyDrawCAD_InsertSymbol
Imports HyDrawSystem

Imports System.ComponentModel
Imports System
Imports HyDrawCAD_Connections
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.Internal.DatabaseServices
Imports Autodesk.AutoCAD.LayerManager
Imports System.Runtime.Serialization.Formatters.Binary
Imports Autodesk.AutoCAD.PlottingServices
Imports HyDrawSystem.ProjectHandler
Imports SetLineExistingCMD
Imports HyDrawCAD_ObjectsManager.HyDrawCADUtils

Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication

    ''' <summary>
    ''' Updates the parts list only when one exists in the drawing, so nothing is written otherwise.
    ''' The parameter is typed Object, so Components, Envelopes and Accessories are resolved at run
    ''' time. Every row update is keyed by the owning symbol's ShapeID plus a tag that tells the
    ''' entry's source.
    ''' </summary>
    Public Shared Sub UpdatePartListTableforActiveSystem(ByVal oHyDrawObject As Object, ByVal IsSystemAccessoriesUpdated As Boolean)
        If IspartListTableAvailable() Then
            Dim i As Integer

            ' Zero components gives an upper bound of -1, so the loop body never runs and
            ' processing goes straight to the envelopes.
            For i = 0 To oHyDrawObject.components.count - 1
                Dim oComponent = DirectCast(oHyDrawObject.Components(i), HyDrawSystem.Component)

                For Each oPropertySpec As PropertySpec In oComponent.ModelData
                    UpdatePartListTable(oComponent.Symbol.ShapeID, oPropertySpec, "COMP")
                Next

                ' Design data goes under the same "COMP" tag as model data, so both kinds of
                ' property reach the table as entries of the component itself.
                For Each oPropertySpec As PropertySpec In oComponent.DesignData
                    UpdatePartListTable(oComponent.Symbol.ShapeID, oPropertySpec, "COMP")
                Next

                ' Only the accessories' model data is sent. It is tagged with the accessory's
                ' NameID instead of "COMP" but stays keyed by the parent component's ShapeID.
                If oComponent.Accessories.Count > 0 Then
                    For j As Integer = 0 To oComponent.Accessories.Count - 1
                        For Each oPropertySpec As PropertySpec In oComponent.Accessories(j).ModelData
                            UpdatePartListTable(oComponent.Symbol.ShapeID, oPropertySpec, oComponent.Accessories(j).NameID)
                        Next

                    Next
                End If
            Next

            Dim k As Integer
            For k = 0 To oHyDrawObject.Envelopes.Count - 1
                Dim oEnvelope = DirectCast(oHyDrawObject.Envelopes(k), HyDrawSystem.Envelope)

                ' Envelopes pass only their model data under "COMP". Unlike components, their
                ' design data is never sent to the table.
                For Each oPropertySpec As PropertySpec In oEnvelope.ModelData
                    UpdatePartListTable(oEnvelope.Symbol.ShapeID, oPropertySpec, "COMP")
                Next

                If oEnvelope.Accessories.Count > 0 Then
                    For j As Integer = 0 To oEnvelope.Accessories.Count - 1
                        For Each oPropertySpec As PropertySpec In oEnvelope.Accessories(j).ModelData
                            UpdatePartListTable(oEnvelope.Symbol.ShapeID, oPropertySpec, oEnvelope.Accessories(j).NameID)
                        Next

                    Next
                End If
            Next

            ' System accessories have no owning symbol, so the ShapeID is Nothing. Their tag gets
            ' a "SYS" prefix, for example NameID "12" becomes "SYS12".
            If IsSystemAccessoriesUpdated Then
                For i = 0 To oHyDrawObject.Accessories.Count - 1
                    For Each Item As PropertySpec In oHyDrawObject.Accessories(i).ModelData
                        UpdatePartListTable(Nothing, Item, "SYS" & oHyDrawObject.Accessories(i).NameID)
                    Next
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds the parts list by selecting every entity whose extended data is registered under this
    ''' application name.
    ''' </summary>
    Private Shared Function IspartListTableAvailable() As Boolean
        Dim curDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim filList(0) As TypedValue
        filList(0) = New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawPartsList")
        Dim filter As New SelectionFilter(filList)
        Dim Res As PromptSelectionResult = curDoc.Editor.SelectAll(filter)
        Dim ss As SelectionSet = Res.Value
        ' When nothing matches the filter, the status is not OK, so the function returns False.
        If Res.Status = PromptStatus.OK Then
            If Res.Value.Count > 0 Then
                Return True
            End If
        End If
        Return False
    End Function
End Class
