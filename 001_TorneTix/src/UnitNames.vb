''' <summary>Drawing unit codes (INSUNITS values), as Project.SystemDetails gives them in UniVal.</summary>
Public Enum vvAutoCADUnitNames
    eMeters = 6
End Enum
