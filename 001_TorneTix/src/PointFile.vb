Imports System.Globalization
Imports System.IO

''' <summary>
''' A point file as PointSupport reads and writes it. The files name no layout of their own, so every
''' listed text format is read as the usual ASCII point layout: one point a line, Point, Northing,
''' Easting, Elevation, Description (PNEZD), separated by commas, tabs or spaces; further fields go to
''' Extended as Field6... Lines that do not give three numbers are skipped. Export writes PNEZD with commas.
''' </summary>
Public Class PointFile
    Public SurveyPoints As New List(Of SurveyPoint)
    Public IsValid As Boolean

    ''' <summary>Reads the file; IsValid when at least one point was read.</summary>
    Public Sub Import(ByVal FilNam As String)
        SurveyPoints = New List(Of SurveyPoint)
        If Not File.Exists(FilNam) Then IsValid = False : Return
        For Each Lin As String In File.ReadAllLines(FilNam)
            Dim Sep As Char() = If(Lin.Contains(","), {","c}, If(Lin.Contains(vbTab), {CChar(vbTab)}, {" "c}))
            Dim Fld As String() = Lin.Split(Sep, If(Sep(0) = " "c, StringSplitOptions.RemoveEmptyEntries, StringSplitOptions.None))
            Dim Nor, Eas, Elv As Double
            If Fld.Length < 4 OrElse Not Num(Fld(1), Nor) OrElse Not Num(Fld(2), Eas) OrElse Not Num(Fld(3), Elv) Then Continue For
            Dim Pnt As New SurveyPoint With {.Point = Fld(0).Trim, .Northing = Nor, .Easting = Eas, .Elevation = Elv, .IsValid = True}
            If Fld.Length > 4 Then Pnt.RawDescription = If(Sep(0) = " "c, String.Join(" ", Fld, 4, Fld.Length - 4), Fld(4).Trim)
            If Sep(0) <> " "c AndAlso Fld.Length > 5 Then
                Pnt.Extended = New Dictionary(Of String, String)
                For FldNdx As Integer = 5 To Fld.Length - 1
                    Pnt.Extended.Add("Field" & (FldNdx + 1), Fld(FldNdx).Trim)
                Next
            End If
            SurveyPoints.Add(Pnt)
        Next
        IsValid = SurveyPoints.Count > 0
    End Sub

    ''' <summary>Writes the points as PNEZD lines; False when the file cannot be written.</summary>
    Public Function Export(ByVal FilNam As String) As Boolean
        Try
            File.WriteAllLines(FilNam, SurveyPoints.Select(Function(p) String.Join(",", p.Point,
                p.Northing.ToString("0.0###", CultureInfo.InvariantCulture), p.Easting.ToString("0.0###", CultureInfo.InvariantCulture),
                p.Elevation.ToString("0.0###", CultureInfo.InvariantCulture), p.RawDescription)))
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Private Shared Function Num(ByVal Txt As String, ByRef Val As Double) As Boolean
        Return Double.TryParse(Txt.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, Val)
    End Function
End Class
