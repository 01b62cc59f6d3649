Option Strict On
Option Explicit On

Imports WelsaLio.Zelos._Zelos
Imports System.ComponentModel


Namespace Global.WelsaLio.Zelos
    Public Enum ExportOrderingMode As Integer
        ConsiderAreas = 0
        IgnoreAreas = 1
        ConsiderAreasInverted = 2
    End Enum
End Namespace

'miscellaneous 
''' <summary>
''' Members of a module are reachable without the module name, so these enums are used as
''' _Zelos.EnumX.
''' </summary>
Public Module _
modEnum
    Public Enum EnumTimeSeekRange
        OnlyFirstDay = 0
        FromFirstDay
        FromSecondDay
        FromDate
        BeforeDate
        OptionalPeriod
        ' The command line's names for the ranges above.
        Manual = FromFirstDay
        Daily = FromSecondDay
        BackToDate = FromDate
    End Enum

    Public Enum EnumTimeSeekMode
        ''' <summary>
        ''' As the only member and zero, this is also the default for any unset value of this type.
        ''' </summary>
        BestTime = 0
        ' Other names for the same seek by date and time.
        DATE_TIME = BestTime
        Normal = BestTime
    End Enum

    Public Enum EnumImportMode
        Cnr = 0
        Cyraren
        File
    End Enum

    Public Enum EnumProgressMode
        [Import] = 0
        [Export]
    End Enum

    ''' <summary>
    ''' No member has an explicit value, so numbering runs from 0 and inserting a member shifts
    ''' every later value.
    ''' </summary>
    Public Enum EnumFromOperation
        OpenDB
        DBLockElement
        OpenTableLog
        OpenTableMessage
        [Export]
    End Enum

    Public Enum EnumFromMediaManager
        None = 0
        Empty = None
        Philo
        ExternalManager
    End Enum

    Public Enum EnumMaterialValidMode
        Exclude
        Include
        Replace
    End Enum

    Public Enum EnumTimeType As Integer
        None 'vuoto
        Locked 'bloccato
        Rotation 'rotazione
        Free 'libero
    End Enum

    Public Enum EnumContractSchedulerChildType
        Normal = 0
        Before = 1
        After = 2
        Priority = 3
    End Enum

    Public Enum EnumDBStatus
        Close = 0
        Opening = 1
        Open = 2
    End Enum

    Public Enum EnumTypeTemplateCondition
        Category
        Subcategory
        Customer
        Length_Used
        Length_Left
        Number_Used
        Number_Left
        Priority
        Distance
        MAX
    End Enum

End Module
