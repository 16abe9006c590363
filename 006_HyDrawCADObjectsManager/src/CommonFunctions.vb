Imports HyDrawSystem

''' <summary>
''' Tests shared by the numbering code.
''' </summary>
Public Module CommonFunctions

    ''' <summary>
    ''' A hose is a component whose component type names a hose ("Hose", "Hose Assembly"; case
    ''' ignored). Hoses are numbered on their own (H1, H2, ...) unless the drawing's settings say
    ''' they share the component numbering.
    ''' </summary>
    Public Function IsHoseTypeComponent(ByVal HydrwComp As ComponentBase) As Boolean
        If HydrwComp Is Nothing Then Return False
        Dim compType As String = HydrwComp.ComponentType
        Return compType IsNot Nothing AndAlso compType.ToUpperInvariant().Contains("HOSE")
    End Function

End Module
