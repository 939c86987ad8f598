Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Module SupExtDatabase
    ''' <summary>
    ''' The image definition of the file (named after the file) in the drawing's image dictionary, made when it is not
    ''' there. Needs an open transaction.
    ''' </summary>
    Public Function ImageLoad(ByVal DwgDbs As Database, ByVal ImgFil As String) As RasterImageDef
        Dim DicOid As ObjectId = RasterImageDef.GetImageDictionary(DwgDbs)
        If DicOid.IsNull Then DicOid = RasterImageDef.CreateImageDictionary(DwgDbs)
        Dim ImgDic As DBDictionary = DicOid.GetObject(OpenMode.ForWrite)
        Dim DefNam As String = IO.Path.GetFileNameWithoutExtension(ImgFil)
        If ImgDic.Contains(DefNam) Then Return ImgDic.GetAt(DefNam).GetObject(OpenMode.ForWrite)
        Dim ImgDef As New RasterImageDef With {.SourceFileName = ImgFil}
        ImgDic.SetAt(DefNam, ImgDef)
        DwgDbs.TransactionManager.TopTransaction.AddNewlyCreatedDBObject(ImgDef, True)
        Return ImgDef
    End Function
End Module
