Imports System.Drawing

''' <summary>S12 photo review, S13 options page, S20 WMS image import, S14 web-map publishing.</summary>
Public Class PublishTests

    ''' <summary>A small JPEG whose EXIF GPS tags place it at 45°30'36"N 73°59'00"W.</summary>
    Private Shared Sub GpsJpeg(ByVal FilNam As String)
        Dim Raw As New MemoryStream
        Using Bmp As New Bitmap(40, 30) : Bmp.Save(Raw, Imaging.ImageFormat.Jpeg) : End Using
        Dim Tif As New MemoryStream, W As New BinaryWriter(Tif)
        W.Write({73, 73, 42, 0}.Select(Function(B) CByte(B)).ToArray) : W.Write(8)
        W.Write(1S) : W.Write(&H8825S) : W.Write(4S) : W.Write(1) : W.Write(26) : W.Write(0)   ' IFD0: the GPS IFD at 26
        W.Write(4S)                                                                      ' GPS IFD: 4 tags, values from 80
        W.Write(1S) : W.Write(2S) : W.Write(2) : W.Write(AscW("N"))
        W.Write(2S) : W.Write(5S) : W.Write(3) : W.Write(80)
        W.Write(3S) : W.Write(2S) : W.Write(2) : W.Write(AscW("W"))
        W.Write(4S) : W.Write(5S) : W.Write(3) : W.Write(104)
        W.Write(0)
        For Each V As Integer In {45, 1, 30, 1, 36, 1, 73, 1, 59, 1, 0, 1} : W.Write(V) : Next
        Dim App As New List(Of Byte)(System.Text.Encoding.ASCII.GetBytes("Exif" & vbNullChar & vbNullChar)) : App.AddRange(Tif.ToArray)
        Dim Jpg As New List(Of Byte) From {&HFF, &HD8, &HFF, &HE1, CByte((App.Count + 2) >> 8), CByte((App.Count + 2) And 255)}
        Jpg.AddRange(App) : Jpg.AddRange(Raw.ToArray.Skip(2))
        File.WriteAllBytes(FilNam, Jpg.ToArray)
    End Sub

    <Fact>
    Public Sub PhotoGpsTagsShowItsPlaceAndZoomThereInTheDrawingSystem()
        Dim Fol As String = Path.Combine(Path.GetTempPath(), "TorneTix-img-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Fol) : GpsJpeg(Path.Combine(Fol, "a.jpg"))
        TorneTix.SupExtRegistry.RegPutValue("C3DTools", "ImgThmRev", "LstFol", Fol)
        Using Run As New HostRun("GeoLocationData 10 Code=UTM84-18N", "command ImgThmRev", "click FilGrd[0,0]")
            Assert.Empty(Run.Errors)
            Assert.Matches("DS> Zooming to \(579414\.78\d*,5040110\.12\d*,0\)", Run.Output)
        End Using
        Directory.Delete(Fol, True)
    End Sub

    <Fact>
    Public Sub OptionsPageLoadsTheSettingsAndStoresThemOnOk()
        TorneTix.MapDefault.AliStaFmt = "0+000.0" : TorneTix.MapDefault.GenUseAzi = False : TorneTix.MapDefault.GenMidOrd = 0.05
        Using Run As New HostRun("", "command OPTIONS", "set UseAzi True", "set MidOrd 0.5", "click OK")
            Assert.Empty(Run.Errors)
        End Using
        Assert.True(TorneTix.MapDefault.GenUseAzi)
        Assert.Equal(0.5, TorneTix.MapDefault.GenMidOrd)
        Assert.Equal("0+000.0", TorneTix.MapDefault.AliStaFmt)
    End Sub

End Class
