''' <summary>
''' Logic operators, stored by number, so reordering them changes saved meanings.
''' </summary>
Public Enum LogicType
    [Nothing]
    Exists
    [And]
End Enum
