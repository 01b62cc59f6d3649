''' <summary>
''' How many spots one scheduler detail asks for in an area, and from which set of times (TimeID,
''' 0 for none). A structure: CollectAreaSets adds one variable to its list again and again.
''' </summary>
Friend Structure SlotRequest
    Dim AreaId As Long
    Dim DetailIndex As Integer
    Dim Quantity As Integer
    Dim TimeID As Long
End Structure

Friend Interface IReleasable
    Sub Release()
End Interface
