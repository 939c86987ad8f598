Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Commands of the mass points: the processor form and the query of its zip database (.mpz).
''' </summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "SurQueDbs", CommandFlags.Modal)>
    Public Sub SurQueDbs()
        SurPostProc.QueryData()
    End Sub

End Module
