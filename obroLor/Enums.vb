' The enums the program's files use from SplitTimeG4 and SplittimeWisG4.LinkEnums (both imported
' project-wide). Where a value is saved as its number (ReaderMode, SelectedDisplayFormat, a
' distance's Status), the member order below is the saved format.

Namespace Global.SplitTimeG4

    ''' <summary>
    ''' Saved as its number in the readers file (ToSaveString / CInt(rStr(5))).
    ''' </summary>
    Public Enum ReaderModes
        All
        FS
        LS
        FS_LS
        FSorLS
    End Enum

    Public Enum ReaderTypes
        Unknown
        Elite
        Lite
        Octal
        Remote
    End Enum

    ''' <summary>
    ''' Saved by name; a number read back means 0 Laptimes, any other Cumulative.
    ''' </summary>
    Public Enum LapTypes
        Laptimes
        Cumulative
    End Enum

    Public Enum MessageState
        Info
        Warning
        NormalError
        CriticalError
        Debug
    End Enum

    Public Enum CheckPointType
        Start
        CheckPoint
        Finish
    End Enum

    Public Enum ContestantState
        Normal
        DNF
        DNS
        DQ
    End Enum

    Public Enum ResultState
        NotPassed
        Started
        Passed
        LapTooFast
        LapTooSlow
        DNF
        DNS
        DQ
    End Enum

    Public Enum CollpaseState
        Visibile
        Collapsed
        ViewExpanded
    End Enum

    Public Enum MessageIcons
        icInformation
        icError
        icQuestion
        icSaved
    End Enum

    Public Enum NewTagType
        Start
        Checkpoint
    End Enum

    Public Enum NewTagReceiver
        Contestant
        Distance
        StartTimes
        UnknownTags
    End Enum

    ''' <summary>
    ''' Saved as its number in the distances file. Started is 3, the number LoadDistances maps to
    ''' Started by name.
    ''' </summary>
    Public Enum DistanceState
        Inactive = 0
        ReadyToStart = 1
        Finished = 2
        Started = 3
    End Enum

    Public Enum enumSortOrderType
        OnBib
        OnResult
        OnWarnings
    End Enum

    Public Enum FullnameTypes
        FirstnameThenLastname
        LastnameCommaFirstname
    End Enum

End Namespace

Namespace Global.SplittimeWisG4.LinkEnums

    ''' <summary>
    ''' Saved as its number in the external clocks setting (field 6 of a lap counter).
    ''' </summary>
    Public Enum enumLapDisplayFormat
        BibFTimeLTime
        BibAndNettTime
        XAndBibAndLastname
        XAndBibAndFullname
        XAndLastName
        XAndFullName
        DistanceAndFullName
        XofYAndStartNumber
        DualRowWithDistance
        DualRowWithLapcounter
        DualRowWithCategory
        DualRowWithTotalDistance
        BibLastNameTime
        NettTimeAndLastName
        TimeLastName
        TimeBibLastName
    End Enum

    ''' <summary>
    ''' The numbers 0 to 2 are read back from the settings file.
    ''' </summary>
    Public Enum TimeDisplayFormats
        TwoDigitHour
        OneDigitHour
        NoHour
    End Enum

    Public Enum enumManufacturer
        NoneSelected
        BTB
        MicroTab
        Micrograph
    End Enum

    Public Enum enumDisplayType
        NoneSelected
        RaceClock
        Lapcounter
    End Enum

End Namespace
