Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' One surveyed point as point files and COGO points hand it on. Point holds the name or the number
''' text ("&lt;Auto&gt;" lets the drawing number it); Extended holds "Classification|Property" values.
''' </summary>
Public Class SurveyPoint
    Public Point As String = ""
    Public Northing As Double
    Public Easting As Double
    Public Elevation As Double
    Public RawDescription As String = ""
    Public FullDescription As String = ""
    Public Layer As String
    Public ObjectId As ObjectId = ObjectId.Null
    Public IsValid As Boolean
    Public Extended As Dictionary(Of String, String)

    ''' <summary>Easting, Northing, Elevation as a drawing point.</summary>
    Public ReadOnly Property Location As Point3d
        Get
            Return New Point3d(Easting, Northing, Elevation)
        End Get
    End Property
End Class
