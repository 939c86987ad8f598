''' <summary>
''' What the plug-in's files read from the start (set up by AppStart.Initialize); the other parts of this
''' module (AppSupport.*.vb) hold the pieces of one area each.
''' </summary>
Partial Public Module AppSupport

End Module
