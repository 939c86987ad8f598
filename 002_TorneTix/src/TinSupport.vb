' A single table maps TIN format filter strings to a flag saying whether the format can also be
' written. The import list offers every format, sorted alphabetically, while the export list
' offers only flagged formats, in table order. Structures describe points, edges, triangles and a
' file header, with sequential-layout variants for fixed record layouts. A separate helper turns a
' filter string into an STL output mode number.
Option Explicit On
Option Strict On
Option Infer On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Public Module TinSupport
    ''' <summary>
    ''' The key is the filter text and the value True means the format is offered for export; keys
    ''' must be unique because Dictionary.Add throws on a duplicate key.
    ''' </summary>
    Private Function TinFiltDict() As Dictionary(Of String, Boolean)
        Dim Resp As New Dictionary(Of String, Boolean)
        Resp.Add("Autodesk Binary Pnt/Tin (*.tin)", False)
        Resp.Add("Carlson Binary Tin (*.tin)", False)
        Resp.Add("ESRI ArcInfo UnGenTin (*.net)", True)
        Resp.Add("ESRI ADF TinSurface (tdenv.adf)", False)
        Resp.Add("GoCAD Tsurf Format (*.ts)", True)
        Resp.Add("LandXML Single Surface (*.xml)", True)
        Resp.Add("Leica Terrain Model (*.trm)", False)
        Resp.Add("MapWorks Surface Tin (*.mst)", True)
        Resp.Add("Topcon Surface Tin (*.tn3)", True)
        ' Trimble export is offered only while a debugger is attached; otherwise the format
        ' appears for import only.
        If Debugger.IsAttached Then
            Resp.Add("Trimble Tin Models (*.ttm)", True)
        Else
            Resp.Add("Trimble Tin Models (*.ttm)", False)
        End If
        Resp.Add("VTP Intermediate TIN Format (*.itf)", True)
        Return Resp
    End Function

    Public Structure TinEdge
        Public Id1 As UInt32
        Public Id2 As UInt32
        Public Int As Boolean
    End Structure
    <StructLayout(LayoutKind.Sequential)>
    Public Structure OldEdge
        Public Id1 As Int32
        Public Id2 As Int32
        Public Int As Boolean
    End Structure
    Public Structure TinTriangle
        Public Id1 As UInt32
        Public Id2 As UInt32
        Public Id3 As UInt32
    End Structure
    <StructLayout(LayoutKind.Sequential)>
    Public Structure OldTriangle
        Public Id1 As Int32
        Public Id2 As Int32
        Public Id3 As Int32
        Public Vis As Boolean
    End Structure
    Public Structure PointD3
        Public X As Double
        Public Y As Double
        Public Z As Double
    End Structure
    ''' <summary>
    ''' Sequential layout keeps fields in declared order, and the VBFixedString attributes fix the
    ''' string widths at 20, 80 and 30 characters for VB file I/O.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure OldHeader
        <VBFixedString(20)> Public HdrStr As String
        Public HdrVer As Short
        <VBFixedString(80)> Public DesStr As String
        Public PrjCod As Int32
        <VBFixedString(30)> Public CreNam As String
        Public DatTim As Date
        Public EasMin As Double
        Public NorMin As Double
        Public EasMax As Double
        Public NorMax As Double
        Public ElvMin As Double
        Public ElvMax As Double
        Public NumPts As Int32
        Public NumEdg As Int32
        Public NumTri As Int32
    End Structure

    Public Function TinImportFilters() As List(Of String)
        Dim Resp As New List(Of String)

        For Each KVP As KeyValuePair(Of String, Boolean) In TinFiltDict()
            Resp.Add(KVP.Key)
        Next

        ' Sorting makes the import list alphabetical whatever order the table uses.
        Resp.Sort()
        Return Resp
    End Function

    Public Function TinExportFilters() As List(Of String)
        Dim Resp As New List(Of String)

        For Each KVP As KeyValuePair(Of String, Boolean) In TinFiltDict()
            If KVP.Value Then Resp.Add(KVP.Key)
        Next

        Return Resp
    End Function

    ''' <summary>
    ''' The result is 0 unless the upper-cased filter contains "*.STL". For example, "Binary STL
    ''' (*.stl)" gives 1, an ASCII filter gives 2, and any other STL filter gives 3.
    ''' </summary>
    Public Function TinOutputOption(ByVal FltStr As String) As Int32
        Dim Resp As Int32 = 0

        If FltStr.ToUpper.Contains("*.STL") Then
            ' Binary is tested first, so a filter mentioning both BINARY and ASCII yields 1.
            If FltStr.ToUpper.Contains("BINARY") Then
                Resp = 1
            ElseIf FltStr.ToUpper.Contains("ASCII") Then
                Resp = 2
            Else
                Resp = 3
            End If
        End If

        Return Resp

    End Function

End Module
