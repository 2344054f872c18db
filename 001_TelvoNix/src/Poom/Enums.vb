' Value sets for the item and folder APIs. The Flags enums combine as bit masks with Or; the
' others each hold one value, identified by its fixed integer.
Imports System

Namespace Poom

    Public Enum BusyStatus
        Free = 0
        Tentative = 1
        Busy = 2
        OutOfOffice = 3
    End Enum

    <Flags()> _
    Public Enum ReminderOptions
        Led = &H1
        Vibrate = &H2
        Dialog = &H4
        Sound = &H8
        Repeat = &H10
    End Enum

    Public Enum RecurrenceType
        Daily = 0
        Weekly = 1
        Monthly = 2
        MonthNth = 3
        Yearly = 5
        YearNth = 6
    End Enum

    ''' <summary>
    ''' Each day is its own bit, so Monday Or Wednesday is 10. OutlookTimeZone's relative date rules
    ''' match a mask only when it holds exactly one day bit.
    ''' </summary>
    <Flags()> _
    Public Enum DaysOfWeek
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
    End Enum

    Public Enum MeetingStatus
        NonMeeting = 0
        Meeting = 1
    End Enum

    Friend Enum DefaultFolder
        Calendar = 9
        Contacts = 10
        Tasks = 13
        Cities = 101
        Infrared = 102
    End Enum

    Public Enum FolderEventType
        ItemCreated
        ItemChanged
        ItemDeleted
    End Enum
End Namespace
