Imports Autodesk.AutoCAD.Geometry

' The list helpers of the Points module for SurveyPoint lists. Callers name the module PointList too
' (project import PointList=TorneTix.Points).
Partial Public Module Points

    ''' <summary>MapDefault's point naming setting, reachable unqualified.</summary>
    Public ReadOnly Property PntUseNam As Boolean
        Get
            Return MapDefault.PntUseNam
        End Get
    End Property

    ''' <summary>True when any point in the list carries extended values.</summary>
    Public Function HasExtended(ByVal PntLst As List(Of SurveyPoint)) As Boolean
        Return PntLst.Any(Function(p) p.Extended IsNot Nothing AndAlso p.Extended.Count > 0)
    End Function

    ''' <summary>
    ''' The type each extended key takes over all points: Integer when every value is whole, Double
    ''' when every value is a number, else String.
    ''' </summary>
    Public Function Analyze(ByVal PntLst As List(Of SurveyPoint)) As Dictionary(Of String, Type)
        Dim TypDic As New Dictionary(Of String, Type)
        For Each Pnt As SurveyPoint In PntLst.Where(Function(p) p.Extended IsNot Nothing)
            For Each Kvp As KeyValuePair(Of String, String) In Pnt.Extended
                Dim Dbl As Double, Int As Integer
                Dim ValTyp As Type = If(Integer.TryParse(Kvp.Value, Int), GetType(Integer),
                    If(Double.TryParse(Kvp.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Dbl), GetType(Double), GetType(String)))
                If Not TypDic.ContainsKey(Kvp.Key) Then
                    TypDic.Add(Kvp.Key, ValTyp)
                ElseIf TypDic(Kvp.Key) IsNot ValTyp AndAlso TypDic(Kvp.Key) IsNot GetType(String) Then
                    TypDic(Kvp.Key) = If(ValTyp Is GetType(String), GetType(String), GetType(Double))
                End If
            Next
        Next
        Return TypDic
    End Function

    ''' <summary>The location of the point with that name or number (the origin when none has it).</summary>
    Public Function LocationOf(ByVal PntLst As List(Of SurveyPoint), ByVal FndPnt As String) As Point3d
        Dim Fnd As SurveyPoint = PntLst.FirstOrDefault(Function(p) p.Point = FndPnt)
        Return If(Fnd Is Nothing, New Point3d, Fnd.Location)
    End Function

End Module

' One home for the helper names that stand in several modules (BC30562).
Partial Public Module Points
    Private Function IsValid(ByVal PrcStr As String) As Boolean
        Return SupExtStrings.IsValid(PrcStr)
    End Function
    Private Function IsValid(ByVal PntVal As Point3d) As Boolean
        Return SupExtPoint3d.IsValid(PntVal)
    End Function
    Private Function ToInteger(ByVal PrcStr As String) As Integer
        Return SupExtStrings.ToInteger(PrcStr)
    End Function
    Private Function ToDouble(ByVal PrcStr As String) As Double
        Return SupExtStrings.ToDouble(PrcStr)
    End Function
    Private Function Between(ByVal ChkVal As Double, ByVal MinVal As Double, ByVal MaxVal As Double) As Boolean
        Return SupGenDouble.Between(ChkVal, MinVal, MaxVal)
    End Function
End Module

' Grid and list helpers only Points uses.
Partial Public Module Points
    ''' <summary>Adds a text column (width in characters, cell format) and returns its index.</summary>
    Private Function ColumnAdd(ByVal WrkGrd As DataGridView, ByVal ColNam As String, ByVal ColTyp As Type, ByVal ColWid As Integer, ByVal ColFmt As String) As Integer
        Dim NewCol As New DataGridViewTextBoxColumn With {.Name = ColNam, .HeaderText = ColNam, .ValueType = ColTyp, .Width = ColWid * 10}
        NewCol.DefaultCellStyle.Format = ColFmt
        Return WrkGrd.Columns.Add(NewCol)
    End Function

    Private Function AllTrue(ByVal ResLst As List(Of Boolean)) As Boolean
        Return ResLst.All(Function(r) r)
    End Function

End Module
