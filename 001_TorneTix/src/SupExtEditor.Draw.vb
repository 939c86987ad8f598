Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Partial Public Module SupExtEditor
    Private DrwLst As New List(Of Entity)

    ''' <summary>Removes the temporary markers and texts drawn by DrawDot and DrawText.</summary>
    <Extension()>
    Public Sub DrawClear(ByVal EdtObj As Editor)
        For Each EntObj As Entity In DrwLst
            TransientManager.CurrentTransientManager.EraseTransient(EntObj, New IntegerCollection)
            EntObj.Dispose()
        Next
        DrwLst.Clear()
    End Sub

    ''' <summary>Draws a temporary text (angle in degrees, colour index) until DrawClear or GMCLEAR.</summary>
    <Extension()>
    Public Sub DrawText(ByVal EdtObj As Editor, ByVal PntObj As Point3d, ByVal TxtStr As String, ByVal TxtHgt As Double, ByVal TxtAng As Double, ByVal ClrIdx As Integer)
        DrawAdd(New DBText With {.Position = PntObj, .TextString = TxtStr, .Height = TxtHgt, .Rotation = TxtAng * Math.PI / 180.0, .ColorIndex = ClrIdx})
    End Sub

    ''' <summary>Draws a temporary dot marker (a small circle a hundredth of the view high) in a colour index.</summary>
    <Extension()>
    Public Sub DrawDot(ByVal EdtObj As Editor, ByVal PntObj As Point3d, ByVal ClrIdx As Integer)
        DrawAdd(New Circle(PntObj, Vector3d.ZAxis, EdtObj.GetCurrentView().Height / 100) With {.ColorIndex = ClrIdx})
    End Sub

    Private Sub DrawAdd(ByVal EntObj As Entity)
        DrwLst.Add(EntObj)
        TransientManager.CurrentTransientManager.AddTransient(EntObj, TransientDrawingMode.DirectShortTerm, 128, New IntegerCollection)
    End Sub
End Module
