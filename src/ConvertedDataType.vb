''' <summary>
''' The data type of a source field, from its c attribute: s, n, d and x.
''' </summary>
Public Enum ConvertedDataType
    [String]
    Numeric
    [Date]
    Null
End Enum
