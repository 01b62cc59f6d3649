''' <summary>
''' The column positions of a row of the export query (BuildExportQuery) and the text put around
''' a certificate. The query is hidden, so the positions follow the order of its fields as the
''' export reads them.
''' </summary>
Public Module modClasses

    Friend NotInheritable Class CExportRules
        Public Const IIdx As Integer = 0
        Public Const takenTypeIdx As Integer = 1
        Public Const idxAdvCode As Integer = 2
        Public Const nationalCodeIdx As Integer = 3
        Public Const durationIdx As Integer = 4
        Public Const idxSecond As Integer = 5
        Public Const idxMinute As Integer = 6
        Public Const ChannelIdx As Integer = 7
        Public Const AreaIdx As Integer = 8
        Public Const idxLastSpot As Integer = 9
        Public Const idxAdvID As Integer = 10
        Public Const idxIdentifier As Integer = 11
        Public Const idxParent As Integer = 12
        Public Const idxChildType As Integer = 13
        Public Const idxType As Integer = 14
        Public Const idxPriority As Integer = 15
        Public Const idxPosition As Integer = 16
        Public Const idxCustomerLastName As Integer = 17
        Public Const idxLink As Integer = 18
        Public Const highPriority_Index As Integer = 19
        Public Const certificateInfix As String = ""
        Public Const certificateSuffix As String = ""
    End Class

End Module

''' <summary>
''' The media columns of a media-manager row: FieldsMedia(n) is the column of TableMedia n, named
''' as the member.
''' </summary>
Public Module modRTFieldsDef

    Public Enum TableMedia
        c_sMediaGuid
        c_sMediaGuidClassic
        c_sMediaScenario
        c_sMediaName
        c_sMediaTitle
        c_sMediaSpotFilename
        c_sMediaSpotAudio
        c_sMediaDescription
        c_sMediaSource
        c_sMediaCode
        c_sMediaSpot
        c_sMediaPassword
        c_sMediaMarktime
        c_sMediaMarkTimeOut
        c_sMediaMixtime
        c_sMediaImage
        c_sMediaVolume
        c_sMediaCopyr1
        c_sMediaCopyr2
        c_sMediaCopyr3
        c_sMediaCopyr4
        c_sMediaCopyr5
        c_sMediaNoVideo
        c_sMediaIgnoreMark
    End Enum

    Public ReadOnly FieldsMedia As String() = [Enum].GetNames(GetType(TableMedia))

End Module

Public Module modMysql

    Friend NotInheritable Class ExportLine
        Public Const FILEOUT_AUDIO_EXTENSION As String = ".wav"
    End Class

End Module

Public Module ModStructure2015

    ''' <summary>
    ''' The extension of the daily export files.
    ''' </summary>
    Public Const _DefaultFileExt As String = ".txt"

End Module

''' <summary>
''' S_Export.SortBy: the order of the rows read for the export.
''' </summary>
Public Enum ExportSortMode
    None = 0
    AreaChannel = 1
    DateStart = 2
End Enum

Friend NotInheritable Class WindowsPath

    ''' <summary>
    ''' True for a path with a root in Windows or in Unix form: \x, C:\x, C:x or /x.
    ''' </summary>
    Public Shared Function IsPathRooted(ByVal path As String) As Boolean
        If String.IsNullOrEmpty(path) Then Return False
        If path.StartsWith("\") OrElse path.StartsWith("/") Then Return True
        Return path.Length >= 2 AndAlso Char.IsLetter(path(0)) AndAlso path(1) = ":"c
    End Function

End Class

Friend NotInheritable Class StringsExt

    ''' <summary>
    ''' The value with the suffix added at its end, unless it already ends with it or is empty.
    ''' </summary>
    Public Shared Function AddAtEndIf(ByVal value As String, ByVal suffix As String) As String
        If String.IsNullOrEmpty(value) OrElse String.IsNullOrEmpty(suffix) OrElse value.EndsWith(suffix) Then Return value
        Return value & suffix
    End Function

End Class

''' <summary>
''' The advertising categories and subcategories by id. No table of them is named among the
''' database's tables, so the maps start empty.
''' </summary>
Friend NotInheritable Class AdvCategories

    Public Shared Function GetCategoriesDescrMap(ByVal owner As CZelos) As Dictionary(Of Long, S_AdvCategory)
        Return New Dictionary(Of Long, S_AdvCategory)
    End Function

    Public Shared Function GetSubCategoriesDescrMap(ByVal owner As CZelos) As Dictionary(Of Long, S_SubCategory)
        Return New Dictionary(Of Long, S_SubCategory)
    End Function

    ''' <summary>
    ''' The category of the row's IDAdvCategory, or an empty one with that id when it is unknown.
    ''' </summary>
    Public Shared Function ReadAdvCategoryFromRecord(ByVal dRow As DataRow, ByVal categories As Dictionary(Of Long, S_AdvCategory)) As S_AdvCategory
        Dim oCategory As S_AdvCategory = Nothing
        Dim lID As Long

        If dRow.Table.Columns.Contains("IDAdvCategory") AndAlso Not IsDBNull(dRow("IDAdvCategory")) Then lID = CLng(dRow("IDAdvCategory"))
        If Not categories.TryGetValue(lID, oCategory) Then oCategory.ID = lID
        Return oCategory
    End Function

End Class

Friend Class ComparerHolder
    Public Settings As ExportSettings

    Public Sub New(ByVal other As ComparerHolder)
        If other IsNot Nothing Then Settings = other.Settings
    End Sub
End Class

Friend Class GroupKeyMatcher
    Public Holder As ComparerHolder
    Public CurrentKey As CZelos.ExportGroup

    Public Sub New(ByVal other As GroupKeyMatcher)
        If other IsNot Nothing Then
            Holder = other.Holder
            CurrentKey = other.CurrentKey
        End If
    End Sub

    Public Function EqualsItem(ByVal group As CZelos.ExportGroup) As Boolean
        Return Holder.Settings.Equals(group, CurrentKey)
    End Function
End Class

''' <summary>
''' The state BuildExportItems matches rows and groups with: Id is the id looked for in the first
''' column of a material or source row.
''' </summary>
Friend Class ExportMatchState
    Public Comparer As ExportSettings
    Public CurrentGroup As CZelos.ExportGroup
    Public Id As Long

    Public Function MatchesId(ByVal dRow As DataRow) As Boolean
        Return CLng(Val(dRow(0))) = Id
    End Function

    Public Function MatchesAltId(ByVal dRow As DataRow) As Boolean
        Return CLng(Val(dRow(0))) = Id
    End Function

    Public Function MatchesItem(ByVal group As CZelos.ExportGroup) As Boolean
        Return Comparer.Equals(group, CurrentGroup)
    End Function
End Class

''' <summary>
''' The row of an export query, matched against the areas by area and by channel.
''' </summary>
Friend Class AreaRowFilter
    Public AreaRow As DataRow

    Public Function MatchesAreaId(ByVal area As S_Area) As Boolean
        Return area.ID = CLng(Val(AreaRow(modClasses.CExportRules.AreaIdx)))
    End Function

    Public Function MatchesAreaIdCopy(ByVal area As S_Area) As Boolean
        Return area.idChannel = CLng(Val(AreaRow(modClasses.CExportRules.ChannelIdx)))
    End Function
End Class

''' <summary>
''' A media-manager row whose first column holds RowKey.
''' </summary>
Friend Class RowFilter
    Public RowKey As Long

    Public Function MatchesRowKey(ByVal dRow As DataRow) As Boolean
        Return CLng(Val(dRow(0))) = RowKey
    End Function
End Class
