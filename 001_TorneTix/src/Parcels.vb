Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

''' <summary>The civil parcels of the drawing's sites, by name.</summary>
Public Module Parcels

    ''' <summary>A parcel's outline (a new polyline), name, description and site name.</summary>
    Public Structure ParcelInfo
        Public PlnObj As Polyline
        Public ParNam As String
        Public DesVal As String
        Public SitNam As String
    End Structure

    ''' <summary>The parcel names of every site, sorted (uses the top transaction).</summary>
    Public Function List() As List(Of String)
        Dim ParLst As New List(Of String)
        For Each ParObj As Parcel In AllParcels(OpenMode.ForRead)
            ParLst.Add(ParObj.Name)
        Next
        ParLst.Sort()
        Return ParLst
    End Function

    ''' <summary>The first parcel of that name, opened for write when asked (empty info when there is none).</summary>
    Public Function GetData(ByVal ParNam As String, ByVal OpnWri As Boolean) As ParcelInfo
        Dim ParInf As New ParcelInfo With {.ParNam = "", .DesVal = "", .SitNam = ""}
        For Each ParObj As Parcel In AllParcels(IIf(OpnWri, OpenMode.ForWrite, OpenMode.ForRead))
            If ParObj.Name <> ParNam Then Continue For
            ParInf.PlnObj = ParObj.BaseCurve
            ParInf.ParNam = ParObj.Name
            ParInf.DesVal = ParObj.Description
            Dim SitObj As Site = ParObj.SiteId.GetObject(OpenMode.ForRead)
            ParInf.SitNam = SitObj.Name
            Exit For
        Next
        Return ParInf
    End Function

    Private Iterator Function AllParcels(ByVal OpnMod As OpenMode) As IEnumerable(Of Parcel)
        Dim TopTrx As Transaction = ActDbs.TransactionManager.TopTransaction
        For Each SitOid As ObjectId In CivilApplication.ActiveDocument.GetSiteIds
            Dim SitObj As Site = TopTrx.GetObject(SitOid, OpenMode.ForRead)
            For Each ParOid As ObjectId In SitObj.GetParcelIds
                Yield TopTrx.GetObject(ParOid, OpnMod)
            Next
        Next
    End Function

End Module
