''' <summary>
''' Separators and codes of the material-rotation text (S_ContractScheduler.MatRotation) and of the
''' seek result details. REC_STRING and REC_DETAILSTRS are the separators FormatResultDetails
''' writes; ARR_NUMBER holds one code character for each 1-based material Position.
''' </summary>
Public Module modConstants

    Public Const REC_STRING As String = ":"
    Public Const REC_DETAILSTRS As String = "%SP%"
    Public Const REC_OPT As String = "|"
    Public Const REC_RULE As String = "#"
    Public Const ARR_NUMBER As String = "123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

End Module
