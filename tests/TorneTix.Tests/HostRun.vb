Imports Autodesk.AutoCAD.DatabaseServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a drawing made by a test and a script through the host runner, in-process, in a new folder.
''' </summary>
Public Class HostRun
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "TorneTix-" & Guid.NewGuid.ToString("N"))
    Public Output As String
    Public Errors As List(Of String)

    ''' <summary>Drawing: lines of the stand-in's drawing text format; Script: the runner's script lines after "open".</summary>
    Public Sub New(ByVal Drawing As String, ByVal ParamArray Script As String())
        Me.New(New Dictionary(Of String, String), Drawing, Script)
    End Sub

    ''' <summary>Files: name and text of files written into the folder before the run.</summary>
    Public Sub New(ByVal Files As Dictionary(Of String, String), ByVal Drawing As String, ByVal ParamArray Script As String())
        Directory.CreateDirectory(Dir)
        For Each Fil In Files : File.WriteAllText(Path.Combine(Dir, Fil.Key), Fil.Value) : Next
        File.WriteAllText(Path.Combine(Dir, "test.dwg"), Drawing)
        Dim Writer As New StringWriter
        Dim Runner As New AcadHost.Runner(Writer)
        Runner.Load(GetType(TorneTix.AppStart).Assembly)
        Runner.Run({"open test.dwg"}.Concat(Script), Dir)
        Output = Writer.ToString : Errors = Runner.Errors
    End Sub

    ''' <summary>The active drawing as the runner's "save" writes it.</summary>
    Public Function Drawing() As String
        Return DrawingFile.Text(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database)
    End Function

    Public Function FilePath(ByVal Name As String) As String
        Return Path.Combine(Dir, Name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
    End Sub
End Class
