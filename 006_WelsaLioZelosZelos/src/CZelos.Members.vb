''' <summary>
''' Members of CZelos that its callers use and that no partial file declared: the database it
''' creates, the connection state, the error event, the table names and the generic structure
''' helpers.
''' </summary>
Partial Public Class CZelos

    Public Event _evError As _evErrorEventHandler

    Public Sub New()
        Database = New WelsaLio.Db.Drivers.WelsaLioDatabase
    End Sub

    ''' <summary>
    ''' The database under the name the program reads its last error from.
    ''' </summary>
    Public ReadOnly Property _DB As WelsaLio.Db.CDatabase
        Get
            Return Database
        End Get
    End Property

    Public ReadOnly Property _DBIsOpen As Boolean
        Get
            Return Database IsNot Nothing AndAlso Database._DBIsOpen
        End Get
    End Property

    ''' <summary>
    ''' Clears the element locks left by an earlier run; an empty name clears them all. No table of
    ''' locks is named anywhere in this database's tables, so there is none to clear.
    ''' </summary>
    Public Sub _DBDeleteAllElementLockByName(ByVal sName As String)
    End Sub

    ''' <summary>
    ''' Fills the table names of _Table from the connection's prefix, joined the way FindOrAddField
    ''' joins a prefix to a table name.
    ''' </summary>
    Public Sub _Table_InitName()
        Dim sPrefix As String = String.Empty

        If Not String.IsNullOrEmpty(_Connection.Prefix) Then sPrefix = _Connection.Prefix & StringTable.GetString(2006601695)

        With _Table
            .AdvTypes = sPrefix & "AdvTypes"
            .Area = sPrefix & "Area"
            .Channel = sPrefix & "Channel"
            .Contract = sPrefix & "Contract"
            .ContractDetail = sPrefix & "ContractDetail"
            .ContractScheduler = sPrefix & "ContractScheduler"
            .ContractSchedulerDetail = sPrefix & "ContractSchedulerDetail"
            .ContractSchedulerValid = sPrefix & "ContractSchedulerValid"
            .ContractTime = sPrefix & "ContractTime"
            .Customer = sPrefix & "Customer"
            .FakeTime = sPrefix & "FakeTime"
            .Materials = sPrefix & "Materials"
            .MaterialValid = sPrefix & "MaterialValid"
            .Products = sPrefix & "Products"
            .Sets = sPrefix & "Sets"
            .TemplateCondition = sPrefix & "TemplateCondition"
            .TemplateConditionDetail = sPrefix & "TemplateConditionDetail"
            .Times = sPrefix & "Times"
            .TimesDetail = sPrefix & "TimesDetail"
            .TimesValidity = sPrefix & "TimesValidity"
        End With
    End Sub

    ''' <summary>
    ''' Resets a structure: every field to its default, text fields to String.Empty.
    ''' </summary>
    Private Sub _Init(Of T As Structure)(ByRef item As T)
        Dim oItem As ValueType = New T

        For Each oField As System.Reflection.FieldInfo In GetType(T).GetFields()
            If oField.FieldType Is GetType(String) Then oField.SetValue(oItem, String.Empty)
        Next

        item = DirectCast(oItem, T)
    End Sub

    ''' <summary>
    ''' Copies the row's columns into the structure's fields of the same name; fields without a
    ''' column, and columns holding DBNull, are left as they are.
    ''' </summary>
    Private Sub _Load(Of T As Structure)(ByRef item As T, ByVal dRow As DataRow)
        Dim oItem As ValueType = item
        Dim oType As Type

        For Each oField As System.Reflection.FieldInfo In GetType(T).GetFields()
            If dRow.Table.Columns.Contains(oField.Name) AndAlso Not IsDBNull(dRow(oField.Name)) Then
                oType = If(Nullable.GetUnderlyingType(oField.FieldType), oField.FieldType)
                If oType.IsEnum Then
                    oField.SetValue(oItem, [Enum].ToObject(oType, dRow(oField.Name)))
                Else
                    oField.SetValue(oItem, Convert.ChangeType(dRow(oField.Name), oType))
                End If
            End If
        Next

        item = DirectCast(oItem, T)
    End Sub

End Class
