' A data adapter bound to one QueryResult. Its Update accepts only that result's own DataSet and
' answers with the result's count.
Imports System.Data.Common

Friend NotInheritable Class GuardedDataAdapter
    Inherits DbDataAdapter

    Private ReadOnly _result As QueryResult

    Public Sub New(result As QueryResult)
        _result = result
    End Sub

    Public Overrides Function Update(ds As DataSet) As Integer
        ' Any DataSet other than the one owned by the bound result is rejected, by reference.
        If ds IsNot _result.GetDataSet() Then
            Throw New InvalidOperationException(ErrorMessages.GetText(1033733688))
        End If
        Return _result.RunCount()
    End Function

End Class
