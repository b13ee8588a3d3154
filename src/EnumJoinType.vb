''' <summary>
''' Two join kinds, emRow and emCol, visible only inside this assembly.
''' </summary>
Friend Enum EnumJoinType
    emRow
    emCol
End Enum
