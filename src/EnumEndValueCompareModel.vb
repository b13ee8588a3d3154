''' <summary>
''' Two comparison modes for an end value: emLesser and emLesserAndEqual.
''' </summary>
Public Enum EnumEndValueCompareModel
    emLesser
    emLesserAndEqual
End Enum
