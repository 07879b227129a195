''' <summary>
''' Names three positions within a string: start, middle and end.
''' </summary>
Public Enum EStrPosType
    StartPos
    MidPos
    EndPos
End Enum
