Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Helpers the form calls unqualified whose names stand in more than one module: each forwards to its one home.
''' </summary>
Partial Class ProStaElevData

    Private Shared Function IsValid(ByVal StrVal As String) As Boolean
        Return SupExtStrings.IsValid(StrVal)
    End Function

    Private Shared Function ToDouble(ByVal StrVal As String) As Double
        Return SupExtStrings.ToDouble(StrVal)
    End Function

    Private Shared Function Clockwise(ByVal ArcObj As CircularArc3d) As Boolean
        Return SupExtCircularArc.Clockwise(ArcObj)
    End Function

    Private Shared Function GetData(ByVal CrvObj As Curve) As List(Of Vertex3d)
        Return SupExtFigures.GetData(CrvObj)
    End Function

    Private Shared Sub SetDark(ByVal FrmObj As Form)
        SupExtControls.SetDark(FrmObj)
    End Sub

    ''' <summary>Names of the drawing's layers in table order (frozen ones too when AllLay is True).</summary>
    Private Shared Function LayerList(ByVal DbsObj As Database, ByVal AllLay As Boolean) As List(Of String)
        Dim LayLst As New List(Of String)
        Using TrnObj As Transaction = DbsObj.TransactionManager.StartTransaction
            For Each LayOid As ObjectId In CType(TrnObj.GetObject(DbsObj.LayerTableId, OpenMode.ForRead), LayerTable)
                Dim LayObj As LayerTableRecord = TrnObj.GetObject(LayOid, OpenMode.ForRead)
                If AllLay OrElse Not LayObj.IsFrozen Then LayLst.Add(LayObj.Name)
            Next
            TrnObj.Commit()
        End Using
        Return LayLst
    End Function

End Class
