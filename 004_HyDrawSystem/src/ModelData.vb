''' <summary>
''' The model (catalogue) data of a part or accessory: a Properties list of PropertySpec entries,
''' the twin of DesignData. Callers read it as Properties and enumerate its specs.
''' </summary>
Public Class ModelData
    Inherits Properties

End Class
