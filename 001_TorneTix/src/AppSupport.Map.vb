Partial Public Module AppSupport
    ''' <summary>True when the GDAL tools stand in the gdal folder beside the plug-in (MapSupport's filter list).</summary>
    Public ReadOnly Property AppGdlExi As Boolean
        Get
            Return IO.Directory.Exists(IO.Path.Combine(My.Application.Info.DirectoryPath, "gdal"))
        End Get
    End Property
End Module
