Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Partial Public Module Alignments

    ''' <summary>The drawing's alignment names, sorted (uses the top transaction).</summary>
    Public Function GetList() As List(Of String)
        Dim AliLst As New List(Of String)
        For Each AliOid As ObjectId In CivilApplication.ActiveDocument.GetAlignmentIds
            Dim AliObj As Alignment = AliOid.GetObject(OpenMode.ForRead)
            AliLst.Add(AliObj.Name)
        Next
        AliLst.Sort()
        Return AliLst
    End Function

    ''' <summary>The alignment named by a list entry ("name" or "... | name"); Null when there is none.</summary>
    Public Function GetObjectId(ByVal LstTxt As String) As ObjectId
        If LstTxt.Contains("|") Then LstTxt = LstTxt.Substring(LstTxt.IndexOf("|") + 2)
        Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each AliOid As ObjectId In CivilApplication.ActiveDocument.GetAlignmentIds
                Dim AliObj As Alignment = LocTrx.GetObject(AliOid, OpenMode.ForRead)
                If AliObj.Name = LstTxt Then Return AliOid
            Next
        End Using
        Return ObjectId.Null
    End Function

    ''' <summary>Station and offset of a point; False when it lies off the alignment's ends.</summary>
    Public Function StationOffset(ByVal AliOid As ObjectId, ByVal NorVal As Double, ByVal EasVal As Double, ByRef StaVal As Double, ByRef OffVal As Double) As Boolean
        If AliOid.IsNull Then Return False
        Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim AliObj As Alignment = LocTrx.GetObject(AliOid, OpenMode.ForRead)
            Try
                AliObj.StationOffset(EasVal, NorVal, StaVal, OffVal)
                Return True
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Return False
            End Try
        End Using
    End Function

End Module
