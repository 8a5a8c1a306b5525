''' <summary>
''' Outcome codes held in ExploreResult; NotFound is the first member, value zero.
''' </summary>
Public Enum ResultType
    NotFound
    WrongLocation
    WrongCollection
    WrongBookCase
    WrongBookShelf
    Repeate
    Complete
    [Error]
End Enum
