''' <summary>
''' Shared helpers: a DoEvents wrapper, a single-precision 2D point, and a triangle holding three
''' unsigned vertex ids into the vertex dictionary.
''' </summary>
Public Module TinPostSupp

    Public Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Structure Point2d
        Public X As Single
        Public Y As Single
        Public Sub New(XC As Single, YC As Single)
            X = XC
            Y = YC
        End Sub
    End Structure

    Public Structure TinTriangle
        Dim Id1 As UInteger
        Dim Id2 As UInteger
        Dim Id3 As UInteger
    End Structure

End Module
