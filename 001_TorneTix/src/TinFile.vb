Imports Autodesk.AutoCAD.DatabaseServices
Imports System.IO
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' A triangulated surface file: points and triangles (ids into the point list), read from and written to a
''' LandXML single surface (*.xml). The other TIN formats of the filters are not written (Export gives False).
''' </summary>
Public Class TinFile

    ''' <summary>
    ''' Export writes its elements in this namespace, while Import matches elements by local name
    ''' only, so files in other LandXML namespaces still load.
    ''' </summary>
    Private Shared ReadOnly XmlNs As XNamespace = "http://www.landxml.org/schema/LandXML-1.2"

    Public Property Description As String = ""
    Public Property Extents As Extents3d
    Public Property Points As New List(Of Point3d)
    Public Property Triangles As New List(Of TinSupport.TinTriangle)
    ''' <summary>Drawing units code of the data (2 feet, 21 US survey feet, else metres).</summary>
    Public Property Units As Integer

    ''' <summary>Reads the file; HdrOnl reads the description and extents only.</summary>
    Public Sub Import(ByVal FilNam As String, Optional ByVal HdrOnl As Boolean = False)
        Dim XmlDoc As XDocument = XDocument.Load(FilNam)
        ' Only the first Surface element anywhere in the document is read; a file without one
        ' throws.
        Dim SurEle As XElement = XmlDoc.Descendants().First(Function(Ele) Ele.Name.LocalName = "Surface")
        Description = If(SurEle.Attribute("desc")?.Value, "")
        ' Faces refer to point ids rather than positions, so this maps each id text to its
        ' zero-based index in Points; when an id repeats, the later point wins here while both
        ' stay in Points.
        Dim IdxDic As New Dictionary(Of String, Integer)
        ' Fresh lists mean a second Import on the same object replaces the data instead of
        ' appending to it.
        Points = New List(Of Point3d) : Triangles = New List(Of TinSupport.TinTriangle)
        Dim NewExt As New Extents3d
        For Each PntEle As XElement In SurEle.Descendants().Where(Function(Ele) Ele.Name.LocalName = "P")
            Dim NumVal = PntEle.Value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(Txt) Double.Parse(Txt, Globalization.CultureInfo.InvariantCulture)).ToArray
            ' LandXML lists northing, easting, elevation, so the text "5000 2000 10" becomes
            ' Point3d(2000, 5000, 10).
            Dim NewPnt As New Point3d(NumVal(1), NumVal(0), NumVal(2))
            NewExt.AddPoint(NewPnt)
            IdxDic(PntEle.Attribute("id").Value) = Points.Count
            Points.Add(NewPnt)
        Next
        Extents = NewExt
        ' In header mode Extents still cover every point, but Points ends empty and Triangles is
        ' never filled.
        If HdrOnl Then Points.Clear() : Return
        For Each FacEle As XElement In SurEle.Descendants().Where(Function(Ele) Ele.Name.LocalName = "F")
            Dim IdsTxt = FacEle.Value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' An id not among the points throws KeyNotFoundException, and any values after the
            ' third are ignored.
            Triangles.Add(New TinSupport.TinTriangle With {.Id1 = CUInt(IdxDic(IdsTxt(0))), .Id2 = CUInt(IdxDic(IdsTxt(1))), .Id3 = CUInt(IdxDic(IdsTxt(2)))})
        Next
    End Sub

    ''' <summary>Writes the surface; the format follows the extension. False when it cannot be written.</summary>
    Public Function Export(ByVal FilNam As String, ByVal OutOpt As Integer) As Boolean
        ' Any extension but .xml returns False before anything is written.
        If Not Path.GetExtension(FilNam).Equals(".xml", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim InvCul = Globalization.CultureInfo.InvariantCulture
        Dim PntEle As New XElement(XmlNs + "Pnts")
        For PntInd As Integer = 0 To Points.Count - 1
            Dim CurPnt As Point3d = Points(PntInd)
            ' Ids are written one-based in list order, in the same northing-easting order Import
            ' reads, so a written file loads back with the same points.
            PntEle.Add(New XElement(XmlNs + "P", New XAttribute("id", PntInd + 1), String.Format(InvCul, "{0} {1} {2}", CurPnt.Y, CurPnt.X, CurPnt.Z)))
        Next
        Dim FacEle As New XElement(XmlNs + "Faces")
        For Each CurTri As TinSupport.TinTriangle In Triangles
            ' The one-based offset matches the P ids written above.
            FacEle.Add(New XElement(XmlNs + "F", String.Format("{0} {1} {2}", CurTri.Id1 + 1, CurTri.Id2 + 1, CurTri.Id3 + 1)))
        Next
        ' Any units code other than the two feet codes is written as metric metres.
        Dim UniEle As XElement = If(Units = UnitsValue.Feet OrElse Units = UnitsValue.USSurveyFeet,
            New XElement(XmlNs + "Imperial", New XAttribute("linearUnit", If(Units = UnitsValue.Feet, "foot", "USSurveyFoot"))),
            New XElement(XmlNs + "Metric", New XAttribute("linearUnit", "meter")))
        ' Only IOException becomes False; any other exception from building or saving reaches the
        ' caller.
        Try
            Dim XmlDoc As New XDocument(New XElement(XmlNs + "LandXML", New XAttribute("version", "1.2"),
                New XElement(XmlNs + "Units", UniEle),
                New XElement(XmlNs + "Surfaces", New XElement(XmlNs + "Surface",
                    New XAttribute("name", Path.GetFileNameWithoutExtension(FilNam)), New XAttribute("desc", If(Description, "")),
                    New XElement(XmlNs + "Definition", New XAttribute("surfType", "TIN"), PntEle, FacEle)))))
            XmlDoc.Save(FilNam)
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

End Class
