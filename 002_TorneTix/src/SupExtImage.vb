Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.IO
Imports System.Net

''' <summary>
''' To load, manage and save images
''' </summary>
Public Module SupExtImage

    Public Structure ImageInfo
        Dim AltVal As Double
        Dim LatVal As Double
        Dim LngVal As Double
        Dim PixWid As Integer
        Dim PixHgt As Integer
        Dim CamOri As Integer
        Dim VueDir As Double
        Dim VueDis As Double
    End Structure

    ''' <summary>
    ''' Loads a byte buffer and extracts the Bitmap.
    ''' </summary>
    ''' <param name="ImgFil">The path of the file</param>
    ''' <returns>The new Bitmap Object (null if the file cannot be read as a Bitmap)</returns>
    Public Function LoadByStream(ByVal ImgFil As String) As Bitmap
        Dim RetVal As Bitmap = Nothing

        ' The whole file is read and closed before decoding, so the returned Bitmap holds no
        ' handle on the file.
        Dim FilBuf() As Byte = IO.File.ReadAllBytes(ImgFil)

        Using memStm As New System.IO.MemoryStream(FilBuf)
            Using TmpImg As System.Drawing.Image = System.Drawing.Image.FromStream(memStm)
                RetVal = New Bitmap(TmpImg)
            End Using
        End Using

        Return RetVal
    End Function

    ''' <summary>
    ''' Save the Bitmap with a specific format
    ''' </summary>
    ''' <param name="SrcBmp">The Bitmap that you want to save.</param>
    ''' <param name="ImgFil">The path of the name and file-type (only BMP,GIF,JPG,PNG,TIF)</param>
    ''' <param name="JpgQty">If it is JPG the quality of single pixel (range 0 to 255), default 100</param>
    Public Sub SaveAs(ByVal SrcBmp As Bitmap, ByVal ImgFil As String, Optional ByVal JpgQty As Byte = 100)
        ' The extension match ignores case. Any other extension, ".JPEG" and ".TIFF" included,
        ' writes nothing and raises no error.
        Select Case IO.Path.GetExtension(ImgFil).ToUpper
            Case ".BMP"
                SrcBmp.Save(ImgFil, System.Drawing.Imaging.ImageFormat.Bmp)
            Case ".GIF"
                SrcBmp.Save(ImgFil, System.Drawing.Imaging.ImageFormat.Gif)
            Case ".JPG"
                ' Declared as Int64 so that the EncoderParameter(Encoder, Long) overload is used.
                Dim LngQty As Int64 = JpgQty
                Dim QtyEnc As System.Drawing.Imaging.ImageCodecInfo = GetEncoder(System.Drawing.Imaging.ImageFormat.Jpeg)
                Dim CurJpg As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                Dim CurPrm As System.Drawing.Imaging.EncoderParameter = New System.Drawing.Imaging.EncoderParameter(CurJpg, LngQty)
                Dim PrmEnc As System.Drawing.Imaging.EncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                PrmEnc.Param(0) = CurPrm
                SrcBmp.Save(ImgFil, QtyEnc, PrmEnc)
            Case ".PNG"
                SrcBmp.Save(ImgFil, System.Drawing.Imaging.ImageFormat.Png)
            Case ".TIF"
                SrcBmp.Save(ImgFil, System.Drawing.Imaging.ImageFormat.Tiff)
        End Select
    End Sub

    ''' <summary>
    ''' Save the Bitmap with the same format of the original file
    ''' </summary>
    ''' <param name="SrcBmp">The Bitmap that you want to save.</param>
    ''' <param name="ImgFil">The path of the name and file-type</param>
    Public Sub SaveByStream(ByVal SrcBmp As Bitmap, ByVal ImgFil As String)
        ' The image is encoded in memory first, so the target file is created or overwritten only
        ' after encoding succeeds. When FormatByExt returns Nothing, Save throws before the file
        ' is touched.
        Using memStm As New System.IO.MemoryStream
            SrcBmp.Save(memStm, FormatByExt(IO.Path.GetExtension(ImgFil)))
            Using outStm As New FileStream(ImgFil, FileMode.Create, FileAccess.Write)
                memStm.WriteTo(outStm)
                outStm.Close()
            End Using
            memStm.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Convert a Bitmap Object to a Base64 String
    ''' </summary>
    ''' <param name="BmpObj">The Bitmap</param>
    ''' <returns>The Base64 String</returns>
    Public Function ToBase64(ByVal BmpObj As Bitmap) As String
        Dim RetStr As String

        Using memStm As New System.IO.MemoryStream
            ' BMP is uncompressed, so the text grows with the pixel count. A 24-bit 100 x 100
            ' image is 30054 bytes, which becomes 40072 Base64 characters.
            BmpObj.Save(memStm, Imaging.ImageFormat.Bmp)
            RetStr = Convert.ToBase64String(memStm.ToArray)
            memStm.Close()
        End Using

        Return RetStr
    End Function

    ''' <summary>
    ''' Load an image from the Web as a Bitmap.
    ''' </summary>
    ''' <param name="ImgUrl">The URL of the picture.</param>
    ''' <returns>The Bitmap that contains the picture.</returns>
    Public Function ImageDownload(ByVal ImgUrl As String) As Bitmap
        ' Blocks until the download finishes and keeps the whole response in memory. A failed
        ' request throws a WebException.
        Dim RetBmp As Bitmap

        Dim WebCli As System.Net.WebClient = New System.Net.WebClient
        Dim ByeDat() As Byte = WebCli.DownloadData(ImgUrl)
        Dim MemStr As System.IO.MemoryStream = New System.IO.MemoryStream(ByeDat)

        RetBmp = New System.Drawing.Bitmap(MemStr)

        Return RetBmp
    End Function

    ''' <summary>
    ''' Gets the list of the extensions supported by this tool.
    ''' </summary>
    ''' <returns>The text list of supported extensions, uppercase and without dot.</returns>
    Public Function ImageExtensions() As System.Collections.Generic.List(Of String)
        ' Uppercase, without the dot. EMF, WMF and TIFF are listed here but not in ImageFilters or
        ' SaveAs.
        Return New List(Of String)({"BMP", "EMF", "GIF", "JPG", "PNG", "TIF", "TIFF", "WMF"})
    End Function

    ''' <summary>
    ''' Returns a standard string for the file filters (used by CrvSketch Load)
    ''' </summary>
    ''' <returns>A string to be used in dialogs</returns>
    Public Function ImageFilters() As String
        ' The filter is a chain of description|pattern pairs. No '|' follows the last pattern,
        ' because a dialog filter with an unpaired entry is rejected.
        Dim RetBfr As String = ""

        RetBfr &= "All Supported Formats|*.bmp;*.gif;*.jpg;*.png;*.tif|"
        RetBfr &= "Windows Bitmap (*.bmp)|*.bmp|"
        RetBfr &= "CompuServe Gif (*.gif)|*.gif|"
        RetBfr &= "Joint Photographic Experts Group (*.jpg)|*.jpg|"
        RetBfr &= "Portable Network Graphics (*.png)|*.png|"
        RetBfr &= "Tagged Image File (*.tif)|*.tif"

        Return RetBfr
    End Function

    ''' <summary>
    ''' Get the size of the specified image file
    ''' </summary>
    ''' <param name="ImgFil">The path of the image file</param>
    ''' <returns>The size of the image file</returns>
    Public Function ImageSize(ByVal ImgFil As String) As Drawing.Size
        ' The whole image is decoded just to read its width and height.
        Dim CurSiz As New Size
        Dim FilBuf() As Byte = IO.File.ReadAllBytes(ImgFil)

        Using memStm As New System.IO.MemoryStream(FilBuf)
            Using SrcBmp As Bitmap = System.Drawing.Image.FromStream(memStm)
                CurSiz = New Size(SrcBmp.Width, SrcBmp.Height)
            End Using
        End Using
        Return CurSiz
    End Function

    ''' <summary>
    ''' Get the kind of image from the extension of the file
    ''' </summary>
    ''' <param name="UseExt">The extension of the file.</param>
    ''' <returns>The kind of image</returns>
    Public Function FormatByExt(ByVal UseExt As String) As Drawing.Imaging.ImageFormat
        ' Accepts "jpg", ".jpg" or a full path. Text longer than 4 characters is reduced to its
        ' extension, so "C:\a\b.png" becomes ".png". ".jpeg", ".tiff" and any other unlisted
        ' extension return Nothing.
        If UseExt.Length > 4 Then UseExt = IO.Path.GetExtension(UseExt)

        Dim RetImm As Imaging.ImageFormat = Nothing

        Select Case UseExt.ToUpper
            Case "BMP", ".BMP"
                RetImm = Imaging.ImageFormat.Bmp
            Case "EMF", ".EMF"
                RetImm = Imaging.ImageFormat.Emf
            Case "GIF", ".GIF"
                RetImm = Imaging.ImageFormat.Gif
            Case "JPG", ".JPG"
                RetImm = Imaging.ImageFormat.Jpeg
            Case "PNG", ".PNG"
                RetImm = Imaging.ImageFormat.Png
            Case "TIF", ".TIF"
                RetImm = Imaging.ImageFormat.Tiff
            Case "WMF", ".WMF"
                RetImm = Imaging.ImageFormat.Wmf

        End Select

        Return RetImm
    End Function

    ''' <summary>
    ''' Gets geo-localization and direct information of a JPEG image
    ''' </summary>
    ''' <param name="FilNam">The name of the JPEG image</param>
    ''' <returns>The information stored in the file</returns>
    Public Function GetGeoInfo(ByVal FilNam As String) As ImageInfo
        ' The result keeps zero position, direction and distance unless both latitude and
        ' longitude are found. A missing file also leaves the size and orientation at 0.
        Dim RetStr As New ImageInfo
        Dim DicVal As New System.Collections.Generic.Dictionary(Of String, String)

        If File.Exists(FilNam) = True Then
            Using JpgIma As Drawing.Image = Drawing.Image.FromFile(FilNam)
                With JpgIma
                    RetStr.PixWid = JpgIma.Width
                    RetStr.PixHgt = JpgIma.Height
                    ' Tag 274 is the EXIF orientation. 1 is used when the tag is absent, and only
                    ' the first byte of its value is read.
                    If Array.IndexOf(JpgIma.PropertyIdList, 274) > -1 Then
                        RetStr.CamOri = JpgIma.GetPropertyItem(274).Value(0)
                    Else
                        RetStr.CamOri = 1
                    End If

                    For Each ItmCur As Drawing.Imaging.PropertyItem In JpgIma.PropertyItems
                        ' A tag that throws, for example a second tag with a name already added,
                        ' is skipped and the loop carries on with the remaining tags.
                        Try
                            Dim ExfNam As String = ""
                            Dim ExfVal As String = ""

                            ' EXIF GPS tag numbers: 1/2 latitude reference and value, 3/4
                            ' longitude reference and value, 6 altitude, 17 image direction, 24
                            ' destination bearing, 26 destination distance.
                            Select Case ItmCur.Id
                                Case 1
                                    ExfNam = "GpsLatitudeRef"
                                Case 2
                                    ExfNam = "GpsLatitude"
                                Case 3
                                    ExfNam = "GpsLongitudeRef"
                                Case 4
                                    ExfNam = "GpsLongitude"
                                Case 6
                                    ExfNam = "GpsAltitude"
                                Case 17
                                    ExfNam = "GpsImgDirection" 'Chez Huawei c`est le VueDir
                                Case 24
                                    ExfNam = "GpsDestBearing"
                                Case 26
                                    ExfNam = "GpsDestDist"
                            End Select

                            If ExfNam.Length > 0 Then
                                Select Case ItmCur.Type
                                    ' Type 2 is ASCII text and type 5 is unsigned rationals. Three
                                    ' rationals are degrees, minutes and seconds: 45, 30, 36 give
                                    ' 45 + 0.5 + 0.01 = 45.51. Any other count leaves the text
                                    ' empty.
                                    Case 2
                                        ExfVal = System.Text.Encoding.ASCII.GetString(ItmCur.Value).Trim(vbNullChar)
                                    Case 5
                                        Dim DegVal As List(Of Double) = RationalDoubles(ItmCur.Value)
                                        Select Case DegVal.Count
                                            Case 1
                                                ExfVal = DegVal(0).ToString
                                            Case 3
                                                ExfVal = (DegVal(0) + DegVal(1) / 60 + DegVal(2) / 3600).ToString
                                        End Select
                                End Select
                                DicVal.Add(ExfNam, ExfVal)
                            End If

                        Catch ex As Exception

                        End Try
                    Next
                End With
            End Using
        End If

        If DicVal.ContainsKey("GpsLatitude") AndAlso DicVal.ContainsKey("GpsLongitude") Then
            RetStr.LatVal = CDbl(DicVal("GpsLatitude"))
            RetStr.LngVal = CDbl(DicVal("GpsLongitude"))

            If DicVal.ContainsKey("GpsLatitudeRef") Then
                ' South latitudes and west longitudes become negative.
                If DicVal("GpsLatitudeRef") = "S" Then RetStr.LatVal = -RetStr.LatVal
            End If
            If DicVal.ContainsKey("GpsLongitudeRef") Then
                If DicVal("GpsLongitudeRef") = "W" Then RetStr.LngVal = -RetStr.LngVal
            End If

            If DicVal.ContainsKey("GpsAltitude") Then
                Dim AltVal As Double = SupExtStrings.ToDouble(DicVal("GpsAltitude"))
                ' Altitude is kept only inside the Int32 range and otherwise stays 0.
                If AltVal > Int32.MinValue AndAlso AltVal < Int32.MaxValue Then
                    RetStr.AltVal = AltVal
                End If
            End If

            ' The destination bearing takes priority over the image direction.
            If DicVal.ContainsKey("GpsDestBearing") Then
                RetStr.VueDir = SupExtStrings.ToDouble(DicVal("GpsDestBearing"))
            ElseIf DicVal.ContainsKey("GpsImgDir") Then
                RetStr.VueDir = SupExtStrings.ToDouble(DicVal("GpsImgDir"))
            ElseIf DicVal.ContainsKey("GpsImgDirection") Then
                RetStr.VueDir = SupExtStrings.ToDouble(DicVal("GpsImgDirection"))
            End If
            If DicVal.ContainsKey("GpsDestDist") Then
                ' A 0/0 rational turns into NaN, whose text is skipped here so VueDis stays 0.
                If DicVal("GpsDestDist") <> "NaN" Then RetStr.VueDis = SupExtStrings.ToDouble(DicVal("GpsDestDist"))
            End If
        End If

        Return RetStr
    End Function

    ''' <summary>
    ''' Extracts the list of rational numbers (over the couples of Int32)
    ''' </summary>
    ''' <param name="SrcDat">The source Bytes of the property.</param>
    ''' <returns>The list of rationals</returns>
    Public Function RationalDoubles(ByVal SrcDat() As Byte) As List(Of Double)
        Dim RetDbl As New List(Of Double)

        ' Each rational takes 8 bytes: a signed Int32 numerator, then a signed Int32 denominator,
        ' in machine byte order. Trailing bytes short of 8 are ignored. A zero denominator gives
        ' NaN or Infinity, not an exception. Example: 4551 / 100 gives 45.51.
        Dim NumVal As Integer = SrcDat.Length \ 8
        Dim CurIdx As Integer = 0

        For Rpt As Integer = 0 To NumVal - 1
            Dim Numrtr As Int32 = BitConverter.ToInt32(SrcDat, CurIdx + 0)
            Dim Dnmntr As Int32 = BitConverter.ToInt32(SrcDat, CurIdx + 4)
            Dim CurDbl As Double = CDbl(Numrtr) / CDbl(Dnmntr)
            RetDbl.Add(CurDbl)
            CurIdx += 8
        Next

        Return RetDbl
    End Function

    ''' <summary>
    ''' Estimate the couple of Int32 Numerator and Denominator representing the number
    ''' </summary>
    ''' <param name="SrcDbl">The source double to estimate.</param>
    ''' <param name="SetNum">The estimated numerator.</param>
    ''' <param name="SetDen">The estimated denominator.</param>
    Public Sub RationalEstimate(ByVal SrcDbl As Double, ByRef SetNum As Integer, ByRef SetDen As Integer)
        ' The denominator depends on the decimals shown by ToString: 0 or 1 decimals use 10, 2 use
        ' 100, and more use the largest denominator that keeps the numerator inside Int32.
        ' Examples: 2.5 gives 25/10, 3 gives 30/10, and 0.125 gives 268435456/2147483647.
        Dim UseNum As Integer = 0
        Dim UseDen As Integer = 0

        Dim DcmLen As Integer = 0
        Dim SrcStr As String = SrcDbl.ToString(Globalization.CultureInfo.InvariantCulture)

        If SrcStr.Contains(".") Then
            DcmLen = SrcStr.Substring(SrcStr.IndexOf(".") + 1).Length
        End If
        Select Case DcmLen
            Case 0, 1
                UseDen = 10
                UseNum = CInt(SrcDbl * UseDen)
            Case 2
                UseDen = 100
                UseNum = CInt(SrcDbl * UseDen)
            Case Else
                Try
                    If Math.Abs(SrcDbl) > 1 Then
                        UseDen = CInt(Int32.MaxValue / Math.Abs(SrcDbl) - 1)
                    Else
                        UseDen = Int32.MaxValue
                    End If
                    UseNum = CInt(SrcDbl * UseDen)
                Catch ex As Exception

                End Try
        End Select

        SetNum = UseNum
        SetDen = UseDen
    End Sub

    ''' <summary>
    ''' Value of the double, begininning at specified index
    ''' </summary>
    ''' <param name="PrpItm">The selected <see cref="PropertyItem">Property Item.</see></param>
    ''' <param name="BegInd">The begin index (default=0)</param>
    ''' <returns>The value</returns>
    ''' <example>
    ''' For Each PrpItm In New4JpgFile.PropertyItems
    '''    Select Case PrpItm.Type
    '''        Case 12
    '''            MsgBox(PrpItm.ToDouble)
    '''    End Select 
    ''' Next
    ''' </example>
    <Runtime.CompilerServices.Extension()> _
    Public Function ToDouble(ByVal PrpItm As System.Drawing.Imaging.PropertyItem, Optional ByVal BegInd As Integer = 0) As Double
        ' Reads 8 bytes at BegInd as an IEEE double in machine byte order, and throws if fewer
        ' than 8 bytes remain.
        Return BitConverter.ToDouble(PrpItm.Value, BegInd)
    End Function

    ''' <summary>
    ''' List of Double in the Values.
    ''' </summary>
    ''' <param name="PrpItm">The selected <see cref="PropertyItem">Property Item.</see></param>
    ''' <returns>The list of values</returns>
    <Runtime.CompilerServices.Extension()> _
    Public Function ToDoubleList(ByVal PrpItm As System.Drawing.Imaging.PropertyItem) As List(Of Double)
        Dim RetVal As New List(Of Double)
        ' Len counts bytes, so each step covers one 8-byte double.
        For Idx As Integer = 0 To PrpItm.Len - 1 Step 8
            RetVal.Add(BitConverter.ToDouble(PrpItm.Value, Idx))
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Value of the Int16, begininning at specified index
    ''' </summary>
    ''' <param name="PrpItm">The selected <see cref="PropertyItem">Property Item.</see></param>
    ''' <param name="BegInd">The begin index (default=0)</param>
    ''' <returns>The value</returns>
    <Runtime.CompilerServices.Extension()> _
    Public Function ToInt16(ByVal PrpItm As System.Drawing.Imaging.PropertyItem, Optional ByVal BegInd As Integer = 0) As Integer
        Return BitConverter.ToInt16(PrpItm.Value, BegInd)
    End Function

    ''' <summary>
    ''' List of Int16 in the Values.
    ''' </summary>
    ''' <param name="PrpItm">The selected <see cref="PropertyItem">Property Item.</see></param>
    ''' <returns>The list of values</returns>
    <Runtime.CompilerServices.Extension()> _
    Public Function ToInt16List(ByVal PrpItm As System.Drawing.Imaging.PropertyItem) As List(Of Int16)
        Dim RetVal As New List(Of Int16)
        For Idx As Integer = 0 To PrpItm.Len - 1 Step 2
            RetVal.Add(BitConverter.ToInt16(PrpItm.Value, Idx))
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' List of Int32 in the Values.
    ''' </summary>
    ''' <param name="PrpItm">The selected <see cref="PropertyItem">Property Item.</see></param>
    ''' <returns>The list of values</returns>
    <Runtime.CompilerServices.Extension()> _
    Public Function ToInt32List(ByVal PrpItm As System.Drawing.Imaging.PropertyItem) As List(Of Int32)
        Dim RetVal As New List(Of Int32)
        For Idx As Integer = 0 To PrpItm.Len - 1 Step 4
            RetVal.Add(BitConverter.ToInt32(PrpItm.Value, Idx))
        Next
        Return RetVal

    End Function

    ''' <summary>
    ''' Value of the String
    ''' </summary>
    ''' <param name="PrpItm">The selected <see cref="PropertyItem">Property Item.</see></param>
    ''' <returns>The value</returns>
    <Runtime.CompilerServices.Extension()> _
    Public Function ToStringX(ByVal PrpItm As System.Drawing.Imaging.PropertyItem) As String
        ' ASCII values end in a NUL byte, which is trimmed off.
        Return System.Text.Encoding.ASCII.GetString(PrpItm.Value).Trim(vbNullChar)
    End Function

    ''' <summary>
    ''' Defines the Encoder for the selected Image Format
    ''' </summary>
    ''' <param name="format">The Image Format</param>
    ''' <returns>The Encoder Info</returns>
    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo
        ' Codecs are matched on FormatID. Nothing is returned when no codec matches.
        Dim CodLst() As ImageCodecInfo = ImageCodecInfo.GetImageDecoders()
        Dim CurEnc As ImageCodecInfo

        For Each CurEnc In CodLst
            If CurEnc.FormatID = format.Guid Then
                Return CurEnc
            End If
        Next
        Return Nothing
    End Function

End Module
