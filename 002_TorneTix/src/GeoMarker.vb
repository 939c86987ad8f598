' Creates geographic position markers with an MText label in the model space of ActDbs, and reads
' back their point, text and notes as a MarkerData. Both functions need a transaction that the
' caller has already started: Add enlists the new marker in the top transaction, and GetData opens
' the marker through its ObjectId.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module GeoMarker
    Public Structure MarkerData
        Dim InsPnt As Point3d
        Dim TxtStr As String
        Dim NotStr As String
    End Structure

    Public Const PosMrkSup As Boolean = True
    Public Function Add(ByVal LocDat As MarkerData) As ObjectId

        Dim tmpGeoMrk As ObjectId = ObjectId.Null
        Dim AcTrans As Transaction = ActDbs.TransactionManager.TopTransaction
        Dim AcBlkRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
        Dim MrkSiz As Double = Application.GetSystemVariable("GEOMARKPOSITIONSIZE")

        Using TxtMtx As New MText
            TxtMtx.SetDatabaseDefaults()
            ' The label is placed at angle 45 and twice the GEOMARKPOSITIONSIZE marker size from
            ' the point, and the landing gap is a quarter of the text height.
            TxtMtx.Location = PntPolar(LocDat.InsPnt, 45.0#, MrkSiz * 2.0#, Double.MinValue)
            TxtMtx.Contents = LocDat.TxtStr

            Dim MrkPos As New GeoPositionMarker
            MrkPos.SetDatabaseDefaults()
            MrkPos.Position = LocDat.InsPnt
            MrkPos.Radius = MrkSiz
            MrkPos.MText = TxtMtx
            MrkPos.LandingGap = (TxtMtx.TextHeight * 0.25)
            MrkPos.Notes = LocDat.NotStr

            AcBlkRec.AppendEntity(MrkPos)
            AcTrans.AddNewlyCreatedDBObject(MrkPos, True)
            tmpGeoMrk = MrkPos.ObjectId
        End Using

        Return tmpGeoMrk

    End Function

    Public Function GetData(ByVal ChkOid As ObjectId) As MarkerData

        Dim tmpData As New MarkerData
        tmpData.TxtStr = "???"
        tmpData.NotStr = ""

        ' ChkOid must refer to a GeoPositionMarker, or the cast fails.
        Dim tmpGeo As GeoPositionMarker = ChkOid.GetObject(OpenMode.ForRead)
        tmpData.InsPnt = tmpGeo.Position
        tmpData.TxtStr = tmpGeo.Text
        tmpData.NotStr = tmpGeo.Notes

        Return tmpData

    End Function

End Module
