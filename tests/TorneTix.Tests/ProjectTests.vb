''' <summary>S7 PrjDwgSys: the drawing's coordinate system set from the dialog, by code and by EPSG number.</summary>
Public Class ProjectTests
    Private Const Drawing As String = "Var INSUNITS=6"

    <Fact>
    Public Sub DrawingSystemSetByCodeDrawsItsExtents()
        Using Run As New HostRun(Drawing, "command PrjDwgSys", "set SysNam UTM84-18N", "set DrwExt True", "set GeoMrk True", "set SetUni True", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Text As String = Run.Drawing()
            Assert.Matches("GeoLocationData \w+ .*Code=UTM84-18N", Text)
            Assert.Matches("Polyline \w+ .*Closed=True", Text)
            Assert.Contains("INSUNITS=6", Text)
            Assert.Contains("GEOMARKERVISIBILITY=1", Text)
        End Using
    End Sub

    <Fact>
    Public Sub EpsgNumberIsTakenAsItsSystemAndSurveyFeetLeaveTheDrawingUnitless()
        Using Run As New HostRun(Drawing, "command PrjDwgSys", "set SysNam 2230", "set DrwExt False", "set SetUni True", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Text As String = Run.Drawing()
            Assert.Matches("GeoLocationData \w+ .*Code=CA83-6F", Text)
            Assert.DoesNotContain("Polyline", Text)
            Assert.Contains("INSUNITS=0", Text)
        End Using
    End Sub
End Class
