''' <summary>
''' The S_ structures of Zelos, written from their callers with the fields they use. A Namespace,
''' not a Module, so that the program can import it; the project imports it for the bare S_ names.
''' Fields that the program sets from whole numbers stay numeric.
''' </summary>
Namespace modStructure

    Public Structure S_Connection
        Public Type As Global.WelsaLio.Db.EnumType
        Public Server As String
        Public Schema As String
        Public Prefix As String
        Public User As String
        Public Pwd As String
        Public Port As Integer
        Public TimeOut As Integer
    End Structure

    ''' <summary>
    ''' AdvCategories.ReadAdvCategoryFromRecord returns this structure. When the row's IDAdvCategory
    ''' is missing, null or absent from the map, the result is a default category whose only set
    ''' field is ID. That ID is 0 when the column is missing or null.
    ''' </summary>
    Public Structure S_AdvCategory
        Public ID As Long
        Public Description As String
        ''' <summary>
        ''' AdvCategoryImportManager.Register keys categories by this code, ignoring case and
        ''' counting Nothing as empty text. So "ab" and "AB" share the first category registered
        ''' with either, and every category without a code shares one entry.
        ''' </summary>
        Public ExtCode As String
    End Structure

    Public Structure S_AdvTypes
        Public ID As Long
        Public bFlag_I As Boolean
        Public bFlag_O As Boolean
        Public bFlag_C As Boolean
    End Structure

    Public Structure S_SubCategory
        Public Description As String
    End Structure

    Public Structure S_Area
        ''' <summary>
        ''' AreaRowFilter.MatchesAreaId compares this with the AreaIdx column of an export row, read
        ''' through Val. A column holding the text "12" and one holding the number 12 both match ID
        ''' 12.
        ''' </summary>
        Public ID As Long
        Public Code As String
        Public Name As String
        ''' <summary>
        ''' AreaRowFilter.MatchesAreaIdCopy matches this against the ChannelIdx column of an export
        ''' row. Every area that shares the row's channel matches, not only the row's own area.
        ''' </summary>
        Public idChannel As Long
        Public CyrarenAreaId As Nullable(Of Guid)
    End Structure

    Public Structure S_Contract
        Public ID As Long
        Public IDCustomer As Long
        Public IDCustomer_Bil As Long
        Public [Alias] As String
        Public ContractNr As String
        ''' <summary>
        ''' ContractCodeFilter matches a contract against the one it holds by equality of this field
        ''' alone.
        ''' </summary>
        Public ExtCode As String
        Public CreationDate As Date
        Public DateStart As Date
        Public ModifyDate As Date
    End Structure

    Public Structure S_ContractDetail
        Public ID As Long
        Public IDArea As Long
        Public IDChannel As Long
        Public IDContract As Integer
        Public IDProduct As Integer
        Public IDShow As Integer
        Public Quantity As Integer
        Public DateStart As Date
        Public DateEnd As Date
        Public CreationDate As Date
    End Structure

    Public Structure S_ContractScheduler
        Public ID As Long
        Public IDContract As Integer
        Public IDProduct As Integer
        Public IDAdvCategory As Integer
        Public IDSubCategory As Integer
        Public Type As Integer
        Public Description As String
        ''' <summary>
        ''' ExtCodeFilter matches schedulers by equality of this field with its ExtCodeValue.
        ''' </summary>
        Public ExtCode As String
        Public Material As String
        ''' <summary>
        ''' Rotation text written with the separators and position codes kept in modConstants.
        ''' </summary>
        Public MatRotation As String
        Public TimeRange As String
        Public CreationDate As Date
        Public ModifyDate As Date
        Public DateFrom As Date
        Public DateTo As Date
        Public Priority As Long
        Public Quantity As Integer
        Public QuantityOpt As Integer
        Public Free As Integer
        Public GenerationMode As Integer
        Public TimeStart As Double
        Public TimeEnd As Double
    End Structure

    Public Structure S_ContractSchedulerDetail
        Public ID As Long
        Public IDScheduler As Long
        Public IDArea As Long
        Public IDDistrict As Integer
        Public IDTemplate As Long
        Public TimeType As Integer
        Public DailyRotation As Integer
        Public Days As String
        Public LstSets As String
        Public LstTime As String
        Public Result As String
    End Structure

    Public Structure S_ContractSchedulerValid
        Public DateFrom As Date
        Public DateTo As Date
        Public Pay As Integer
        Public Free As Double
    End Structure

    ''' <summary>
    ''' Written to the program's output file, so every public field stays XML-serialisable.
    ''' </summary>
    Public Structure S_ContractTime
        Public ID As Long
        Public [Date] As Date
        ''' <summary>
        ''' Struct_ContractTime.MatchesContractTime compares this with S_Times.ID, together with the
        ''' area id, so it holds the id of a times row and not a clock time.
        ''' </summary>
        Public Time As Long
        Public IDArea As Long
        Public IDSchedulerDet As Long
        Public IDMaterial As Long
        Public IDContract As Long
        Public IDCustomer As Long
        Public IDAdvCategory As Long
        Public IDSubCategory As Integer
        Public IDProduct As Integer
        Public Position As Integer
        Public Priority As Long
        Public _Order As Long
        Public Price As Integer
        Public SellLength As Long
        Public SellType As String
        Public opttype As Integer
    End Structure

    Public Structure S_Customer
        Public ID As Long
        Public ExtCode As String
        Public IntCode As String
        ''' <summary>
        ''' CustomerLastNameFilter matches a customer against the one it holds by comparing this
        ''' field with =.
        ''' </summary>
        Public Lastname As String
        Public CreationDate As Date
    End Structure

    Public Structure S_Export
        Public idChannel As String
        Public DaysNumber As Integer
        Public dDateFrom As Date
        Public FromMediaMgr As modEnum.EnumFromMediaManager
        Public oConnectionMediaMgr As S_Connection
        Public iCalculateEpisodes As Integer
        ''' <summary>
        ''' Holds an ExportSortMode value as a number: 0 is None, 1 is AreaChannel and 2 is
        ''' DateStart.
        ''' </summary>
        Public SortBy As Integer
        Public Release As Integer
        Public vPathSubst As String()
    End Structure

    Public Structure S_CyrarenImport
        Public ApiKey As String
        Public FutureDaysToExport As Integer
    End Structure

    Public Structure S_ImportMaterial
        Public Folder As String
        Public Extension As String
    End Structure

    Public Structure S_TimeTranslate
        Public Time_ImportMS As Long
        Public Time_ZelosMS As Long
    End Structure

    Public Structure S_Import
        Public Mode As modEnum.EnumImportMode
        Public FileOrFolder As String
        Public bIsFolder As Boolean
        Public bExpand As Boolean
        Public RemoveInitialZeros As Boolean
        Public dImportFrom As Date
        Public IDArea As String
        Public IDCustomer As Long
        Public BillingCustomerId As Long
        Public IDProduct As Integer
        Public Priority As Long
        Public Prefix_ExtCode As String
        Public CyrarenImport As Nullable(Of S_CyrarenImport)
        Public Material As S_ImportMaterial
        ''' <summary>
        ''' A reference field, so a new S_Import holds Nothing here until a list is assigned.
        ''' </summary>
        Public vTimeTranslate As List(Of S_TimeTranslate)
    End Structure

    Public Structure S_Materials
        Public ID As Long
        Public IDMaterial As Integer
        Public IDScheduler As Long
        Public Description As String
        Public ExtCode As String
        Public Link As String
        Public Duration As Double
        ''' <summary>
        ''' The 1-based position picks its code character from modConstants.ARR_NUMBER at Position -
        ''' 1. Position 1 gives "1" and 10 gives "A", and the 35 characters cover positions 1 to 35.
        ''' </summary>
        Public Position As Integer
    End Structure

    Public Structure S_MaterialValid
        Public IDMaterial As Long
        Public Valid As modEnum.EnumMaterialValidMode
        Public DateFrom As Date
        Public DateTo As Date
        Public Note As String
        Public IDExternal As Integer
        Public Link As String
        Public ExtCode As String
        Public Description As String
        Public Duration As Integer
    End Structure

    Public Structure S_Products
        Public ID As Integer
        Public idAdvType As Long
        Public idU As Integer
        Public Val As Integer
    End Structure

    Public Structure S_ResultDetail
        Public dDate As Date
        Public IDTime As Long
        Public Note As String
    End Structure

    Public Structure S_Sets
        Public ID As Integer
        Public Type As Integer
        Public ListDay As String
        Public ListTime As String
        Public TimeFrom As Double
        Public TimeTo As Double
    End Structure

    Public Structure S_Times
        Public ID As Long
        Public IDArea As Long
        Public IDValidita As Long
        Public TimeMS As Long
        ''' <summary>
        ''' Multiplied by 100000, this becomes the hhmmssfff number of modTime. "1530" gives
        ''' 153000000, which modTime._ToMillisecond turns into 15 * 3600000 + 30 * 60000 = 55800000
        ''' ms.
        ''' </summary>
        Public Times As String
    End Structure

    Public Structure S_TimesDetail
        Public IDTimes As Integer
        Public IDAdvType As Long
        Public IDValidity As Long
        Public Group1 As Integer
        Public NrMax As Integer
        Public LengthMax As Integer
    End Structure

    Public Structure S_TimesValidity
        Public ID As Long
        Public IDTimes As Long
        Public DateFrom As Date
        Public DateTo As Date
    End Structure

    Public Structure S_TimeSeek
        Public Mode As modEnum.EnumTimeSeekMode
        Public SeekRange As modEnum.EnumTimeSeekRange
        Public dFirstDateRecalculate As Date
        Public dDate As Date
        Public bSaveDB As Boolean
    End Structure

    Public Structure S_TimeSeek_CheckData
        Public Type As modEnum.EnumTypeTemplateCondition
        Public IDTemplate As Long
        Public bEnable As Boolean
        Public bViolation As Boolean
        Public Min As Long
        Public Max As Integer
    End Structure

    Public Structure S_TimeSeek_Check
        Public oData As S_TimeSeek_CheckData
        Public Value As Integer
    End Structure

    ''' <summary>
    ''' A media source of the media manager: its id and the folder its files are kept in.
    ''' </summary>
    Public Structure S_Source
        Public ID As Long
        Public Path As String

        ''' <summary>
        ''' Reads the id from the first column and the folder from the second; False when the row
        ''' holds no such values.
        ''' </summary>
        Public Shared Function TryConvertFromDataRow(ByVal dRow As DataRow, ByRef result As S_Source) As Boolean
            ' Any exception from a missing column or a value that cannot be converted is turned
            ' into a False result rather than passed to the caller.
            Try
                ' Convert.ToInt64 throws on DBNull and on non-numeric text, and parses numeric
                ' text. A Double is rounded to the nearest whole number with ties to even, so 12.5
                ' gives 12 and 13.5 gives 14.
                result.ID = Convert.ToInt64(dRow(0))
                ' Convert.ToString turns DBNull into an empty string, so a null second column
                ' still succeeds with an empty Path. Only a row with fewer than two columns fails
                ' here.
                result.Path = Convert.ToString(dRow(1))
                Return True
            Catch
                ' result is passed ByRef and filled field by field. When the second column is
                ' missing, the caller's ID has already been overwritten even though False is
                ' returned.
                Return False
            End Try
        End Function
    End Structure

End Namespace
