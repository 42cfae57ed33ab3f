' Lists four quarter-turn rotations, whose members take the values 0 to 3 in order.
Option Explicit On

Public Enum StandardRotations
    _0deg
    _90deg
    _180deg
    _270deg
End Enum
