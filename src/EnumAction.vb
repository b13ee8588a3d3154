''' <summary>
''' Actions a member can carry; zero means no action set.
''' </summary>
Friend Enum EnumAction
    emNoSet = 0
    emExpand = 1
    emShrink = 2
    emDrillDown = 3
    emDrillUp = 4
End Enum
