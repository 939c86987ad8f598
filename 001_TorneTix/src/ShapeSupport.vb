''' <summary>
''' Shape-file helpers named by ShapeFile.
''' </summary>
Public Module ShapeSupport

    ''' <summary>
    ''' Shape types; the value is the shape code ShapeFile writes.
    ''' </summary>
    Public Enum ShapeType As Integer
        Null = 0
        Point = 1
        Polyline = 3
        Polygon = 5
    End Enum

End Module
