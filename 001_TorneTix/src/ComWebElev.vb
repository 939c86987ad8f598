Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Reference elevations from a web elevation service, on a grid of points over a latitude/longitude box.
''' The service is the first enabled ElvServers row of WebImgDat.xml in the data folder (beside the WMS servers):
''' its Url takes a POST of {"locations":[{"latitude":..,"longitude":..},..]} and answers
''' {"results":[{"latitude":..,"longitude":..,"elevation":..},..]} (elevation null where it has none).
''' </summary>
Public Class ComWebElev

    Public Enum WebProvider
        None = 0
    End Enum

    Private ReadOnly _WebPrv As WebProvider

    Public Sub New(ByVal WebPrv As WebProvider)
        _WebPrv = WebPrv
    End Sub

    ''' <summary>Points (longitude, latitude, elevation) on a grid of PerSid x PerSid nodes over the box; none when no service answers.</summary>
    Public Function TilePoints(ByVal BoxExt As Autodesk.AutoCAD.DatabaseServices.Extents3d, ByVal PerSid As Integer) As List(Of Point3d)
        Dim OutPts As New List(Of Point3d)
        Dim SrvUrl As String = ServerUrl()
        If SrvUrl = "" Then Return OutPts
        Dim LocLst As New List(Of String)
        For Row As Integer = 0 To PerSid - 1
            For Col As Integer = 0 To PerSid - 1
                Dim LonVal As Double = BoxExt.MinPoint.X + (BoxExt.MaxPoint.X - BoxExt.MinPoint.X) * Col / (PerSid - 1)
                Dim LatVal As Double = BoxExt.MinPoint.Y + (BoxExt.MaxPoint.Y - BoxExt.MinPoint.Y) * Row / (PerSid - 1)
                LocLst.Add("{""latitude"":" & LatVal.ToString("R", Globalization.CultureInfo.InvariantCulture) & ",""longitude"":" & LonVal.ToString("R", Globalization.CultureInfo.InvariantCulture) & "}")
            Next
        Next
        Try
            Using WebCli As New Net.WebClient
                WebCli.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
                Dim ResTxt As String = WebCli.UploadString(SrvUrl, "{""locations"":[" & String.Join(",", LocLst) & "]}")
                Dim ResDic = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(ResTxt)
                For Each ResRec As Dictionary(Of String, Object) In ResDic("results")
                    If ResRec("elevation") IsNot Nothing Then OutPts.Add(New Point3d(CDbl(ResRec("longitude")), CDbl(ResRec("latitude")), CDbl(ResRec("elevation"))))
                Next
            End Using
        Catch ex As Net.WebException
            ' No service answers: no reference points, which the caller reports.
        End Try
        Return OutPts
    End Function

    ''' <summary>The address of the first enabled elevation service of WebImgDat.xml ("" when none).</summary>
    Private Shared Function ServerUrl() As String
        Dim DatPth As String = MapDefault.GenDatFol + "\" + "WebImgDat"
        If Not IO.File.Exists(DatPth + ".xml") Then Return ""
        Dim DatSet As New DataSet
        DatSet.ReadXmlSchema(DatPth + ".xsd")
        DatSet.ReadXml(DatPth + ".xml")
        For Each DatRec As DataRow In DatSet.Tables("ElvServers").Rows
            If DatRec.Item("Enabled") = True Then Return DatRec.Item("Url")
        Next
        Return ""
    End Function

End Class
