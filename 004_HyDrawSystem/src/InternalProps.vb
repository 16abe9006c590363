''' <summary>
''' The part's internal properties (SymbolName, Application, ComponentType, Library,
''' ComponentCode, IncludedinPartsList ...): a Properties list that the grid never shows itself.
''' </summary>
Public Class InternalProps
    Inherits Properties

End Class
