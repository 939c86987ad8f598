' Exposes the program's settings as shared properties, each read through RegGetValue and written
' through RegPutValue under the application name "C3DTools" and a section such as AppGenSet,
' AppLabSet, AppPntSet or AppSurSet. Each getter passes a fallback as its fourth argument, and the
' matching setter writes back to the same section and key. Nothing is cached in the class, so each
' get reads the store again and a value set anywhere is seen by the next get. Some keys are built
' by InsUniNam, so which stored entry is used depends on what it returns at the time of the call.
' A few members do more than read or write: the web folder property creates its directory, and the
' decimal tolerance setter also updates AppPntDec.
Imports System.IO

''' <summary>
''' Sealed and holding only shared members, the class carries no instance state. The store behind
''' RegGetValue and RegPutValue is the only place these values live.
''' </summary>
Public NotInheritable Class MapDefault

#Region "Map Compass Configuration"

#Region "Alignments"

    ''' <summary>
    ''' The alignment group does not share one section: the first three properties use AppGenSet,
    ''' while the leader format uses AppAliSet.
    ''' </summary>
    Public Shared Property AliOfsTpl As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "OfsTpl", "[OF]L/R")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "OfsTpl", value)
        End Set
    End Property

    ''' <summary>
    ''' The default "0+00.00" is a pattern string held as text, and it is returned as is when
    ''' nothing is stored.
    ''' </summary>
    Public Shared Property AliStaFmt() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "StaFmt", "0+00.00")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "StaFmt", value)
        End Set
    End Property

    Public Shared Property AliStaTpl() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "StaTpl", "[ST]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "StaTpl", value)
        End Set
    End Property

    ''' <summary>
    ''' The property is named for a leader format, but its stored key is "SymFmt" in AppAliSet. A
    ''' search by property name will not find the key.
    ''' </summary>
    Public Shared Property AliLeaFmt() As String
        Get
            Return RegGetValue("C3DTools", "AppAliSet", "SymFmt", "[ST,2]\P[OF,2]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppAliSet", "SymFmt", value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The display flags here and below are kept in AppGenSet with the general settings, even
    ''' though they carry a different prefix.
    ''' </summary>
    Public Shared Property DisFldOff() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "FldOff", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppGenSet", "FldOff", value)
        End Set
    End Property

    Public Shared Property DisGlyTog() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "GlyTog", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppGenSet", "GlyTog", value)
        End Set
    End Property

    Public Shared Property DisPlnLtp() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "PlnLtp", False)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppGenSet", "PlnLtp", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is a single space, so an empty string written here is kept as empty and does not
    ''' fall back to the space.
    ''' </summary>
    Public Shared Property GenBrgSpc() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "BrgSpc", " ")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "BrgSpc", value)
        End Set
    End Property

    ''' <summary>
    ''' The fallback is rebuilt from the application directory on each read. With nothing stored,
    ''' the path follows the install location: an application in C:\Tools gives C:\Tools\Data.
    ''' </summary>
    Public Shared Property GenDatFol() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "DatFol", My.Application.Info.DirectoryPath & "\Data")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "DatFol", value)
        End Set
    End Property

    Public Shared Property GenDynUpd() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "DynUpd", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppGenSet", "DynUpd", value)
        End Set
    End Property

    ''' <summary>
    ''' The value is stored and returned as a Double, with 0.05 used when nothing is stored.
    ''' </summary>
    Public Shared Property GenMidOrd() As Double
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "MidOrd", 0.05)
        End Get
        Set(value As Double)
            RegPutValue("C3DTools", "AppGenSet", "MidOrd", value)
        End Set
    End Property

    ''' <summary>
    ''' Like the data folder, this default is built on each read from the application directory plus
    ''' a fixed subfolder name.
    ''' </summary>
    Public Shared Property GenPntFol() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "PntFol", My.Application.Info.DirectoryPath & "\Points")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "PntFol", value)
        End Set
    End Property

    Public Shared Property GenSymFol() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "SymFol", My.Application.Info.DirectoryPath & "\Symbols")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "SymFol", value)
        End Set
    End Property

    Public Shared Property GenUseAzi() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "UseAzi", False)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppGenSet", "UseAzi", value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other folder properties, both accessors make sure the folder exists. Callers can
    ''' write into the returned path without checking for it first.
    ''' </summary>
    Public Shared Property GenWebFol() As String
        Get
            Dim strFolder As String

            'Folder where temporary files will be saved
            strFolder =
                Path.GetTempPath() & "Web Map Cache"

            ' The temp-based path is only the fallback. A stored value always wins, and the
            ' existence check below applies to whichever path is returned.
            Dim strSavFol As String = RegGetValue("C3DTools", "AppGenSet", "WebFol", strFolder)

            ' Each get touches the file system. If the stored path is invalid or not writable,
            ' CreateDirectory throws from inside the getter.
            If Directory.Exists(strSavFol) = False Then
                Directory.CreateDirectory(strSavFol)
            End If

            Return strSavFol
        End Get
        Set(value As String)
            ' The folder is created before the value is stored. If creation throws, the new path
            ' is never written, and the previous setting stays in effect.
            If Directory.Exists(value) = False Then
                Directory.CreateDirectory(value)
            End If
            RegPutValue("C3DTools", "AppGenSet", "WebFol", value)
        End Set
    End Property

    ''' <summary>
    ''' The borehole settings use their own AppGeoSet section, separate from the general settings.
    ''' </summary>
    Public Shared Property GeoBorBlk() As String
        Get
            Return RegGetValue("C3DTools", "AppGeoSet", "BorBlk", "BOREHOLE")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGeoSet", "BorBlk", value)
        End Set
    End Property

    Public Shared Property GeoBorLay() As String
        Get
            Return RegGetValue("C3DTools", "AppGeoSet", "BorLay", "Boreholes")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGeoSet", "BorLay", value)
        End Set
    End Property

    ''' <summary>
    ''' The fallback 200.0 is a Double literal, and the property converts the result to Single on
    ''' return.
    ''' </summary>
    Public Shared Property GeoBorScl() As Single
        Get
            Return RegGetValue("C3DTools", "AppGeoSet", "BorScl", 200.0)
        End Get
        Set(value As Single)
            RegPutValue("C3DTools", "AppGeoSet", "BorScl", value)
        End Set
    End Property

    Public Shared Property GeoBorTag() As String
        Get
            Return RegGetValue("C3DTools", "AppGeoSet", "BorTag", "NAME")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGeoSet", "BorTag", value)
        End Set
    End Property

    ''' <summary>
    ''' An empty string is the fallback, so callers get "" rather than Nothing when no file has been
    ''' chosen.
    ''' </summary>
    Public Shared Property GeoCstFil() As String
        Get
            Return RegGetValue("C3DTools", "AppGeoSet", "CstFil", "")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGeoSet", "CstFil", value)
        End Set
    End Property

    ''' <summary>
    ''' The HTML colours are held as "#RRGGBB" text strings, not as Color values, so they pass
    ''' through storage unchanged.
    ''' </summary>
    Public Shared Property HtmBakCol() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "HtmBak", "#323232")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "HtmBak", value)
        End Set
    End Property

    Public Shared Property HtmBdrCol() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "HtmBdc", "#FFFFFF")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "HtmBdc", value)
        End Set
    End Property

    Public Shared Property HtmForCol() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "HtmFor", "#FFFFFF")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "HtmFor", value)
        End Set
    End Property

    Public Shared Property HtmFntNam() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "HtmFnt", "Arial")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "HtmFnt", value)
        End Set
    End Property

    ''' <summary>
    ''' The font size is kept as a String ("2") rather than a number, matching the other HTML
    ''' settings, which are all text.
    ''' </summary>
    Public Shared Property HtmFntSiz() As String
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "HtmSiz", "2")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppGenSet", "HtmSiz", value)
        End Set
    End Property

#Region "Label Aliases"

    ''' <summary>
    ''' The key goes through InsUniNam, so the getter and setter only meet on the same stored entry
    ''' while InsUniNam returns the same key for "AreTpl". A value written under one result is not
    ''' read back under another.
    ''' </summary>
    Public Shared Property LblAreTpl() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("AreTpl"), "[AC,2] Sq.Ft.\P[AA,3] Acres")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("AreTpl"), value)
        End Set
    End Property

    Public Shared Property LblCrvTop() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("CrvTop"), "L=[AL,2] D=[DA,2]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("CrvTop"), value)
        End Set
    End Property

    Public Shared Property LblCrvBot() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("CrvBot"), "R=[RL,2] C=[CL,2]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("CrvBot"), value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the curve templates around it, this key is not passed through InsUniNam. One stored
    ''' value is shared no matter what InsUniNam would return.
    ''' </summary>
    Public Shared Property LblCrvSpc() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", "CrvSpc", "1.5")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", "CrvSpc", value)
        End Set
    End Property

    ''' <summary>
    ''' The minimum is stored as the String "50.0", not as a number, and its key is built by
    ''' InsUniNam like the curve text templates.
    ''' </summary>
    Public Shared Property LblCrvMin() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("CrvMin"), "50.0")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("CrvMin"), value)
        End Set
    End Property

    ''' <summary>
    ''' The fallback depends on the host: when ProductName(ActEdt()) equals "AUTOCAD", ignoring
    ''' case, it is "LabLinDyn", and otherwise "LabLinStd". The fallback argument is worked out
    ''' before RegGetValue runs, so ProductName(ActEdt()) is called on every get, even when a value
    ''' is stored.
    ''' </summary>
    Public Shared Property LblLinBlk() As String
        Get
            ' IIf evaluates both branches and returns Object. Both branches here are plain
            ' literals, so only the condition has any cost.
            Return RegGetValue("C3DTools", "AppLabSet", "LinBlk",
                IIf(ProductName(ActEdt()).ToUpper = "AUTOCAD",
                  "LabLinDyn", "LabLinStd"))
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", "LinBlk", value)
        End Set
    End Property

    ''' <summary>
    ''' The host check works the same way as in the line block property: "None" is returned under
    ''' AutoCAD, and an empty string under any other product.
    ''' </summary>
    Public Shared Property LblLinVis() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", "LinVis",
                IIf(ProductName(ActEdt()).ToUpper = "AUTOCAD",
                "None", ""))
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", "LinVis", value)
        End Set
    End Property

    ''' <summary>
    ''' The top and bottom line label templates and the minimum below each get their own
    ''' InsUniNam-built key, so they are saved and read independently.
    ''' </summary>
    Public Shared Property LblLinTop() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("LinTop"), "[BR,0]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("LinTop"), value)
        End Set
    End Property

    Public Shared Property LblLinBot() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("LinBot"), "[HD,2]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("LinBot"), value)
        End Set
    End Property

    Public Shared Property LblLinMin() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("LinMin"), "40.0")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("LinMin"), value)
        End Set
    End Property

    Public Shared Property LblLeaCrd() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("LeaCrd"), "N:[NC,2]\PE:[EC,2]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("LeaCrd"), value)
        End Set
    End Property

    Public Shared Property LblLeaCrv() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("LeaCrv"), "R=[RL,2]\PL=[AL,2]\PD=[DA,0]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("LeaCrv"), value)
        End Set
    End Property

    Public Shared Property LblLeaLin() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("LeaLin"), "[BR,0]\P[HD,2]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("LeaLin"), value)
        End Set
    End Property

    ''' <summary>
    ''' The key "SizUpd" also appears under AppPntSet. The two sections keep the label and point
    ''' flags separate, so setting one does not affect the other.
    ''' </summary>
    Public Shared Property LblSizUpd() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppLabSet", "SizUpd", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppLabSet", "SizUpd", value)
        End Set
    End Property

    ''' <summary>
    ''' The slope template is one of the InsUniNam-keyed label settings. It is read and written
    ''' through the same built key.
    ''' </summary>
    Public Shared Property LblSlpTpl() As String
        Get
            Return RegGetValue("C3DTools", "AppLabSet", InsUniNam("SlpTpl"), "[PG,1]%\P[SD,2]")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppLabSet", InsUniNam("SlpTpl"), value)
        End Set
    End Property

    ''' <summary>
    ''' The key is not built by InsUniNam, so one stored flag applies no matter what InsUniNam
    ''' returns.
    ''' </summary>
    Public Shared Property LblTxtOri() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppLabSet", "TxtOri", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppLabSet", "TxtOri", value)
        End Set
    End Property

#End Region

#Region "Parcels"

    ''' <summary>
    ''' This is the only setting in AppParSet.
    ''' </summary>
    Public Shared Property ParIncExt() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppParSet", "IncExt", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppParSet", "IncExt", value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The candidate names are stored as one comma-separated string. An edit must keep the whole
    ''' list in a single value.
    ''' </summary>
    Public Shared Property PntAttNam() As String
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "AttNam", "POINT,PN,PNTNUM,PNTNO,PT#")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppPntSet", "AttNam", value)
        End Set
    End Property

    ''' <summary>
    ''' The description names follow the same comma-separated layout as the point name list.
    ''' </summary>
    Public Shared Property PntAttDes() As String
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "AttDes",
                          "DESCRIPTION,DESC,DESC2,PNTDES,PD")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppPntSet", "AttDes", value)
        End Set
    End Property

    Public Shared Property PntAttElv() As String
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "AttElv",
                          "ELEVATION,ELEV,ELEV2,PNTELV,ZC")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppPntSet", "AttElv", value)
        End Set
    End Property

    ''' <summary>
    ''' This setting is stored in AppGenSet, not AppPntSet. The setter writes the store first and
    ''' then copies the value into AppPntDec. The getter never refreshes AppPntDec, so AppPntDec
    ''' only follows a change made through this setter.
    ''' </summary>
    Public Shared Property PntDecTol() As Integer
        Get
            Return RegGetValue("C3DTools", "AppGenSet", "DecTol", 6)
        End Get
        Set(value As Integer)
            RegPutValue("C3DTools", "AppGenSet", "DecTol", value)
            AppPntDec = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the elevation flag below have the same fallback (True) and are stored as
    ''' separate keys.
    ''' </summary>
    Public Shared Property PntPmtDes() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "PmtDes", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppPntSet", "PmtDes", value)
        End Set
    End Property

    Public Shared Property PntPmtElv() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "PmtElv", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppPntSet", "PmtElv", value)
        End Set
    End Property

    Public Shared Property PntSymNam() As String
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "SymNam", "SurveyPoint")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppPntSet", "SymNam", value)
        End Set
    End Property

    ''' <summary>
    ''' This is kept apart from the label setting of the same key name because it lives in
    ''' AppPntSet.
    ''' </summary>
    Public Shared Property PntSizUpd() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "SizUpd", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppPntSet", "SizUpd", value)
        End Set
    End Property

    ''' <summary>
    ''' The text layout is a comma-separated string of single-letter codes, stored and returned as
    ''' one value.
    ''' </summary>
    Public Shared Property PntTxtFmt() As String
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "TxtFmt", "P,N,E,Z,D")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppPntSet", "TxtFmt", value)
        End Set
    End Property

    ''' <summary>
    ''' The fallback is False, so this option stays off until a value is stored.
    ''' </summary>
    Public Shared Property PntUseNam() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppPntSet", "UseNam", False)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppPntSet", "UseNam", value)
        End Set
    End Property

#Region "Surfaces"

    ''' <summary>
    ''' The integer values in this section are returned as stored. The class does not check their
    ''' range.
    ''' </summary>
    Public Shared Property SurColMaj() As Integer
        Get
            Return RegGetValue("C3DTools", "AppSurSet", "ColMaj", 140)
        End Get
        Set(value As Integer)
            RegPutValue("C3DTools", "AppSurSet", "ColMaj", value)
        End Set
    End Property

    Public Shared Property SurColMin() As Integer
        Get
            Return RegGetValue("C3DTools", "AppSurSet", "ColMin", 8)
        End Get
        Set(value As Integer)
            RegPutValue("C3DTools", "AppSurSet", "ColMin", value)
        End Set
    End Property

    Public Shared Property SurDrwCon() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppSurSet", "DrwCon", False)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppSurSet", "DrwCon", value)
        End Set
    End Property

    ''' <summary>
    ''' The 2.0 fallback is a Double literal, converted to Single on return, as with the borehole
    ''' scale.
    ''' </summary>
    Public Shared Property SurDrwInt() As Single
        Get
            Return RegGetValue("C3DTools", "AppSurSet", "DrwInt", 2.0)
        End Get
        Set(value As Single)
            RegPutValue("C3DTools", "AppSurSet", "DrwInt", value)
        End Set
    End Property

    Public Shared Property SurDrwMax() As Integer
        Get
            Return RegGetValue("C3DTools", "AppSurSet", "DrwMax", 64000)
        End Get
        Set(value As Integer)
            RegPutValue("C3DTools", "AppSurSet", "DrwMax", value)
        End Set
    End Property

    Public Shared Property SurDrwBnd() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppSurSet", "DrwBnd", True)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppSurSet", "DrwBnd", value)
        End Set
    End Property

    Public Shared Property SurDrwTin() As Boolean
        Get
            Return RegGetValue("C3DTools", "AppSurSet", "DrwTin", False)
        End Get
        Set(value As Boolean)
            RegPutValue("C3DTools", "AppSurSet", "DrwTin", value)
        End Set
    End Property

    ''' <summary>
    ''' Like the label templates, the spot format key is built by InsUniNam, so the getter and
    ''' setter must see the same InsUniNam result to share a value.
    ''' </summary>
    Public Shared Property SurSptFmt() As String
        Get
            Return RegGetValue("C3DTools", "AppSurSet",
                               InsUniNam("SptFmt"), "0.00")
        End Get
        Set(value As String)
            RegPutValue("C3DTools", "AppSurSet",
                        InsUniNam("SptFmt"), value)
        End Set
    End Property

#End Region

#End Region

End Class
