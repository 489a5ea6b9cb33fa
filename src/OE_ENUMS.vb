''' <summary>
''' Numbered codes for field value kinds and for object-data storage modes.
''' </summary>
Public Enum OeFieldType
    Text = 1
    IntegerNumber = 2
    RealNumber = 3
    DateText = 4
End Enum
Public Enum OdStorageMode
    None = 0
    XData = 1
    Ird = 2
    Mixed = 3 ' IRD + XDATA
End Enum
