Public Class Utilities
    ''' <summary>
    ''' Values start at 1, so the default 0 names no item kind.
    ''' </summary>
    Public Enum EnumItemType
        kComponent = 1
        kExternalPort = 2
        kConnection = 3
    End Enum
    ''' <summary>
    ''' kMetric is 0, making it the default.
    ''' </summary>
    Public Enum EnumUnitType
        kMetric
        kImperial
    End Enum
End Class
