Imports Autodesk.AutoCAD.Colors

Public Module SupExtColorSys
    ''' <summary>The colour as HTML text "#RRGGBB".</summary>
    Public Function ToHtmlRGB(ByVal ClrVal As System.Drawing.Color) As String
        Return "#" & ClrVal.R.ToString("X2") & ClrVal.G.ToString("X2") & ClrVal.B.ToString("X2")
    End Function
End Module

Public Module SupExtColorAcd
    ''' <summary>The host colour (true colour) of a system colour.</summary>
    Public Function System2Color(ByVal ClrVal As System.Drawing.Color) As Color
        Return Color.FromRgb(ClrVal.R, ClrVal.G, ClrVal.B)
    End Function
End Module
