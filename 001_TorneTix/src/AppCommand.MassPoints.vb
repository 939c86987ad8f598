Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Commands of the mass points: the processor form and the query of its zip database (.mpz).
''' </summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "SurMasPts", CommandFlags.Modal)>
    Public Sub SurMasPts()
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(New SurMassPoints)
    End Sub

    <CommandMethod("C3DTools", "SurQueDbs", CommandFlags.Modal)>
    Public Sub SurQueDbs()
        SurPostProc.QueryData()
    End Sub

End Module
