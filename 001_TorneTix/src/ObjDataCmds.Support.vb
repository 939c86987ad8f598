Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Helpers the object-data commands call by name: the field menu, the resulting selection and the elevation.
''' </summary>
Partial Module ObjDataCmds

    ''' <summary>
    ''' Lists the items numbered from 1 on the command line and asks for one number.
    ''' </summary>
    Private Function ListSelect(Ed As Editor, Itms As List(Of String), Msg As String) As PromptIntegerResult
        For Idx As Integer = 0 To Itms.Count - 1
            Ed.WriteMessage(vbLf & (Idx + 1).ToString & ". " & Itms(Idx))
        Next
        Dim Opt As New PromptIntegerOptions(vbLf & "DS> " & Msg & ": ")
        Opt.LowerLimit = 1
        Opt.UpperLimit = Itms.Count
        Return Ed.GetInteger(Opt)
    End Function

    ''' <summary>
    ''' Leaves the objects selected (as the pick-first set) for the next command.
    ''' </summary>
    Private Sub SetSelection(Ed As Editor, Ids As List(Of ObjectId))
        Ed.SetImpliedSelection(Ids.Distinct.ToArray)
    End Sub

    ''' <summary>
    ''' Moves a flat entity to the elevation: polylines by their Elevation, others by their Z through a move.
    ''' </summary>
    Private Sub SetElevation(Ent As Entity, Elv As Double)
        If TypeOf Ent Is Polyline Then
            CType(Ent, Polyline).Elevation = Elv
        Else
            Dim Ext As Extents3d = Ent.GeometricExtents
            Ent.TransformBy(Autodesk.AutoCAD.Geometry.Matrix3d.Displacement(New Autodesk.AutoCAD.Geometry.Vector3d(0, 0, Elv - Ext.MinPoint.Z)))
        End If
    End Sub

    Private Function ToDouble(Str As String) As Double
        Return SupExtStrings.ToDouble(Str)
    End Function

End Module
