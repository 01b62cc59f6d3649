''' <summary>
''' The export helpers that no partial file declared. The media manager's tables are named from
''' its prefix as _Table_InitName names Zelos's own.
''' </summary>
Partial Public Class CZelos

    Private Function MediaMgrTable(ByVal sPrefix As String) As String
        Return sPrefix & StringTable.GetString(2006601695) & "Media"
    End Function

    ''' <summary>
    ''' The query of the media manager's media rows.
    ''' </summary>
    Private Function ZelosGetAreasMediaMgrTable(ByVal FromMediaMgr As modEnum.EnumFromMediaManager, ByVal sPrefix As String) As String
        Return "SELECT * FROM " & MediaMgrTable(sPrefix)
    End Function

    ''' <summary>
    ''' The query of the media manager's rows for the given ids: all its rows, since the caller
    ''' finds each id among them (Array.Find) and values stay out of the SQL text.
    ''' </summary>
    Private Function BuildMediaQuery(ByVal FromMediaMgr As modEnum.EnumFromMediaManager, ByVal sPrefix As String, ByVal vIDs As HashSet(Of Long)) As String
        Return ZelosGetAreasMediaMgrTable(FromMediaMgr, sPrefix)
    End Function

    ''' <summary>
    ''' Puts the channel in front of the item's area, so areas of different channels stay apart.
    ''' </summary>
    Private Sub GetAreaFullName(ByVal oExport As S_Export, ByVal oItem As CExportItem)
        If String.IsNullOrEmpty(oExport.idChannel) OrElse String.IsNullOrEmpty(oItem.Area) Then Return
        If Not oItem.Area.StartsWith(oExport.idChannel) Then oItem.Area = oExport.idChannel & oItem.Area
    End Sub

    ''' <summary>
    ''' Moves each child item next to its parent: Before ones in front of it, After ones behind it,
    ''' Priority ones to the top. Children without their parent in the list stay where they are.
    ''' </summary>
    Private Sub _SortByChildType(ByVal vItems As List(Of CExportItem))
        Dim vChildren As New List(Of CExportItem)
        Dim iParent As Integer

        For Each oItem As CExportItem In vItems
            If oItem.ChildType <> modEnum.EnumContractSchedulerChildType.Normal AndAlso vItems.Exists(Function(p) p.ID = oItem.IDParent AndAlso p IsNot oItem) Then vChildren.Add(oItem)
        Next
        For Each oChild As CExportItem In vChildren
            vItems.Remove(oChild)
        Next

        For Each oChild As CExportItem In vChildren
            iParent = vItems.FindIndex(Function(p) p.ID = oChild.IDParent)
            Select Case oChild.ChildType
                Case modEnum.EnumContractSchedulerChildType.Before
                    vItems.Insert(iParent, oChild)
                Case modEnum.EnumContractSchedulerChildType.Priority
                    vItems.Insert(0, oChild)
                Case Else
                    vItems.Insert(iParent + 1, oChild)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Writes the exported areas, one section each, into the folder's area file.
    ''' </summary>
    Private Sub ZelosExportAreas(ByVal SaveFolder As String, ByVal ListAreas As List(Of S_Area))
        Using oConfig As New WelsaLio._Config.CConfig
            oConfig._FileName = IO.Path.Combine(SaveFolder, "Areas" & ModStructure2015._DefaultFileExt)
            oConfig._WhenWrite = WelsaLio._Config.EnumWhenWriteMode.Deferred
            For Each oArea As S_Area In ListAreas
                oConfig._Write(CStr(oArea.ID), "Code", oArea.Code)
                oConfig._Write(CStr(oArea.ID), "Name", oArea.Name)
                oConfig._Write(CStr(oArea.ID), "Channel", oArea.idChannel)
            Next
        End Using
    End Sub

End Class
