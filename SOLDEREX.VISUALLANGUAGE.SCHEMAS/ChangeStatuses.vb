''' <summary>
''' Change state of a design item (DesignItem.ChangeStatus).
''' </summary>
Public Enum ChangeStatuses
    Unchanged
End Enum
