''' <summary>
''' The settings of one drawing. CUtility.ReadData reads them from the drawing and
''' CUtility.SaveData writes them back, so they travel with the drawing; a new instance (and a
''' drawing that holds none) carries the defaults set here.
''' </summary>
Public Class Settings

    ''' <summary>
    ''' Unit system of the drawing. The values number the same way as
    ''' HyDrawSystem.Utilities.EnumUnitType (metric 0, imperial 1), which some callers store it in.
    ''' </summary>
    Public Enum EnumUnitType
        Metric = 0
        Imperial = 1
    End Enum

    ''' <summary>
    ''' Length unit of the drawing: 1 inch, 2 millimetre (the net list sets these numbers).
    ''' </summary>
    Public Enum EnumDrawingLengthUnit
        Inch = 1
        Millimeter = 2
    End Enum

    ''' <summary>
    ''' How item IDs are named: plain numbers, or numbers after the ISO prefix (CUtility.GetISOPrefix).
    ''' </summary>
    Public Enum EnumNamingStyle
        StandardNamingStyle = 0
        ISONamingStyle = 1
    End Enum

    ''' <summary>
    ''' The character between an ID and its sub-number: "12-A", "12.A" or "12A".
    ''' </summary>
    Public Enum EnumItemIDSeparator
        None = 0
        Dash = 1
        Dot = 2
    End Enum

    ''' <summary>
    ''' How accessory sub-numbers count: one letter (A, B, ...) or numbers (1, 2, ...).
    ''' </summary>
    Public Enum EnumItemIDCount
        OneDegit = 0
        Numeric = 1
    End Enum

    ''' <summary>
    ''' The outline drawn around an item ID.
    ''' </summary>
    Public Enum EnumBalloonType
        None = 0
        Circle = 1
        Square = 2
    End Enum

    ''' <summary>Item IDs are assigned by the program as symbols are added.</summary>
    Public Property AutomaticNumbering As Boolean = True
    ''' <summary>Items are numbered per component code, which then replaces the ISO prefix.</summary>
    Public Property GroupByComponentCode As Boolean = False
    ''' <summary>Hoses share the component numbering instead of their own (H1, H2, ...).</summary>
    Public Property HoseItemIDSameAsComponent As Boolean = False
    ''' <summary>Accessories of a component left out of the parts list are left out too.</summary>
    Public Property ExcludeAccessories As Boolean = False
    ''' <summary>The exclude-accessories question is asked.</summary>
    Public Property ShowExcludeAccDialog As Boolean = True
    ''' <summary>The port configuration dialog is shown.</summary>
    Public Property ShowPortConfigDialouge As Boolean = True
    ''' <summary>A component with accessories shows its ID with the first sub-number (12-A).</summary>
    Public Property DisplayItemIDAsNo1 As Boolean = False
    Public Property NamingStyle As EnumNamingStyle = EnumNamingStyle.StandardNamingStyle
    ''' <summary>The ISO prefix of the drawing's item IDs (CUtility.GetISOPrefix).</summary>
    Public Property ISOPrefix As String = "1"
    ''' <summary>Separator between an item ID and its accessory sub-number.</summary>
    Public Property ItemIDSeparator As EnumItemIDSeparator = EnumItemIDSeparator.Dash
    ''' <summary>Separator between a prefix (assembly ID, ISO prefix) and the item number.</summary>
    Public Property ComponentItemIDSeparator As EnumItemIDSeparator = EnumItemIDSeparator.Dot
    Public Property AccessoryItemIDCount As EnumItemIDCount = EnumItemIDCount.OneDegit
    ''' <summary>Text height of item IDs, in drawing units.</summary>
    Public Property ItemIDTextSize As Double = 2.5
    Public Property BalloonType As EnumBalloonType = EnumBalloonType.Circle
    Public Property HoseBalloonType As EnumBalloonType = EnumBalloonType.Square
    Public Property SubSystemBalloonType As EnumBalloonType = EnumBalloonType.Square
    Public Property DrawingUnit As EnumUnitType = EnumUnitType.Metric

End Class
