''' <summary>
''' Hide is 0, the enum's default, so an unset field reads as Hide.
''' </summary>
Public Enum DisplayState
    Show = 1
    Hide = 0
End Enum
