''' <summary>
''' Sets PivotTable.MeasuresPosition, which defaults to emCol, the first value, zero.
''' </summary>
Public Enum EnumMeasuresPosition
    emCol
    emRow
End Enum
