' Declares shared pieces of the CZelos partial class: a nested ImportItem that gathers timed
' entries, enums whose members are numbered from zero and named after the fields of bank, billing,
' contract, scheduling, mail, invoice, packet, payment, product and VAT records, delegate
' signatures for error, schema, progress and database-status notifications, and structures that
' hold scheduling and contract data. ImportItem keeps times with their item and link ids in three
' parallel lists and can build a Category text from its other fields. The structures nest into one
' another, so ContractEntry carries an ItemRecord and Placement carries a TimeEntry, and as value
' types they are copied whole on assignment.
Imports WelsaLio.Adv.Extensions
Imports WelsaLio.Adv.Objects
Imports WelsaLio.Adv.Routine
Imports WelsaLio.Db
Imports WelsaLio.Utils

Partial Public Class CZelos

    Partial Private NotInheritable Class ImportItem

        ''' <summary>
        ''' Times, ItemIds and LinkIds are parallel lists filled together by AddTime, so entry i of
        ''' each belongs to the same call and the three counts stay equal as long as no code adds to
        ''' or removes from one list alone.
        ''' </summary>
        Public Times As New List(Of Integer)
        Public ItemIds As New List(Of Integer)
        Public LinkIds As New List(Of Integer)
        ''' <summary>
        ''' The text fields start as String.Empty rather than Nothing, so a fresh item can have its
        ''' Length read or be compared without a Nothing check.
        ''' </summary>
        Public Description2 As String = String.Empty
        Public Title As String = String.Empty
        Public Reference As String = String.Empty
        Public Note2 As String = String.Empty
        Public Status2 As String = String.Empty
        Public Owner As String = String.Empty
        Public Category As String = String.Empty
        Public Subcategory As String = String.Empty
        Public Department As String = String.Empty
        Public IsActive As Boolean = False
        Public Remark As String = String.Empty

        Public Sub BuildCategory()
            ' Overwrites any earlier Category with Note2, Reference and the millisecond count of
            ' Duration joined with no separator, as the empty literals add nothing; CLng rounds to
            ' the nearest whole number and sends halves to the even one, so Note2 "N", Reference
            ' "R7" and 2500.5 ms give "NR72500", while 2500.6 ms gives "NR72501".
            Category = "" & Note2 & "" & Reference & "" & CStr(CLng(Duration.TotalMilliseconds))
        End Sub

        ''' <summary>
        ''' Records one timed entry: the TimeSpan is reduced to an Integer by the
        ''' ToIntegerHoursMinutes extension, and the item and link ids are stored at the same index
        ''' as that value.
        ''' </summary>
        Public Sub AddTime(time As TimeSpan, itemId As Integer, linkId As Integer)
            Dim hoursMinutes As Integer = time.ToIntegerHoursMinutes()
            ' The three Add calls must stay together and in this order of lists, because adding to
            ' only one would shift the pairing of every later index.
            Times.Add(hoursMinutes)
            ItemIds.Add(itemId)
            LinkIds.Add(linkId)
        End Sub

    End Class

#Region "Enum Fields"

    ''' <summary>
    ''' Each enum below numbers its members from 0 in declaration order, so Enum_Bank.ID is 0 and
    ''' Enum_Bank.Cab is 6; inserting or reordering a member renumbers every member after it and
    ''' changes the meaning of any stored value or index built on them.
    ''' </summary>
    Public Enum Enum_Bank
        ID
        Description
        Branch
        Address1
        Address2
        Abi
        Cab
    End Enum

    Public Enum Enum_BillBook
        ID
        IDContract
        IDPayment
        Date1
        Amount1
        Date2
        Amount2
        Description
        IDVat
        DocNr
        Status
        Type
        Closed
        DateIns
    End Enum

    Public Enum Enum_Companies
        ID
        IDCountry
        Name
        Lastname
        PIva
        Address1
        Address2
        ZipCode
        City
        Phone1
        Phone2
        Fax
        EMail
        CodFiscale
        Logo
        Note
        CreationDate
        ModifyDate
    End Enum

    Public Enum Enum_ContractAgents
        ID
        IDContract
        IDAgent
        Perc
        depAgent
    End Enum

    Public Enum Enum_ContractMail
        ID
        IDContract
        IDUser
        SendDate
        SendTo
        SendFrom
        SendCc
        Body
        Attachments
    End Enum

    Public Enum Enum_ContractScheduler
        ID
        IDParent
        ChildType
        Type
        ExtCode
        IDContract
        IDShow
        IDProduct
        IDDistrict
        Quantity
        DateFrom
        DateTo
        Material
        Priority
        IDAdvCategory
        CreationDate
        ModifyDate
        Note
        MatRotation
        IDSubCategory
        Description
        TimeRange
        Hide
        TimeStart
        TimeEnd
        QuantityOpt
        Free
        GenerationMode
    End Enum

    Public Enum Enum_ContractSchedulerDetail
        ID
        IDDistrict
        IDArea
        IDScheduler
        Days
        TimeType
        SubTimeType
        LstTime
        LstSets
        IDTemplate
        DailyRotation
        Result
    End Enum

    Public Enum Enum_ContractSchedulerValid
        ID
        IDScheduler
        Date1
    End Enum

    Public Enum Enum_ContractTime
        ID
        IDSchedulerDet
        Time
        ''' <summary>
        ''' The brackets allow Date as a member name even though it is a Visual Basic keyword;
        ''' callers still write Enum_ContractTime.Date.
        ''' </summary>
        [Date]
        IDCustomer
        IDAdvCategory
        IDMaterial
        IDArea
        IDContract
        Position
        Priority
        IDSubCategory
        DateOnAir
        LengthOnAir
        opttype
        IdScheduler
        Checkout
        Price
        IDProduct
        SellLength
        SellType
        Origin
    End Enum

    Public Enum Enum_CustomersMail
        ID
        IDCustomer
        IDUser
        SendDate
        SendTo
        SendFrom
        SendCc
        Body
        Attachments
        Subject
    End Enum

    Public Enum Enum_EMail
        ID
        IDUser
        SendDate
        SendTo
        SendFrom
        SendCc
        Body
        Attachments
        Group1
    End Enum

    Public Enum Enum_Invoices
        ID
        Nr
        Date1
        IDCustomer
        IDPayment
        IDBank
        IDAgent
        IDCompany
        Amount1
        Amount2
        Amount3
        Charge
        Closed
        Int_Note
        Pay_Note
        Type
    End Enum

    Public Enum Enum_InvoicesDet
        ID
        IDInvoice
        IDVat
        IDUnits
        IDBillBook
        Qty
        Description
        Amount1
        Amount2
        Discount
    End Enum

    Public Enum Enum_Packet
        ID
        Description
        DateStart
        DateEnd
        Note
    End Enum

    Public Enum Enum_PacketDetail
        ID
        ID_Packet
        ID_Product
        Quantity
    End Enum

    Public Enum Enum_Payment
        ID
        Description
        Rate
    End Enum

    Public Enum Enum_Products
        ID
        ExtCode
        Code
        Description
        idU
        PriceA
        PriceB
        PriceC
        idType
        idAdvType
        Val
        PBackground
        PFontColor
    End Enum

    Public Enum Enum_Vat
        ID
        Description
        Vat
    End Enum

#End Region

    ''' <summary>
    ''' Signatures for the class's notifications: the three progress delegates all carry a
    ''' modEnum.EnumProgressMode, progress amounts are Single, and schema changes report a current
    ''' step against a maximum step as Integers.
    ''' </summary>
    Public Delegate Sub _evErrorEventHandler(nFrom As modEnum.EnumFromOperation, sLog As String, Value As String)
    Public Delegate Sub _evModifySchemaEventHandler(iStep As Integer, iStepMax As Integer)
    Public Delegate Sub _evProgressEndEventHandler(Mode As modEnum.EnumProgressMode)
    Public Delegate Sub _evProgressEventHandler(Mode As modEnum.EnumProgressMode, iValue As Single)
    Public Delegate Sub _evProgressStartEventHandler(Mode As modEnum.EnumProgressMode, iValueMax As Single)
    Public Delegate Sub _evStatusDBEventHandler(Status As modEnum.EnumDBStatus)

#Region "Fields"

    ''' <summary>
    ''' Inside a Structure, Dim declares Public fields, so every member of these structures can be
    ''' read and written by any code that can see the structure; ItemRecord and ContractEntry are
    ''' Friend and visible across the assembly, while the others are Private to CZelos.
    ''' </summary>
    Friend Structure ItemRecord

        Dim ID As Long
        Dim DateIns As DateTime

        Dim IDScheduler As Integer
        Dim idMaterial As Integer

        Dim Color As Integer
        Dim FontColor As Integer

        Dim AdvType2 As Long

        Dim IdProduct As Integer
        Dim IdArea As Integer

        Dim IDTime As Long
        ''' <summary>
        ''' The Date fields hold the zero Date value and the numeric fields hold 0 until assigned,
        ''' so a zero id cannot by itself tell an unset record from a real one.
        ''' </summary>
        Dim DayDate As Date
        Dim DateStart As Date
        Dim IDPJ As Long
        Dim IDRisorsa As Integer
        Dim CtrCount As Integer
        Dim OrdinalState As Integer
        Dim iUserADVCategory As Integer
        Dim iUserADVCustomer As Integer
        Dim iUserADVSubCategory As Integer
        Dim CategoryCount As Integer
        Dim CustomerCount As Integer
        Dim SubcategoryCount As Integer
        Dim LengthUsed As Integer
        Dim NumberUsed As Integer
    End Structure

    Private Structure ContractRecord
        Dim Values As String
        Dim Kind As SegmentKind
        Dim StartDate As DateTime
        Dim EndDate As DateTime
    End Structure

    Private Structure FieldGroup
        ''' <summary>
        ''' lstData is an array reference and is Nothing in a new FieldGroup; copying a FieldGroup
        ''' copies only that reference, so both copies share the same ColumnValue elements.
        ''' </summary>
        Dim lstData() As ColumnValue
    End Structure

    Private Structure ItemKey
        Dim Id As Long
        Dim SchedulerId As Long
        Dim AreaId As Integer
        Dim MaterialId As Integer
        Dim Checked As Boolean
        Dim ContractId As Long
        Dim TimeID As Long
        Dim TimeValue As Long
        Dim RangeIndex As Integer
        Dim Index As Integer
        Dim SourceTime As Integer
        Dim Forced As Boolean
    End Structure

    Private Structure SlotRecord
        Dim Index As Integer
        Dim TimeId As Long
        Dim Id As Long
        Dim Count As Integer
    End Structure

    Private Structure DayRange
        Dim StartIndex As Integer
        Dim EndIndex As Integer
    End Structure

    Private Structure AreaDate
        Dim DayDate As DateTime
        Dim IDArea As Long
    End Structure

    Private Structure BestMatch
        Dim Index As Integer
        Dim FirstStart As Integer
        Dim Total As Integer
        Dim Gap1 As Integer
        Dim Gap2 As Integer
        Dim Gap3 As Integer
        Dim Gap4 As Integer
        Dim FirstSlot As Integer
        Dim SecondSlot As Integer
        Dim SecondStart As Integer
        Dim FirstDelta As Long
        Dim SecondDelta As Integer
    End Structure

    Private Structure TimeEntry
        Dim Classification As modStructure.S_ContractTime
        Dim IsInserted As Boolean
    End Structure

    ''' <summary>
    ''' Entry is a whole TimeEntry held by value, so each Placement carries its own copy of the
    ''' S_ContractTime data, and changing it does not touch the TimeEntry it was copied from.
    ''' </summary>
    Private Structure Placement
        Dim Entry As TimeEntry
        Dim Slot As Integer
        Dim Offset As Integer
        Dim MaterialId As Long
        Dim Order As Integer
        Dim SortIndex As Integer
    End Structure

    Private Structure ColumnValue
        Dim Code As String
        Dim Id As Integer
        Dim Description As String
        ''' <summary>
        ''' ObjData is typed Object, so a value type stored here is boxed, and unlike ImportItem's
        ''' text fields the strings of a new ColumnValue are Nothing.
        ''' </summary>
        Dim ObjData As Object
    End Structure

    Private Structure KeyValueRecord
        Dim Id As Long
        Dim Text As String
    End Structure

    Friend Structure ContractEntry

        ''' <summary>
        ''' Structure with data of the scheduler
        ''' </summary>
        Dim TimeSlot As modStructure.S_Times

        ''' <summary>
        ''' Structure with the programmation
        ''' </summary>
        Dim Detail As modStructure.S_TimesDetail

        ''' <summary>
        ''' Item is a nested structure, so reading ContractEntry.Item yields a copy; changing one of
        ''' its fields inside an array element works only when the element is addressed directly, as
        ''' in entries(i).Item.ID = x, and the same assignment through a List(Of ContractEntry)
        ''' indexer is not allowed.
        ''' </summary>
        Dim Item As ItemRecord

    End Structure

    ''' <summary>
    ''' The five array fields are Nothing in a new ContractSchedule, and copying the structure
    ''' shares these arrays rather than duplicating them, so an element changed through one copy is
    ''' seen through the other.
    ''' </summary>
    Private Structure ContractSchedule
        Dim SeekSettings As modStructure.S_TimeSeek
        Dim CustomerInfo As modStructure.S_Contract
        Dim Classification As modStructure.S_ContractScheduler
        Dim SchedulerValids() As modStructure.S_ContractSchedulerValid
        Dim SchedulerDetails() As modStructure.S_ContractSchedulerDetail
        Dim Materials() As modStructure.S_Materials
        Dim MaterialValidity() As modStructure.S_MaterialValid
    End Structure

#End Region

End Class
