''' <summary>
''' One item ID the model holds, with the item it belongs to: the symbol's handle (its ShapeID,
''' Nothing for a system accessory) and "COMP" for the item itself or the accessory's NameID.
''' ItemIDUtility collects these to find the next free number and the IDs already taken.
''' </summary>
Public Class ItemIDObjectDetails
    Public Property Handle As String
    Public Property NameID As String
    Public Property ItemID As String
End Class
