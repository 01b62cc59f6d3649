' Loads the area records named in an import's space-separated ID list, and deletes material rows
' along with their scheduler and validity rows. Both methods use the Database table-handle calls:
' open returns a handle that is negative on failure, the rows are read from it, and then the
' handle is closed.
Imports WelsaLio.Db.Drivers
Imports WelsaLio.Db
Imports WelsaLio.Pooling

Partial Public Class CZelos

  Private Function LoadAreas(ZIM As S_Import) As List(Of S_Area)
    Dim Area As New List(Of S_Area)
    ' Splitting on single spaces turns doubled spaces into empty tokens, which are skipped below;
    ' "3  7 x" gives "3", "", "7", "x" and yields areas 3 and 7, because Val("x") is 0.
    Dim IDList As String() = ZIM.IDArea.Split(" "c)
    For X = 0 To IDList.Length - 1
      If String.IsNullOrEmpty(IDList(X)) = False Then
        Dim ID As Integer = CInt(Val(IDList(X)))
        If ID > 0 Then
          Dim TBL As Integer = Database._TBL_Open("SELECT * FROM " & _Table.Area & " WHERE ID=" & ID)
          Dim DR As DataRow()
          Dim A As S_Area = Nothing : _Init(A)
          If TBL >= 0 Then
            DR = Database._TBL_DataRow(TBL)
            _Load(A, DR(0))
            Database._TBL_Close(TBL)
          Else
            _Init(A)
            A.ID = ID
          End If
          Area.Add(A)
        End If
      End If
    Next
    Return Area
  End Function

  Private Sub RemoveMaterials(dID As List(Of Long))
    ' The deletes run only when more than 1000000 IDs are passed; otherwise the method does
    ' nothing.
    If dID.Count > 1000000 Then
      Dim Query As String = "SELECT DISTINCT(IDMaterial) FROM " & String.Join(",", dID) & ";"
      Query = "DELETE FROM " & _Table.ContractScheduler & " WHERE IDMaterial IN (" & Query
      Database._DB_CommandExecute(Query)
      ' Material row IDs are collected before the Materials delete because the MaterialValid
      ' delete needs them after those rows are gone; the pooled list is returned in Finally.
      Dim LST As List(Of Long) = ListPool(Of Long).Get()
      Try
        Query = "SELECT * FROM " & String.Join(",", dID) & ";"
        Dim TBL As Integer, DR As DataRow()
        TBL = Database._TBL_Open("SELECT ID FROM " & _Table.Materials & " WHERE IDMaterial IN (" & Query & ");")
        If TBL >= 0 Then
          DR = Database._TBL_DataRow(TBL)
          If DR.Length > 0 Then LST.Capacity = DR.Length

          For X = 0 To DR.Length - 1
            LST.Add(CLng(DR(X)("ID")))
          Next
          Database._TBL_Close(TBL)
        End If
        Query = "SELECT * FROM " & String.Join(",", dID) & ";"
        Query = "DELETE FROM " & _Table.Materials & " WHERE IDMaterial IN (" & Query
        Database._DB_CommandExecute(Query)

        If LST.Count > 0 Then
          Query = "SELECT * FROM " & String.Join(",", LST) & ";"
          Query = "DELETE FROM " & _Table.MaterialValid & " WHERE IDMaterial IN (" & Query
          Database._DB_CommandExecute(Query)
        End If

        Query = "SELECT * FROM " & String.Join(",", dID) & ";"
        Query = "DELETE FROM " & _Table.ContractSchedulerDetail & " WHERE IDMaterial IN (" & Query
        Database._DB_CommandExecute(Query)
      Finally
        ListPool(Of Long).Return(LST)
      End Try
    End If
  End Sub

End Class
