' Runs without a window, as a tray icon. The first command-line argument names a zip file. A
' background worker reads a header and a binary point file from a matching temporary folder,
' triangulates the points, and writes a triangle index file. It then fills in the header's
' triangle count and rebuilds the zip from that folder. The triangulation is either handed to
' FastMesh or done in place by incremental circumcircle insertion using CircumCircle, with
' progress shown in the icon's tooltip text. When the worker ends, the completed handler shows a
' success or failure balloon, then a timer hides the icon and ends the message loop through the
' Exit handler.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms

Public Class TinPostProc
    Inherits System.ComponentModel.Component

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        ' Chains to the parameterless constructor so the designer setup runs before the component
        ' joins the container, which then disposes it along with its other members.
        MyClass.New()
        Container.Add(Me)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TinPostProc))
        Me.AppIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ConMnu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SysEnd = New System.Windows.Forms.ToolStripMenuItem()
        Me.BakWrk = New System.ComponentModel.BackgroundWorker()
        Me.ConMnu.SuspendLayout()
        '
        'AppIcon
        '
        Me.AppIcon.ContextMenuStrip = Me.ConMnu
        Me.AppIcon.Icon = CType(resources.GetObject("AppIcon.Icon"), System.Drawing.Icon)
        Me.AppIcon.Text = "MassPoints Post Processor"
        Me.AppIcon.Visible = True
        '
        'ConMnu
        '
        Me.ConMnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SysEnd})
        Me.ConMnu.Name = "ContextMenuStrip1"
        Me.ConMnu.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ConMnu.Size = New System.Drawing.Size(138, 48)
        '
        'SysEnd
        '
        Me.SysEnd.Name = "SysEnd"
        Me.SysEnd.Size = New System.Drawing.Size(137, 22)
        Me.SysEnd.Text = "Exit"
        '
        'BakWrk
        '
        Me.BakWrk.WorkerReportsProgress = True
        Me.BakWrk.WorkerSupportsCancellation = True
        Me.ConMnu.ResumeLayout(False)

    End Sub
    Friend WithEvents ConMnu As ContextMenuStrip
    Friend WithEvents SysEnd As ToolStripMenuItem
    Public WithEvents BakWrk As System.ComponentModel.BackgroundWorker
    Friend WithEvents AppIcon As NotifyIcon

    ''' <summary>
    ''' Shared copy of the tray icon, assigned at the start of DoWork.
    ''' </summary>
    Public Shared NotIco As NotifyIcon

    ''' <summary>
    ''' Target zip path and the names and file paths derived from it, filled in by DoWork and read
    ''' again by the completed handler for its success test.
    ''' </summary>
    Private TarZip As String = ""
    Private BasNam As String = ""
    Private SrcFol As String = ""
    Private PntFil As String = ""
    Private HdrFil As String = ""
    Private TriFil As String = ""
    ''' <summary>
    ''' Captured when Main constructs the component, so the reported duration includes startup.
    ''' </summary>
    Private BegTim As Date = Now

    <STAThread()> _
    Public Shared Sub Main()
        ' With no argument the process ends at once; otherwise Application.Run with no form keeps
        ' a message loop alive for the worker's completion event and the tray menu until
        ' Application.Exit is called.
        If My.Application.CommandLineArgs.Count = 0 Then
            End
        Else
            Dim Slf As New TinPostProc
            Slf.BakWrk.RunWorkerAsync()
            Application.Run()
        End If
    End Sub

    Private Sub BakWrk_DoWork(sender As Object, e As DoWorkEventArgs) Handles BakWrk.DoWork
        ' Example: an argument of C:\work\site.zip gives BasNam "site", a folder MPZ-site under
        ' the temp path (which ends in a separator), and the files site.mpc, site.mpi and site.mpt
        ' inside it.
        TarZip = My.Application.CommandLineArgs.Item(0)
        BasNam = Path.GetFileNameWithoutExtension(TarZip)
        SrcFol = Path.GetTempPath & "MPZ-" & BasNam
        PntFil = SrcFol & "\" & BasNam & ".mpc"
        HdrFil = SrcFol & "\" & BasNam & ".mpi"
        TriFil = SrcFol & "\" & BasNam & ".mpt"
        ' Removing any earlier triangle file first means the completed handler's File.Exists test
        ' reflects only this run.
        File.Delete(TriFil)
        NotIco = AppIcon
        AppIcon.Text = "Preparing Initial Data"
        DoEvents()

        ' A missing point or header file ends the work with no error, yet the completed handler
        ' still reports failure because the triangle file is gone.
        If Not File.Exists(PntFil) OrElse Not File.Exists(HdrFil) Then
            Exit Sub
        End If

        ' These defaults hold when the header lacks a key, so a header without TINDIV or TINMTH
        ' uses a 256-cell grid and the DNC method.
        Dim BasX As Double = 0
        Dim BasY As Double = 0
        Dim MaxX As Double = 0
        Dim MaxY As Double = 0
        Dim NumPts As Integer = 0
        Dim TinDiv As Double = 256
        Dim TinMth As String = "DNC"
        Dim BndAct As Boolean = False
        Dim BndCnt As Integer = 0
        Dim Points As New List(Of Point2d)
        Using Szr As New StreamReader(HdrFil, Encoding.Default)
            Dim HdrId As String = Szr.ReadLine
            ' Only a header whose first line matches exactly is parsed. Each later line is matched
            ' by key prefix, its value is everything after the first equals sign converted with
            ' the current culture, and unknown lines are skipped.
            If HdrId.Equals("MassPoints Information Header") Then
                While Szr.Peek >= 0
                    Dim Line As String = Szr.ReadLine
                    If Line.StartsWith("EASMIN") Then
                        BasX = CDbl(Line.Substring(Line.IndexOf("=") + 1))
                    ElseIf Line.StartsWith("NORMIN") Then
                        BasY = CDbl(Line.Substring(Line.IndexOf("=") + 1))
                    ElseIf Line.StartsWith("EASMAX") Then
                        MaxX = CDbl(Line.Substring(Line.IndexOf("=") + 1))
                    ElseIf Line.StartsWith("NORMAX") Then
                        MaxY = CDbl(Line.Substring(Line.IndexOf("=") + 1))
                    ElseIf Line.StartsWith("NUMPTS") Then
                        NumPts = CInt(Line.Substring(Line.IndexOf("=") + 1))
                    ElseIf Line.StartsWith("TINDIV") Then
                        TinDiv = CDbl(Line.Substring(Line.IndexOf("=") + 1))
                    ElseIf Line.StartsWith("TINMTH") Then
                        TinMth = Line.Substring(Line.IndexOf("=") + 1)
                    ElseIf Line.StartsWith("BNDACT") Then
                        BndAct = CBool(Line.Substring(Line.IndexOf("=") + 1))
                    ElseIf Line.StartsWith("BNDCNT") Then
                        BndCnt = CInt(Line.Substring(Line.IndexOf("=") + 1))
                    End If
                End While
            End If
            Szr.Close()
        End Using

        Dim Triangles As New List(Of TinTriangle)
        ' Pre-sized to the point count; the DNC branch replaces it with the mesh's own dictionary.
        Dim Vertices As New Dictionary(Of Integer, Point2d)(NumPts)
        Dim TrnPrg As Integer
        Dim TrnOld As Integer
        ' Any other method leaves both collections empty, so no triangle file is written and the
        ' run is reported as failed.
        Select Case TinMth
            Case "DNC"
                Using MshDnc As New FastMesh(NumPts)
                    AppIcon.Text = "Loading Point Coordinates"
                    DoEvents()
                    ' Each point record is three doubles, the third skipped. Subtracting the
                    ' header minimum moves coordinates near zero before narrowing to Single, which
                    ' keeps more precision than narrowing the raw values.
                    Using BinPts As New BinaryReader(File.Open(PntFil, FileMode.Open, FileAccess.Read))
                        For Cnt As Integer = 0 To NumPts - 1
                            Dim Pt1X As Double = BinPts.ReadDouble
                            Dim Pt1Y As Double = BinPts.ReadDouble
                            BinPts.ReadDouble()
                            MshDnc.AddPoint(Cnt, CSng(Pt1X - BasX), CSng(Pt1Y - BasY))
                        Next
                        BinPts.Close()
                    End Using
                    AppIcon.Text = "Triangulating Coordinates"
                    DoEvents()
                    MshDnc.Triangulate()
                    AppIcon.Text = "Collecting Triangles/Vertices"
                    DoEvents()
                    ' Both results are taken from the mesh before it is disposed at End Using.
                    Triangles = MshDnc.Triangles()
                    Vertices = MshDnc.Vertices()
                End Using

            Case "STD"
                Dim PtsCnt As Integer = 0
                Dim P1, P2, P3, P4 As New Point2d
                Dim DifX As Single = CSng(MaxX - BasX)
                Dim DifY As Single = CSng(MaxY - BasY)
                ' VB array bounds are upper indices, so each triangle array holds NumPts*4+1
                ' slots: three vertex ids plus the circumcentre and squared circumradius. The two
                ' edge arrays hold NumPts*5+1 directed edges.
                Dim SupId1(NumPts * 4) As Integer
                Dim SupId2(NumPts * 4) As Integer
                Dim SupId3(NumPts * 4) As Integer
                Dim SupCtX(NumPts * 4) As Single
                Dim SupCtY(NumPts * 4) As Single
                Dim SupRds(NumPts * 4) As Single
                Dim BadIdx(NumPts * 5) As Integer
                Dim BadId2(NumPts * 5) As Integer
                Dim SupIdx As Integer
                Dim TriCnt As Integer
                Dim FndCnt As Integer
                Dim CurX As Single
                Dim CurY As Single
                Dim DltX As Single
                Dim DltY As Single

                Dim CtrPnt As New Point2d(CSng(DifX * 0.5), CSng(DifY * 0.5))
                AppIcon.Text = "Loading Point Coordinates"
                DoEvents()
                Using BinPts As New BinaryReader(File.Open(PntFil, FileMode.Open, FileAccess.Read))
                    ' After the loop PtsCnt equals NumPts (also when NumPts is 0), so the three
                    ' super-triangle corners get ids NumPts to NumPts+2.
                    For PtsCnt = 0 To NumPts - 1
                        P1.X = CSng(BinPts.ReadDouble - BasX)
                        P1.Y = CSng(BinPts.ReadDouble - BasY)
                        BinPts.ReadDouble()
                        Vertices.Add(PtsCnt, P1)
                    Next
                    BinPts.Close()
                End Using

                ' The super-triangle is scaled from the extent so it encloses every point.
                ' Example: DifX 100 and DifY 50 give centre (50, 25) and corners (-13550, -7575),
                ' (13650, -7575) and (50, 15125).
                P2 = New Point2d(CtrPnt.X - 90 * (DifX + DifY) - 100, CtrPnt.Y - 50 * (DifX + DifY) - 100)
                Vertices.Add(PtsCnt, P2)
                SupId1(0) = NumPts
                P3 = New Point2d(CtrPnt.X + 90 * (DifX + DifY) + 100, CtrPnt.Y - 50 * (DifX + DifY) - 100)
                Vertices.Add(PtsCnt + 1, P3)
                SupId2(0) = NumPts + 1
                P4 = New Point2d(CtrPnt.X, CtrPnt.Y + 100 * (DifX + DifY + 1))
                Vertices.Add(PtsCnt + 2, P4)
                SupId3(0) = NumPts + 2
                ' TriCnt starts at 1 with the super-triangle in slot 0, and CircumCircle fills
                ' that slot's centre and squared radius through its ByRef array elements.
                TriCnt = 1
                CircumCircle(P2, P3, P4, SupCtX(0), SupCtY(0), SupRds(0))

                AppIcon.Text = "Triangulating 0% Complete"
                ' Points are inserted in file order. Each point removes every triangle whose
                ' circumcircle strictly contains it, then the hole is refilled with triangles
                ' joining its boundary edges to the point.
                For InsIdx As Integer = 0 To NumPts - 1
                    SupIdx = 0
                    FndCnt = 0
                    CurX = Vertices(InsIdx).X
                    CurY = Vertices(InsIdx).Y
                    While (SupIdx < TriCnt)
                        DltX = SupCtX(SupIdx) - CurX
                        DltY = SupCtY(SupIdx) - CurY
                        ' Squared distance is compared with the squared radius from CircumCircle,
                        ' so no square root is needed.
                        If (DltX * DltX + DltY * DltY < SupRds(SupIdx)) Then
                            ' Each removed triangle contributes its three edges in winding order
                            ' 1-2, 2-3, 3-1.
                            BadIdx(FndCnt) = SupId1(SupIdx)
                            BadId2(FndCnt) = SupId2(SupIdx)
                            FndCnt += 1
                            BadIdx(FndCnt) = SupId2(SupIdx)
                            BadId2(FndCnt) = SupId3(SupIdx)
                            FndCnt += 1
                            BadIdx(FndCnt) = SupId3(SupIdx)
                            BadId2(FndCnt) = SupId1(SupIdx)
                            FndCnt += 1
                            ' The removed slot is filled from the last triangle, and SupIdx steps
                            ' back so that moved triangle is tested too.
                            TriCnt -= 1
                            SupId1(SupIdx) = SupId1(TriCnt)
                            SupId2(SupIdx) = SupId2(TriCnt)
                            SupId3(SupIdx) = SupId3(TriCnt)
                            SupCtX(SupIdx) = SupCtX(TriCnt)
                            SupCtY(SupIdx) = SupCtY(TriCnt)
                            SupRds(SupIdx) = SupRds(TriCnt)
                            SupIdx -= 1
                        End If
                        SupIdx += 1
                    End While

                    ' Tag all multiply occurring edges
                    For M1 As Integer = 0 To FndCnt - 2
                        For M2 As Integer = M1 + 1 To FndCnt - 1
                            ' An edge shared by two removed triangles shows up once in each
                            ' direction; both copies are marked -1 so only the hole's outer
                            ' boundary remains.
                            If (BadIdx(M1) = BadId2(M2)) AndAlso (BadId2(M1) = BadIdx(M2)) Then
                                BadIdx(M1) = -1
                                BadId2(M1) = -1
                                BadIdx(M2) = -1
                                BadId2(M2) = -1
                            End If
                        Next
                    Next

                    ' Create new triangles
                    For NewIdx As Integer = 0 To FndCnt - 1
                        ' Each remaining edge plus the inserted point forms a new triangle, whose
                        ' circumcircle is computed now for later insertions.
                        If (BadIdx(NewIdx) >= 0) AndAlso (BadId2(NewIdx) >= 0) Then
                            SupId1(TriCnt) = BadIdx(NewIdx)
                            SupId2(TriCnt) = BadId2(NewIdx)
                            SupId3(TriCnt) = InsIdx
                            P2 = Vertices(SupId1(TriCnt))
                            P3 = Vertices(SupId2(TriCnt))
                            P4 = Vertices(SupId3(TriCnt))
                            CircumCircle(P2, P3, P4, SupCtX(TriCnt), SupCtY(TriCnt), SupRds(TriCnt))
                            TriCnt += 1
                        End If
                    Next
                    ' Floating division then rounding: InsIdx 499 of 1000 gives 49.9, shown as 50.
                    ' The text is set only when the percentage changes.
                    TrnPrg = CInt(InsIdx / NumPts * 100)
                    If TrnPrg <> TrnOld Then
                        AppIcon.Text = "Triangulating " & CStr(TrnPrg) & "% Complete"
                        TrnOld = TrnPrg
                    End If
                Next

                ' Done inserting points, now take out triangles that link the boundaries.
                Dim BndIdx As Integer = 0
                ' Triangles using any super-triangle corner (id NumPts or above) are dropped with
                ' the same swap-and-recheck step used during insertion.
                While BndIdx < TriCnt
                    If (SupId1(BndIdx) >= NumPts) OrElse (SupId2(BndIdx) >= NumPts) OrElse (SupId3(BndIdx) >= NumPts) Then
                        TriCnt -= 1
                        SupId1(BndIdx) = SupId1(TriCnt)
                        SupId2(BndIdx) = SupId2(TriCnt)
                        SupId3(BndIdx) = SupId3(TriCnt)
                        SupCtX(BndIdx) = SupCtX(TriCnt)
                        SupCtY(BndIdx) = SupCtY(TriCnt)
                        SupRds(BndIdx) = SupRds(TriCnt)
                        BndIdx -= 1
                    End If
                    BndIdx += 1
                End While

                ' TinTriangle is a structure, so each Add stores its own copy of TmpTri's current
                ' values.
                Dim TmpTri As New TinTriangle
                AppIcon.Text = "Collecting Triangles/Vertices"
                DoEvents()
                Triangles = New List(Of TinTriangle)(TriCnt)
                For ItmCnt As Integer = 0 To TriCnt - 1
                    TmpTri.Id1 = CUInt(SupId1(ItmCnt))
                    TmpTri.Id2 = CUInt(SupId2(ItmCnt))
                    TmpTri.Id3 = CUInt(SupId3(ItmCnt))
                    Triangles.Add(TmpTri)
                Next
        End Select

        ' Now write the triangle index to the MassPoints Triangles File
        Dim TriCou As UInteger = CUInt(Triangles.Count)
        ' An empty triangulation writes no file, which both the zip step and the completed handler
        ' treat as failure.
        If TriCou > 0 Then
            TrnPrg = 0
            TrnOld = 0
            Dim TriDex As Integer = 0
            Dim TmpMaxX As Short, TmpMinX As Short
            Dim TmpMaxY As Short, TmpMinY As Short
            Dim MaxBoxX As Double, MinBoxX As Double
            Dim MaxBoxY As Double, MinBoxY As Double

            AppIcon.Text = "Writing Index 0% Complete"
            Dim RngX As Double = MaxX - BasX
            Dim RngY As Double = MaxY - BasY
            ' The local extent is split into TinDiv cells per axis, and each triangle record gets
            ' the grid cells of its bounding box.
            Dim BoxStpY As Double = RngY / TinDiv
            Dim BoxStpX As Double = RngX / TinDiv

            Using BinTri As New BinaryWriter(File.Open(TriFil, FileMode.Create))
                For Each MyTri As TinTriangle In Triangles
                    Dim Pnt1X As Double = Vertices(CInt(MyTri.Id1)).X
                    Dim Pnt1Y As Double = Vertices(CInt(MyTri.Id1)).Y
                    Dim Pnt2X As Double = Vertices(CInt(MyTri.Id2)).X
                    Dim Pnt2Y As Double = Vertices(CInt(MyTri.Id2)).Y
                    Dim Pnt3X As Double = Vertices(CInt(MyTri.Id3)).X
                    Dim Pnt3Y As Double = Vertices(CInt(MyTri.Id3)).Y

                    MinBoxX = SingleMin(CSng(Pnt1X), CSng(Pnt2X), CSng(Pnt3X))
                    MinBoxY = SingleMin(CSng(Pnt1Y), CSng(Pnt2Y), CSng(Pnt3Y))
                    MaxBoxX = SingleMax(CSng(Pnt1X), CSng(Pnt2X), CSng(Pnt3X))
                    MaxBoxY = SingleMax(CSng(Pnt1Y), CSng(Pnt2Y), CSng(Pnt3Y))

                    ' CShort rounds to nearest. Example: range 1000 with TinDiv 256 gives a step
                    ' of 3.90625, so X values 10 to 20 map to 2.56 and 5.12, stored as cells 3 and
                    ' 5.
                    TmpMinY = CShort(MinBoxY / BoxStpY)
                    TmpMinX = CShort(MinBoxX / BoxStpX)
                    TmpMaxY = CShort(MaxBoxY / BoxStpY)
                    TmpMaxX = CShort(MaxBoxX / BoxStpX)

                    ' Each record is 16 bytes: four cell bytes in the order min Y, min X, max Y,
                    ' max X, capped at 255 because the top edge maps to TinDiv (256 by default),
                    ' then three 4-byte vertex ids.
                    BinTri.Write(CByte(Math.Min(255, CInt(TmpMinY))))
                    BinTri.Write(CByte(Math.Min(255, CInt(TmpMinX))))
                    BinTri.Write(CByte(Math.Min(255, CInt(TmpMaxY))))
                    BinTri.Write(CByte(Math.Min(255, CInt(TmpMaxX))))
                    BinTri.Write(MyTri.Id1)
                    BinTri.Write(MyTri.Id2)
                    BinTri.Write(MyTri.Id3)

                    ' Same change-only progress update as during triangulation, counted over
                    ' triangles written.
                    TrnPrg = CInt(TriDex / TriCou * 100)
                    If TrnPrg <> TrnOld Then
                        AppIcon.Text = "Writing Index " & CStr(TrnPrg) & "% Complete"
                        TrnOld = TrnPrg
                    End If
                    TriDex += 1
                Next
                BinTri.Close()
            End Using
        End If

        Dim SzrTxt As String = File.ReadAllText(HdrFil)
        ' The placeholder is replaced with the count only if present, so a header without it is
        ' left as it is.
        If SzrTxt.Contains("NUMTRI=???") Then
            SzrTxt = SzrTxt.Replace("NUMTRI=???", "NUMTRI=" & CStr(TriCou))
            File.WriteAllText(HdrFil, SzrTxt)
        End If

        ' The target zip is deleted and rebuilt from the folder's files, which sit at the archive
        ' root because the base directory is excluded.
        If File.Exists(PntFil) AndAlso File.Exists(HdrFil) AndAlso File.Exists(TriFil) Then
            File.Delete(TarZip)
            ZipFile.CreateFromDirectory(SrcFol, TarZip, CompressionLevel.Optimal, False)
        End If

        AppIcon.Text = ""
        ' Clearing and collecting releases the large collections before the process waits out its
        ' completion balloon.
        Triangles.Clear()
        Vertices.Clear()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork ends, including after an exception. Success needs no
    ''' error from DoWork and the triangle file to exist.
    ''' </summary>
    Private Sub BakWrk_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BakWrk.RunWorkerCompleted
        Dim Complete As String
        Dim CmpTim As TimeSpan = Now.Subtract(BegTim)
        ' %h, %m and %s take the hour, minute and second components, so 1 h 2 min 3 s reads "1
        ' hours, 2 minutes, 3 seconds"; days are not included.
        Complete = String.Format("{0:%h} hours, {0:%m} minutes, {0:%s} seconds", CmpTim)
        If e.Error Is Nothing AndAlso File.Exists(TriFil) Then
            AppIcon.Icon = SystemIcons.Information
            AppIcon.BalloonTipTitle = My.Application.Info.AssemblyName
            AppIcon.BalloonTipText = "Completed Successfully " & Environment.NewLine & Complete
            AppIcon.BalloonTipIcon = ToolTipIcon.Info
            AppIcon.ShowBalloonTip(2000)
        Else
            AppIcon.Icon = SystemIcons.Warning
            AppIcon.BalloonTipTitle = My.Application.Info.AssemblyName
            AppIcon.BalloonTipText = "Failed To Complete !!!"
            AppIcon.BalloonTipIcon = ToolTipIcon.Error
            AppIcon.ShowBalloonTip(2000)
        End If
        ' Hiding the icon closes its balloon, so the icon and the process stay for the five seconds
        ' that the system shows a notification by default, then end as the Exit item does.
        Dim EndTmr As New Timer With {.Interval = 5000}
        ' SysEnd_Click matches the Tick handler signature, so ending after the delay follows the
        ' same path as the Exit menu item.
        AddHandler EndTmr.Tick, AddressOf SysEnd_Click
        EndTmr.Start()
    End Sub

    Private Sub SysEnd_Click(sender As Object, e As EventArgs) Handles SysEnd.Click
        ' Hiding the icon first removes it from the notification area before the message loop
        ' ends.
        AppIcon.Visible = False
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Finds the circle centre where the perpendicular bisectors of P1P2 and P2P3 cross, with m1
    ''' and m2 as their slopes, and returns the squared radius in r. A horizontal edge has a
    ''' vertical bisector, so its midpoint x is the centre x. Example: (0,0), (2,0), (0,2) take the
    ''' first-edge-horizontal branch with m2 = 1, giving centre (1,1) and r = 2.
    ''' </summary>
    Private Sub CircumCircle(ByVal P1 As Point2d, ByVal P2 As Point2d, ByVal P3 As Point2d, ByRef xc As Single, ByRef yc As Single, ByRef r As Single)
        Dim m1, m2 As Single
        Dim mx1, mx2 As Single
        Dim my1, my2 As Single
        Dim Dx, Dy As Single
        Dim Dint1 As Single
        Dim Dint2 As Single

        Dint1 = Math.Abs(P1.Y - P2.Y)
        Dint2 = Math.Abs(P2.Y - P3.Y)

        ' Two horizontal edges, or equal bisector slopes, mean collinear points. Setting r to
        ' Single.MaxValue puts nearly any point inside, so such a triangle is removed at the next
        ' insertion.
        If ((Dint1 < 0.000001F) AndAlso (Dint2 < 0.000001F)) Then
            xc = P1.X
            yc = P1.Y
            r = Single.MaxValue
            Exit Sub
        ElseIf (Dint1 < 0.000001F) Then
            m2 = -((P3.X - P2.X) / (P3.Y - P2.Y))
            mx2 = CSng((P2.X + P3.X) * 0.5)
            my2 = CSng((P2.Y + P3.Y) * 0.5)
            xc = CSng((P2.X + P1.X) * 0.5)
            yc = m2 * (xc - mx2) + my2
        ElseIf (Dint2 < 0.000001F) Then
            m1 = -((P2.X - P1.X) / (P2.Y - P1.Y))
            mx1 = CSng((P1.X + P2.X) * 0.5)
            my1 = CSng((P1.Y + P2.Y) * 0.5)
            xc = CSng((P3.X + P2.X) * 0.5)
            yc = m1 * (xc - mx1) + my1
        Else
            m1 = -((P2.X - P1.X) / (P2.Y - P1.Y))
            m2 = -((P3.X - P2.X) / (P3.Y - P2.Y))
            'Check not parallel, if so just say circle is across them both...
            If (Math.Abs(m1 - m2) < 0.000001F) Then
                xc = P1.X
                yc = P1.Y
                r = Single.MaxValue
                Exit Sub
            Else
                mx1 = CSng((P1.X + P2.X) * 0.5)
                mx2 = CSng((P2.X + P3.X) * 0.5)
                my1 = CSng((P1.Y + P2.Y) * 0.5)
                my2 = CSng((P2.Y + P3.Y) * 0.5)
                xc = (m1 * mx1 - m2 * mx2 + my2 - my1) / (m1 - m2)
                yc = m1 * (xc - mx1) + my1
            End If
        End If

        Dx = P2.X - xc
        Dy = P2.Y - yc
        r = Dx * Dx + Dy * Dy
    End Sub

    ''' <summary>
    ''' Compares in Double starting from Single.MaxValue; the result is used as a Double
    ''' bounding-box edge.
    ''' </summary>
    Private Function SingleMin(ByVal V1 As Single, ByVal V2 As Single, ByVal V3 As Single)
        Dim Rslt As Double = Single.MaxValue
        Rslt = Math.Min(Rslt, V1)
        Rslt = Math.Min(Rslt, V2)
        Rslt = Math.Min(Rslt, V3)
        Return Rslt
    End Function

    ''' <summary>
    ''' Mirror of SingleMin, starting from Single.MinValue.
    ''' </summary>
    Private Function SingleMax(ByVal V1 As Single, ByVal V2 As Single, ByVal V3 As Single)
        Dim Rslt As Double = Single.MinValue
        Rslt = Math.Max(Rslt, V1)
        Rslt = Math.Max(Rslt, V2)
        Rslt = Math.Max(Rslt, V3)
        Return Rslt
    End Function

End Class
