''' <summary>
''' Answer kinds that decide which typed answer column and parameter are used.
''' </summary>
Public Enum DQDataTypes As Integer
    [String] = 0
    [Integer] = 1
    [Double] = 2
    [Date] = 3
    Currency = 4
    [Boolean] = 5
End Enum
