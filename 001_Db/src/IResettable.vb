''' <summary>
''' Single-member contract for types whose state is restored through Reset.
''' </summary>
Friend Interface IResettable

    Sub Reset()

End Interface
