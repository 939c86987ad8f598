Imports System.IO
Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Public Module SupExtEditor
    Private LinOpn As Boolean
    Private PrgMtr As Autodesk.AutoCAD.Runtime.ProgressMeter
    Private CmdHlp As String = ""

    ''' <summary>The editor of the active drawing.</summary>
    Public Function ActEdt() As Editor
        Return Application.DocumentManager.MdiActiveDocument.Editor
    End Function

    ''' <summary>The transaction open on the active drawing (Nothing when none is).</summary>
    Public Function ActTrn() As Transaction
        Return Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.TopTransaction
    End Function

    ''' <summary>
    ''' Writes the text on a new command line. NewLin False leaves the line open (for a later "... Done"), the
    ''' next text starts a line of its own.
    ''' </summary>
    <Extension()>
    Public Sub EchoString(ByVal EdtObj As Editor, ByVal MsgStr As String, ByVal NewLin As Boolean)
        If LinOpn Then EdtObj.WriteMessage(vbLf)
        EdtObj.WriteMessage(MsgStr & IIf(NewLin, vbLf, ""))
        LinOpn = Not NewLin
    End Sub

    ''' <summary>Sets the help topic of the running command ("" clears it).</summary>
    <Extension()>
    Public Sub SetCommandHelp(ByVal EdtObj As Editor, ByVal HlpKey As String)
        CmdHlp = HlpKey
    End Sub

    ''' <summary>Shows the text in the status bar (MODEMACRO).</summary>
    <Extension()>
    Public Sub SetStatus(ByVal EdtObj As Editor, ByVal StaStr As String)
        Application.SetSystemVariable("MODEMACRO", StaStr)
    End Sub

    ''' <summary>Starts the progress meter with a label and the number of steps.</summary>
    <Extension()>
    Public Sub ProgressInit(ByVal EdtObj As Editor, ByVal PrgLbl As String, ByVal PrgCnt As Long)
        ProgressStop(EdtObj)
        PrgMtr = New Autodesk.AutoCAD.Runtime.ProgressMeter
        PrgMtr.SetLimit(CInt(PrgCnt))
        PrgMtr.Start(PrgLbl)
    End Sub

    ''' <summary>Moves the progress meter one step on.</summary>
    <Extension()>
    Public Sub ProgressBump(ByVal EdtObj As Editor)
        If PrgMtr IsNot Nothing Then PrgMtr.MeterProgress()
    End Sub

    ''' <summary>Ends the progress meter.</summary>
    <Extension()>
    Public Sub ProgressStop(ByVal EdtObj As Editor)
        If PrgMtr Is Nothing Then Exit Sub
        PrgMtr.Stop()
        PrgMtr.Dispose()
        PrgMtr = Nothing
    End Sub

    ''' <summary>
    ''' Hides the form while the user picks in the drawing. A modal form is made transparent, as hiding it would end
    ''' its dialog (the flag is passed False by every caller and not used).
    ''' </summary>
    <Extension()>
    Public Sub FormHide(ByVal EdtObj As Editor, ByVal FrmObj As Form, ByVal FlgVal As Boolean)
        If FrmObj.Modal Then FrmObj.Opacity = 0 Else FrmObj.Hide()
    End Sub

    ''' <summary>Shows the form again after FormHide; ActFrm also gives it the focus.</summary>
    <Extension()>
    Public Sub FormShow(ByVal EdtObj As Editor, ByVal FrmObj As Form, ByVal ActFrm As Boolean)
        If FrmObj.Modal Then FrmObj.Opacity = 1 Else FrmObj.Show()
        If ActFrm Then FrmObj.Activate()
    End Sub

    ''' <summary>True when the host shows its dark colour theme (COLORTHEME 0).</summary>
    <Extension()>
    Public Function DarkTheme(ByVal EdtObj As Editor) As Boolean
        Return CInt(Application.GetSystemVariable("COLORTHEME")) = 0
    End Function

    ''' <summary>Opens the help topic (the key, or the running command's topic when empty) in TorneTix.chm beside the plug-in.</summary>
    <Extension()>
    Public Sub ShowHelp(ByVal EdtObj As Editor, ByVal HlpKey As String)
        If HlpKey = "" Then HlpKey = CmdHlp
        Dim HlpFil As String = Path.Combine(Path.GetDirectoryName(GetType(SupExtEditor).Assembly.Location), "TorneTix.chm")
        If File.Exists(HlpFil) Then
            Help.ShowHelp(Nothing, HlpFil, HelpNavigator.KeywordIndex, HlpKey)
        Else
            EchoString(EdtObj, "DS> Help [" & HlpKey & "]: " & HlpFil & " not found.", True)
        End If
    End Sub

    ''' <summary>The host's main window on the screen.</summary>
    <Extension()>
    Public Function WindowsRect(ByVal EdtObj As Editor) As Rectangle
        Dim MaiWin = Autodesk.AutoCAD.ApplicationServices.Application.MainWindow
        Return New Rectangle(MaiWin.DeviceIndependentLocation, MaiWin.DeviceIndependentSize)
    End Function

    ''' <summary>The host's main window title.</summary>
    <Extension()>
    Public Function Caption(ByVal EdtObj As Editor) As String
        Return Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Text
    End Function

    ''' <summary>Sets the view to the window of the two corners, grown by the margin (a fraction of its size).</summary>
    <Extension()>
    Public Sub ZoomWindow(ByVal EdtObj As Editor, ByVal MinPnt As Point3d, ByVal MaxPnt As Point3d, ByVal MrgFac As Double)
        Using VieRec As ViewTableRecord = EdtObj.GetCurrentView()
            VieRec.CenterPoint = New Point2d((MinPnt.X + MaxPnt.X) / 2, (MinPnt.Y + MaxPnt.Y) / 2)
            VieRec.Width = Math.Abs(MaxPnt.X - MinPnt.X) * (1 + MrgFac)
            VieRec.Height = Math.Abs(MaxPnt.Y - MinPnt.Y) * (1 + MrgFac)
            EdtObj.SetCurrentView(VieRec)
        End Using
    End Sub

    ''' <summary>A text height that reads well in the current view (a fortieth of its height).</summary>
    <Extension()>
    Public Function TextSize(ByVal EdtObj As Editor) As Double
        Return EdtObj.GetCurrentView().Height / 40
    End Function

    ''' <summary>True when images are attached to the drawing (ACAD_IMAGE_DICT holds entries).</summary>
    <Extension()>
    Public Function HasImages(ByVal EdtObj As Editor) As Boolean
        Dim DwgDbs As Database = EdtObj.Document.Database
        Using ActTrn As Transaction = DwgDbs.TransactionManager.StartTransaction()
            Dim NodDic As DBDictionary = ActTrn.GetObject(DwgDbs.NamedObjectsDictionaryId, OpenMode.ForRead)
            If Not NodDic.Contains("ACAD_IMAGE_DICT") Then Return False
            Return CType(ActTrn.GetObject(NodDic.GetAt("ACAD_IMAGE_DICT"), OpenMode.ForRead), DBDictionary).Count > 0
        End Using
    End Function

    ''' <summary>The drawing's folder, with a closing separator (DWGPREFIX).</summary>
    <Extension()>
    Public Function DwgPath(ByVal EdtObj As Editor) As String
        Return Application.GetSystemVariable("DWGPREFIX")
    End Function

    ''' <summary>The drawing's file name (DWGNAME).</summary>
    <Extension()>
    Public Function DwgName(ByVal EdtObj As Editor) As String
        Return Application.GetSystemVariable("DWGNAME")
    End Function

    ''' <summary>The drawing's full path.</summary>
    <Extension()>
    Public Function DwgFull(ByVal EdtObj As Editor) As String
        Return Path.Combine(DwgPath(EdtObj), DwgName(EdtObj))
    End Function

    ''' <summary>The host product, as the code tells them apart.</summary>
    Public Enum ProductEnum
        AutoCAD = 0
        IntelliCAD = 1
    End Enum

    ''' <summary>The current space of the active drawing, opened for write in the top transaction.</summary>
    Public Function ActSpc() As BlockTableRecord
        Dim DwgDbs As Database = SupExtDatabase.ActDbs
        Return DwgDbs.TransactionManager.TopTransaction.GetObject(DwgDbs.CurrentSpaceId, OpenMode.ForWrite)
    End Function

    ''' <summary>The drawing's folder (DWGPREFIX).</summary>
    <Extension()>
    Public Function Prefix(ByVal EdtObj As Editor) As String
        Return DwgPath(EdtObj)
    End Function

    ''' <summary>The host's product (IntelliCAD when its PRODUCT says so).</summary>
    <Extension()>
    Public Function ProductType(ByVal EdtObj As Editor) As ProductEnum
        Return If(CStr(Application.GetSystemVariable("PRODUCT")).IndexOf("IntelliCAD", StringComparison.OrdinalIgnoreCase) >= 0, ProductEnum.IntelliCAD, ProductEnum.AutoCAD)
    End Function

    ''' <summary>The drawing format the host writes, as the number of its "ACnnnn" file header (from ACADVER).</summary>
    <Extension()>
    Public Function VersionNum(ByVal EdtObj As Editor) As Integer
        Dim VerNum As Integer = CInt(Val(CStr(Application.GetSystemVariable("ACADVER"))))
        Select Case VerNum
            Case Is >= 22 : Return 1032
            Case Is >= 19 : Return 1027
            Case 18 : Return 1024
            Case 17 : Return 1021
            Case Else : Return 1018
        End Select
    End Function

    ''' <summary>The format number of a drawing file ("AC1032" gives 1032; 0 for a file without that header).</summary>
    Public Function DwgVersInt(ByVal DwgFil As String) As Integer
        Dim HdrBuf(5) As Byte
        Using FilStr As FileStream = File.OpenRead(DwgFil)
            If FilStr.Read(HdrBuf, 0, 6) < 6 Then Return 0
        End Using
        Dim HdrStr As String = Text.Encoding.ASCII.GetString(HdrBuf)
        Dim VerNum As Integer
        If HdrStr.StartsWith("AC") AndAlso Integer.TryParse(HdrStr.Substring(2), VerNum) Then Return VerNum
        Return 0
    End Function

    ''' <summary>The lower-left and upper-right corners of the current view.</summary>
    <Extension()>
    Public Function CurrWindow(ByVal EdtObj As Editor) As List(Of Point3d)
        Using VieRec As ViewTableRecord = EdtObj.GetCurrentView()
            Return New List(Of Point3d) From {
                New Point3d(VieRec.CenterPoint.X - VieRec.Width / 2, VieRec.CenterPoint.Y - VieRec.Height / 2, 0),
                New Point3d(VieRec.CenterPoint.X + VieRec.Width / 2, VieRec.CenterPoint.Y + VieRec.Height / 2, 0)}
        End Using
    End Function

    ''' <summary>Centres the view on the point; a height above 0 also sets the view's height.</summary>
    <Extension()>
    Public Sub ZoomCenter(ByVal EdtObj As Editor, ByVal CenPnt As Point3d, ByVal VieHgt As Double)
        Using VieRec As ViewTableRecord = EdtObj.GetCurrentView()
            VieRec.CenterPoint = New Point2d(CenPnt.X, CenPnt.Y)
            If VieHgt > 0 Then
                VieRec.Width = VieRec.Width * VieHgt / VieRec.Height
                VieRec.Height = VieHgt
            End If
            EdtObj.SetCurrentView(VieRec)
        End Using
    End Sub

    ''' <summary>The size of one screen pixel in drawing units (current view over the main window).</summary>
    Private Function PixelSize(ByVal EdtObj As Editor) As Double
        Return EdtObj.GetCurrentView().Height / Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.DeviceIndependentSize.Height
    End Function

    ''' <summary>Half the pick box in drawing units (PICKBOX pixels in the current view).</summary>
    <Extension()>
    Public Function PickSize(ByVal EdtObj As Editor) As Double
        Return CInt(Application.GetSystemVariable("PICKBOX")) * PixelSize(EdtObj)
    End Function

    ''' <summary>Removes the temporary graphics drawn with the Draw helpers.</summary>
    <Extension()>
    Public Sub DrawClear(ByVal EdtObj As Editor)
        TransientManager.CurrentTransientManager.EraseTransients(TransientDrawingMode.DirectTopmost, 128, New IntegerCollection)
    End Sub

    ''' <summary>Draws the entity as temporary graphics in the colour (ACI).</summary>
    Private Sub DrawEntity(ByVal EntObj As Entity, ByVal ClrIdx As Integer)
        EntObj.ColorIndex = ClrIdx
        TransientManager.CurrentTransientManager.AddTransient(EntObj, TransientDrawingMode.DirectTopmost, 128, New IntegerCollection)
    End Sub

    ''' <summary>A polyline through the points, as temporary graphics.</summary>
    Private Function PolylineOf(ByVal PntLst As IEnumerable(Of Point3d), ByVal IsClo As Boolean) As Polyline
        Dim RetPly As New Polyline
        For Each PntVal As Point3d In PntLst
            RetPly.AddVertexAt(RetPly.NumberOfVertices, New Point2d(PntVal.X, PntVal.Y), 0, 0, 0)
        Next
        RetPly.Closed = IsClo
        Return RetPly
    End Function

    ''' <summary>Temporary lines through the points.</summary>
    <Extension()>
    Public Sub DrawLines(ByVal EdtObj As Editor, ByVal PntLst As List(Of Point3d), ByVal ClrIdx As Integer)
        DrawEntity(PolylineOf(PntLst, False), ClrIdx)
    End Sub

    ''' <summary>Temporary text at the point (height in drawing units, angle in degrees).</summary>
    <Extension()>
    Public Sub DrawText(ByVal EdtObj As Editor, ByVal InsPnt As Point3d, ByVal TxtStr As String, ByVal TxtHgt As Double, ByVal TxtAng As Double, ByVal ClrIdx As Integer)
        DrawEntity(New DBText With {.Position = InsPnt, .TextString = TxtStr, .Height = TxtHgt, .Rotation = TxtAng * Math.PI / 180}, ClrIdx)
    End Sub

    ''' <summary>A temporary dot (a small circle of a fifth of the text size) at the point.</summary>
    <Extension()>
    Public Sub DrawDot(ByVal EdtObj As Editor, ByVal CenPnt As Point3d, ByVal ClrIdx As Integer)
        DrawEntity(New Circle(CenPnt, Vector3d.ZAxis, TextSize(EdtObj) / 5), ClrIdx)
    End Sub

    ''' <summary>A temporary triangle of the text size around the point.</summary>
    <Extension()>
    Public Sub DrawTriangle(ByVal EdtObj As Editor, ByVal CenPnt As Point3d, ByVal ClrIdx As Integer)
        Dim SizVal As Double = TextSize(EdtObj)
        DrawEntity(PolylineOf({0, 120, 240}.Select(Function(A) New Point3d(CenPnt.X + SizVal * Math.Sin(A * Math.PI / 180), CenPnt.Y + SizVal * Math.Cos(A * Math.PI / 180), 0)), True), ClrIdx)
    End Sub

    ''' <summary>A temporary arrow from the point towards the azimuth (degrees), its length in screen pixels.</summary>
    <Extension()>
    Public Sub DrawPointer(ByVal EdtObj As Editor, ByVal BasPnt As Point3d, ByVal DirAzi As Double, ByVal PtrSiz As Integer)
        Dim LenVal As Double = PtrSiz * PixelSize(EdtObj)
        Dim AtAzi As Func(Of Double, Double, Point3d) = Function(A, L) New Point3d(BasPnt.X + L * Math.Sin(A * Math.PI / 180), BasPnt.Y + L * Math.Cos(A * Math.PI / 180), 0)
        Dim TipPnt As Point3d = AtAzi(DirAzi, LenVal)
        DrawEntity(PolylineOf({BasPnt, TipPnt, AtAzi(DirAzi - 10, LenVal * 0.7), TipPnt, AtAzi(DirAzi + 10, LenVal * 0.7)}, False), 1)
    End Sub
End Module
