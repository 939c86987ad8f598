Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.DatabaseServices

''' <summary>Alignment picking and station/offset positions.</summary>
Public Module Alignments

    ''' <summary>A picked alignment and its station range.</summary>
    Public Structure AlignInfo
        Public HorOid As ObjectId
        Public BegSta As Double
        Public EndSta As Double
    End Structure

    ''' <summary>Prompts for an alignment (HorOid stays Null when none is picked).</summary>
    Public Function SelectAlignment() As AlignInfo
        Dim AlnInf As New AlignInfo
        Dim EntOpt As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        EntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        EntOpt.AddAllowedClass(GetType(Alignment), True)
        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
        If EntRes.Status = PromptStatus.OK Then
            Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim AlnObj As Alignment = LocTrx.GetObject(EntRes.ObjectId, OpenMode.ForRead)
                AlnInf.HorOid = EntRes.ObjectId
                AlnInf.BegSta = AlnObj.StartingStation
                AlnInf.EndSta = AlnObj.EndingStation
                LocTrx.Commit()
            End Using
        End If
        Return AlnInf
    End Function

    ''' <summary>Northing and easting at a station and offset; False when the station is off the alignment.</summary>
    Public Function PointLocation(AlnOid As ObjectId, StaVal As Double, OfsVal As Double, ByRef NorVal As Double, ByRef EasVal As Double) As Boolean
        Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim AlnObj As Alignment = LocTrx.GetObject(AlnOid, OpenMode.ForRead)
            Try
                AlnObj.PointLocation(StaVal, OfsVal, EasVal, NorVal)
                Return True
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Return False
            Finally
                LocTrx.Commit()
            End Try
        End Using
    End Function

End Module
