''' <summary>
''' Record lifecycle states that Save uses to choose its database action.
''' </summary>
Public Enum RecordStatus
    AddNew = 1
    Update = 2
    Original = 0
    Delete = 3
    Empty = -1
End Enum
