Imports System.IO
Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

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
End Module
