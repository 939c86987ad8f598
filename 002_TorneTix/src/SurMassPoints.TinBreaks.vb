' Lets the user select polylines in the active editor and stores their object ids in BrkLst.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports FormExtensions.ExtensionMethods
Imports TorneTix.LandXML.Application
Imports TorneTix.SupGizmo


Partial Public Class SurMassPoints
    Inherits System.Windows.Forms.Form

    'Surface Definition

    Private Sub TinBrk_Click(sender As Object, e As EventArgs) Handles TinBrk.Click
        Dim TVs As New List(Of TypedValue)
        ' POLYLINE matches 2D and 3D polylines, not lightweight LWPOLYLINE entities.
        TVs.Add(New TypedValue(DxfCode.Start, "POLYLINE"))
        Dim filter As New SelectionFilter(TVs.ToArray)
        Dim Entslt As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(filter)

        ' A cancelled or failed selection leaves the previous BrkLst untouched.
        If Entslt.Status <> PromptStatus.OK Then
            Exit Sub
        End If

        ' A successful pick replaces the earlier list rather than extending it.
        BrkLst = New List(Of ObjectId)(Entslt.Value.GetObjectIds)
    End Sub

End Class
