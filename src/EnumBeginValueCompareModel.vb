''' <summary>
''' Two comparison modes for a begin value: emBiggish and emBiggishAndEqual.
''' </summary>
Public Enum EnumBeginValueCompareModel
    emBiggish
    emBiggishAndEqual
End Enum
