' Wraps a native recurrence-pattern interface pointer and its list of exceptions, reached through
' flat functions exported from poomlib.dll, and exposes them as typed .NET properties. Each getter
' calls a get_ export with the stored pointer, passes the returned code to Core.CheckHResult, and
' converts the raw integer or double. Each setter checks ranges and the current RecurrenceType
' before calling the matching put_ export. Many members read RecurrenceType first, so it must be
' set before type-specific fields such as DayOfMonth or Instance, or their setters throw.
' RecurrenceExceptionCollection presents the exception list as a read-only IList whose items are
' built on demand from indexed native calls, and both classes release their pointer in Finalize.
Imports System.Runtime.InteropServices
Imports TelvoNix.Poom.Internal

Namespace Poom
    ''' <summary>
    ''' Holds the owning application, the appointment the pattern belongs to, and the native pattern
    ''' pointer. A pattern built with no appointment is treated as a task's: time, duration,
    ''' exception and occurrence members then return empty values or throw NotSupportedException.
    ''' </summary>
    Public NotInheritable Class RecurrencePattern
        Implements IComWrapper

        ''' <summary>
        ''' Passed on to every Appointment and RecurrenceExceptionCollection this pattern creates,
        ''' so they share the same application.
        ''' </summary>
        Private myApplication As OutlookApplication
        ''' <summary>
        ''' May be Nothing; every time-related member tests it to decide whether the pattern belongs
        ''' to a task.
        ''' </summary>
        Private myAppointment As Appointment
        ''' <summary>
        ''' Native interface pointer, released in Finalize; all native calls pass it as their first
        ''' argument through ComPointer.
        ''' </summary>
        Private myIRecurrencePattern As IntPtr

        ''' <summary>
        ''' Friend, so instances come only from code in this assembly; the wrapper takes over the
        ''' pointer and releases it when finalized.
        ''' </summary>
        Friend Sub New(ByVal application As OutlookApplication, ByVal appointment As Appointment, ByVal pIRecurrencePattern As IntPtr)
            myApplication = application
            myAppointment = appointment
            myIRecurrencePattern = pIRecurrencePattern
        End Sub

        ''' <summary>
        ''' Each export takes the interface pointer as self, writes its result through a ByRef
        ''' argument, and returns an integer status that callers hand to Core.CheckHResult. Dates
        ''' cross as doubles, booleans as integers, durations as whole minutes.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_RecurrenceType( _
            ByVal self As IntPtr, ByRef plRecurrenceType As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_RecurrenceType( _
            ByVal self As IntPtr, ByVal lRecurrenceType As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_PatternStartDate( _
            ByVal self As IntPtr, ByRef pdaPatternStartDate As Double) As Integer
        End Function

        ''' <summary>
        ''' Unlike the integer setters, date setters pass the double ByRef. The argument is a
        ''' converted expression, so VB passes a temporary and the caller's value is unaffected.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_PatternStartDate( _
            ByVal self As IntPtr, ByRef daPatternStartDate As Double) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_PatternEndDate( _
            ByVal self As IntPtr, ByRef pdaPatternEndDate As Double) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_PatternEndDate( _
            ByVal self As IntPtr, ByRef daPatternEndDate As Double) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_NoEndDate( _
            ByVal self As IntPtr, ByRef pbNoEndDate As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_NoEndDate( _
            ByVal self As IntPtr, ByVal bNoEndDate As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_Occurrences( _
            ByVal self As IntPtr, ByRef plOccurrences As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_Occurrences( _
            ByVal self As IntPtr, ByVal lOccurrences As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_StartTime( _
            ByVal self As IntPtr, ByRef pdaStartTime As Double) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_StartTime( _
            ByVal self As IntPtr, ByRef daStartTime As Double) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_Duration( _
            ByVal self As IntPtr, ByRef plDuration As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_Duration( _
            ByVal self As IntPtr, ByVal lDuration As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_EndTime( _
            ByVal self As IntPtr, ByRef pdaEndTime As Double) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_EndTime( _
            ByVal self As IntPtr, ByRef daEndTime As Double) As Integer
        End Function

        ''' <summary>
        ''' Writes out a new interface pointer, which the Exceptions property hands to a
        ''' RecurrenceExceptionCollection that then releases it.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_Exceptions( _
            ByVal self As IntPtr, ByRef pIExceptions As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_Interval( _
            ByVal self As IntPtr, ByRef plInterval As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_Interval( _
            ByVal self As IntPtr, ByVal lInterval As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_DayOfWeekMask( _
            ByVal self As IntPtr, ByRef plDayOfWeekMask As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_DayOfWeekMask( _
            ByVal self As IntPtr, ByVal lDayOfWeekMask As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_DayOfMonth( _
            ByVal self As IntPtr, ByRef plDayOfMonth As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_DayOfMonth( _
            ByVal self As IntPtr, ByVal lDayOfMonth As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_Instance( _
            ByVal self As IntPtr, ByRef plInstance As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_Instance( _
            ByVal self As IntPtr, ByVal lInstance As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_get_MonthOfYear( _
            ByVal self As IntPtr, ByRef plMonthOfYear As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_put_MonthOfYear( _
            ByVal self As IntPtr, ByVal lMonthOfYear As Integer) As Integer
        End Function

        ''' <summary>
        ''' Takes the occurrence date ByRef and writes out a new appointment interface pointer for
        ''' that single occurrence.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IRecurrencePattern_GetOccurrence(ByVal self As IntPtr, ByRef [date] As Double, ByRef pmyAppointment As IntPtr) As Integer
        End Function

        Public Property RecurrenceType() As RecurrenceType
            Get
                Dim retval As Integer
                ' The raw integer is cast directly, so a value outside the enum still comes
                ' through; only CheckPropertiesCore's Case Else rejects it.
                Core.CheckHResult(IRecurrencePattern_get_RecurrenceType(Me.ComPointer, retval))
                Return CType(retval, RecurrenceType)
            End Get
            Set(ByVal Value As RecurrenceType)
                Core.CheckHResult(IRecurrencePattern_put_RecurrenceType(Me.ComPointer, CInt(Value)))
            End Set
        End Property

        Public Property PatternStartDate() As DateTime
            Get
                Dim retval As Double
                Core.CheckHResult(IRecurrencePattern_get_PatternStartDate(Me.ComPointer, retval))
                ' The native value is an OLE automation date (days as a double);
                ' Core.OleDateToDateTime turns it into a DateTime.
                Return Core.OleDateToDateTime(retval)
            End Get
            Set(ByVal Value As DateTime)
                Core.CheckHResult(IRecurrencePattern_put_PatternStartDate(Me.ComPointer, Core.DateTimeToOleDate(Value)))
            End Set
        End Property

        ''' <summary>
        ''' The getter first reads NoEndDate, an extra native call, and returns DateTime.MinValue
        ''' when the pattern has no end. CheckPropertiesCore treats MinValue as "no end date set".
        ''' </summary>
        Public Property PatternEndDate() As DateTime
            Get
                ' Per POOM behavior, when no end date pattern end date is invalid
                If Not NoEndDate Then
                    Dim retval As Double
                    Core.CheckHResult(IRecurrencePattern_get_PatternEndDate(Me.ComPointer, retval))
                    Return Core.OleDateToDateTime(retval)
                End If
                Return DateTime.MinValue
            End Get
            Set(ByVal Value As DateTime)
                ' The setter does not consult NoEndDate; the date is written whatever that flag
                ' holds.
                Core.CheckHResult(IRecurrencePattern_put_PatternEndDate(Me.ComPointer, Core.DateTimeToOleDate(Value)))
            End Set
        End Property

        Public Property NoEndDate() As Boolean
            Get
                Dim retval As Integer
                Core.CheckHResult(IRecurrencePattern_get_NoEndDate(Me.ComPointer, retval))
                ' The flag arrives as an integer and is turned into a Boolean by
                ' Core.VariantBoolToBoolean rather than by a plain CInt test.
                Return Core.VariantBoolToBoolean(retval)
            End Get
            Set(ByVal Value As Boolean)
                Core.CheckHResult(IRecurrencePattern_put_NoEndDate(Me.ComPointer, Core.BooleanToVariantBool(Value)))
            End Set
        End Property

        ''' <summary>
        ''' Returns 0 when NoEndDate is true. CheckPropertiesCore reads the count only when
        ''' NoEndDate is false, so this 0 never trips its range check.
        ''' </summary>
        Public Property Occurrences() As Integer
            Get
                ' Per POOM behavior, when no end date, occurrence is invalid
                If Not NoEndDate Then
                    Dim retval As Integer
                    Core.CheckHResult(IRecurrencePattern_get_Occurrences(Me.ComPointer, retval))
                    Return retval
                End If
                Return 0
            End Get
            Set(ByVal Value As Integer)
                ' Accepted range is 1 through 999 inclusive: 1 and 999 pass, 0 and 1000 throw
                ' before any native call.
                If Value < 1 Or Value > 999 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_PropertyOutOfRange", "Occurrences", 1, 999))
                End If
                Core.CheckHResult(IRecurrencePattern_put_Occurrences(Me.ComPointer, Value))
            End Set
        End Property

        ''' <summary>
        ''' For a task pattern the getter returns DateTime.MinValue and the setter throws. With
        ''' EndTime behaving the same way, the StartTime &gt; EndTime check in CheckPropertiesCore
        ''' compares MinValue with MinValue and passes.
        ''' </summary>
        Public Property StartTime() As DateTime
            Get
                ' Per POOM behavior, task ignore time
                If myAppointment Is Nothing Then Return DateTime.MinValue
                Dim retval As Double
                Core.CheckHResult(IRecurrencePattern_get_StartTime(Me.ComPointer, retval))
                Return Core.OleDateToDateTime(retval)
            End Get
            Set(ByVal Value As DateTime)
                If myAppointment Is Nothing Then
                    Throw New NotSupportedException(Core.GetExceptionString("Pattern_NotSupportedForTask", "StartTime"))
                End If
                Core.CheckHResult(IRecurrencePattern_put_StartTime(Me.ComPointer, Core.DateTimeToOleDate(Value)))
            End Set
        End Property

        ''' <summary>
        ''' The native side stores the duration as whole minutes, so sub-minute parts are lost on
        ''' write and reads always come back on a minute boundary.
        ''' </summary>
        Public Property Duration() As TimeSpan
            Get
                ' Per POOM behavior, task ignore time
                If myAppointment Is Nothing Then Return TimeSpan.Zero
                Dim retval As Integer
                Core.CheckHResult(IRecurrencePattern_get_Duration(Me.ComPointer, retval))
                ' Example: a stored 90 becomes a TimeSpan of 1 hour 30 minutes.
                Return TimeSpan.FromMinutes(retval)
            End Get
            Set(ByVal Value As TimeSpan)
                If myAppointment Is Nothing Then
                    Throw New NotSupportedException(Core.GetExceptionString("Pattern_NotSupportedForTask", "Duration"))
                End If
                ' Any negative span, even one tick, is rejected before conversion.
                If Value.Ticks < 0 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString( _
                        "Common_DurationNegative", "RecurrencePattern"))
                End If
                ' The limit is exclusive: 30 days 23:59 (44,639 minutes) passes, exactly 31 days
                ' throws. CInt then rounds TotalMinutes half to even, so 90 seconds (1.5) stores 2
                ' and 150 seconds (2.5) also stores 2.
                If Value.TotalDays >= 31.0# Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString( _
                        "Common_DurationOutOfRange", "RecurrencePattern"))
                End If
                ' Round to minutes
                Core.CheckHResult(IRecurrencePattern_put_Duration(Me.ComPointer, CInt(Value.TotalMinutes)))
            End Set
        End Property

        ''' <summary>
        ''' Mirrors StartTime: MinValue for a task pattern on read, NotSupportedException on write.
        ''' </summary>
        Public Property EndTime() As DateTime
            Get
                ' Per POOM behavior, task ignore time
                If myAppointment Is Nothing Then Return DateTime.MinValue
                Dim retval As Double
                Core.CheckHResult(IRecurrencePattern_get_EndTime(Me.ComPointer, retval))
                Return Core.OleDateToDateTime(retval)
            End Get
            Set(ByVal Value As DateTime)
                If myAppointment Is Nothing Then
                    Throw New NotSupportedException(Core.GetExceptionString("Pattern_NotSupportedForTask", "EndTime"))
                End If
                Core.CheckHResult(IRecurrencePattern_put_EndTime(Me.ComPointer, Core.DateTimeToOleDate(Value)))
            End Set
        End Property

        ''' <summary>
        ''' Each RecurrenceType reference in the test is a separate native read, so checking Yearly
        ''' and then YearNth can cost two calls.
        ''' </summary>
        Public Property Interval() As Integer
            Get
                ' Per POOM behavior, invalid for Yearly, YearNth
                If RecurrenceType = RecurrenceType.Yearly OrElse RecurrenceType = RecurrenceType.YearNth Then
                    ' Yearly and YearNth patterns always report 0, which is outside the 1–999
                    ' range the setter accepts for other types.
                    Return 0
                End If
                Dim retval As Integer
                Core.CheckHResult(IRecurrencePattern_get_Interval(Me.ComPointer, retval))
                Return retval
            End Get
            Set(ByVal Value As Integer)
                ' Per POOM behavior, invalid for Yearly, YearNth
                If RecurrenceType = RecurrenceType.Yearly OrElse RecurrenceType = RecurrenceType.YearNth Then
                    ' The message lists the four types for which Interval may be set.
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                        "Pattern_NotSupportedForThisState4", "Daily", "Monthly", "MonthNth", "Weekly"))
                End If
                ' Same 1–999 bounds as Occurrences; the type check runs first, so for a Yearly
                ' pattern an out-of-range value still gets InvalidOperationException.
                If Value < 1 Or Value > 999 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_PropertyOutOfRange", "Interval", 1, 999))
                End If
                Core.CheckHResult(IRecurrencePattern_put_Interval(Me.ComPointer, Value))
            End Set
        End Property

        ''' <summary>
        ''' Returns 0 for any type other than Weekly, MonthNth or YearNth. CheckPropertiesCore also
        ''' treats 0 as "no days chosen" for those three types.
        ''' </summary>
        Public Property DayOfWeekMask() As DaysOfWeek
            Get
                ' Per POOM behavior, valid only for Weekly, MonthNth, YearNth.
                If RecurrenceType <> RecurrenceType.MonthNth AndAlso _
                    RecurrenceType <> RecurrenceType.Weekly AndAlso _
                    RecurrenceType <> RecurrenceType.YearNth Then
                    ' Zero doubles as "not applicable" here and as "unset" in CheckPropertiesCore,
                    ' so the two cases cannot be told apart from this value.
                    Return CType(0, DaysOfWeek)
                End If
                Dim retval As Integer
                Core.CheckHResult(IRecurrencePattern_get_DayOfWeekMask(Me.ComPointer, retval))
                Return CType(retval, DaysOfWeek)
            End Get
            Set(ByVal Value As DaysOfWeek)
                ' Per POOM behavior, valid only for Weekly, MonthNth, YearNth.
                If RecurrenceType <> RecurrenceType.MonthNth AndAlso _
                    RecurrenceType <> RecurrenceType.Weekly AndAlso _
                    RecurrenceType <> RecurrenceType.YearNth Then
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                        "Pattern_NotSupportedForThisState3", "Weekly", "MonthNth", "YearNth"))
                End If
                ' No range or bit check is made on the mask; any DaysOfWeek value, including 0, is
                ' passed straight to the native setter.
                Core.CheckHResult(IRecurrencePattern_put_DayOfWeekMask(Me.ComPointer, Value))
            End Set
        End Property

        ''' <summary>
        ''' Returns 0 unless the type is Monthly or Yearly; for those two types CheckPropertiesCore
        ''' treats a 0 read from native code as missing data.
        ''' </summary>
        Public Property DayOfMonth() As Integer
            Get
                If RecurrenceType <> RecurrenceType.Monthly AndAlso _
                    RecurrenceType <> RecurrenceType.Yearly Then
                    Return 0
                End If
                Dim retval As Integer
                Core.CheckHResult(IRecurrencePattern_get_DayOfMonth(Me.ComPointer, retval))
                Return retval
            End Get
            Set(ByVal Value As Integer)
                ' Per POOM behavior, valid only for Monthly, Yearly.
                If RecurrenceType <> RecurrenceType.Monthly AndAlso _
                    RecurrenceType <> RecurrenceType.Yearly Then
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                        "Pattern_NotSupportedForThisState2", "Monthly", "Yearly"))
                End If
                ' The day is checked only against 1–31, not against MonthOfYear or the month
                ' length, so 31 with MonthOfYear 2 passes this check.
                If Value < 1 Or Value > 31 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString( _
                        "Common_PropertyOutOfRange", "DayOfMonth", 1, 31))
                End If
                Core.CheckHResult(IRecurrencePattern_put_DayOfMonth(Me.ComPointer, Value))
            End Set
        End Property

        ''' <summary>
        ''' The getter returns 0 outside MonthNth and YearNth; inside them CheckPropertiesCore
        ''' requires a nonzero native value.
        ''' </summary>
        Public Property Instance() As Integer
            Get
                ' Per POOM behavior, valid only for MonthNth, YearNth.
                If RecurrenceType <> RecurrenceType.MonthNth AndAlso _
                    RecurrenceType <> RecurrenceType.YearNth Then
                    Return 0
                End If
                Dim retval As Integer
                Core.CheckHResult(IRecurrencePattern_get_Instance(Me.ComPointer, retval))
                Return retval
            End Get
            Set(ByVal Value As Integer)
                ' Per POOM behavior, valid only for MonthNth, YearNth.
                If RecurrenceType <> RecurrenceType.MonthNth AndAlso _
                    RecurrenceType <> RecurrenceType.YearNth Then
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                        "Pattern_NotSupportedForThisState2", "MonthNth", "YearNth"))
                End If
                ' Accepted values are 1 through 5; 0 and 6 throw.
                If Value < 1 Or Value > 5 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString( _
                        "Common_PropertyOutOfRange", "Instance", 1, 5))
                End If
                Core.CheckHResult(IRecurrencePattern_put_Instance(Me.ComPointer, Value))
            End Set
        End Property

        ''' <summary>
        ''' Returns 0 for any type other than Yearly and YearNth. CheckPropertiesCore does not check
        ''' this field for any type.
        ''' </summary>
        Public Property MonthOfYear() As Integer
            Get
                ' Per POOM behavior, valid only for Yearly, YearNth.
                If RecurrenceType <> RecurrenceType.Yearly AndAlso _
                    RecurrenceType <> RecurrenceType.YearNth Then
                    Return 0
                End If
                Dim retval As Integer
                Core.CheckHResult(IRecurrencePattern_get_MonthOfYear(Me.ComPointer, retval))
                Return retval
            End Get
            Set(ByVal Value As Integer)
                ' Per POOM behavior, valid only only for Yearly, YearNth.
                If RecurrenceType <> RecurrenceType.Yearly AndAlso _
                    RecurrenceType <> RecurrenceType.YearNth Then
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                        "Pattern_NotSupportedForThisState2", "Yearly", "YearNth"))
                End If
                ' Accepted values are 1 through 12; the type check runs before this range check.
                If Value < 1 Or Value > 12 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString( _
                        "Common_PropertyOutOfRange", "MonthOfYear", 1, 12))
                End If
                Core.CheckHResult(IRecurrencePattern_put_MonthOfYear(Me.ComPointer, Value))
            End Set
        End Property

        ''' <summary>
        ''' The appointment's changed and deleted occurrences. A task's pattern has none.
        ''' </summary>
        Public ReadOnly Property Exceptions() As RecurrenceExceptionCollection
            Get
                ' Throws for a task pattern instead of returning an empty collection.
                If myAppointment Is Nothing Then
                    Throw New NotSupportedException(Core.GetExceptionString("Pattern_NotSupportedForTask", "Exceptions"))
                End If
                ' Each read of the property makes a fresh native call and returns a new collection
                ' wrapper with its own pointer to release.
                Dim pIExceptions As IntPtr = IntPtr.Zero
                Core.CheckHResult(IRecurrencePattern_get_Exceptions(Me.ComPointer, pIExceptions))
                ' The collection receives the same application and appointment, which it passes on
                ' to each RecurrenceException it builds.
                Return New RecurrenceExceptionCollection(myApplication, myAppointment, pIExceptions)
            End Get
        End Property

        ''' <summary>
        ''' The occurrence on the given date. Saving it records a changed occurrence, deleting it a
        ''' deleted one.
        ''' </summary>
        Public Function GetOccurrence(ByVal [date] As DateTime) As Appointment
            ' Like Exceptions, this requires an appointment-backed pattern.
            If myAppointment Is Nothing Then
                Throw New NotSupportedException(Core.GetExceptionString("Pattern_NotSupportedForTask", "GetOccurrence"))
            End If
            Dim pIAppointment As IntPtr = IntPtr.Zero
            Core.CheckHResult(IRecurrencePattern_GetOccurrence(Me.ComPointer, Core.DateTimeToOleDate([date]), pIAppointment))
            ' The returned Appointment takes the new native pointer together with the shared
            ' application.
            Return New Appointment(myApplication, pIAppointment)
        End Function

        ''' <summary>
        ''' Raises InvalidOperationException at the first inconsistency it finds. It checks the
        ''' start and end times, then the end date and occurrence count when the pattern has an end,
        ''' then the fields that the current RecurrenceType needs. Every property it reads may
        ''' itself make one or more native calls.
        ''' </summary>
        Friend Sub CheckPropertiesCore()
            ' For a task pattern both sides are MinValue, so this test never throws there.
            If StartTime > EndTime Then
                Throw New InvalidOperationException(Core.GetExceptionString( _
                    "Common_EndBeforeStart", "RecurrencePattern", "StartTime", "EndTime"))
            End If
            ' These checks run only when the pattern has an end. In that case both the end date
            ' and the occurrence count are read from native code, and the count must be valid even
            ' when an end date is set.
            If Not NoEndDate Then
                ' Per POOM behavior, if dates are set, the we do check the EndDate validity
                Dim endDate As DateTime = PatternEndDate
                ' An end date equal to MinValue is treated as unset, so the start/end comparison
                ' is skipped.
                If endDate <> DateTime.MinValue Then
                    If PatternStartDate > endDate Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Common_EndBeforeStart", "RecurrencePattern", "StartTime", "EndTime"))
                    End If
                End If
                ' Since NoEndDate is false here, the value comes from native code. An unset count
                ' such as 0 fails the 1–999 check, and so does 1000.
                Dim retval As Integer = Occurrences
                If retval < 1 OrElse retval > 999 Then
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                        "Common_PropertyOutOfRange", "RecurrencePattern.Occurences", 1, 999))
                End If
            End If
            ' Check property values as per RecurrenceType
            Select Case RecurrenceType()
                ' Each Case requires the fields that the getters return unchanged for that type.
                ' Daily needs nothing extra, while Weekly needs DayOfWeekMask, MonthNth needs
                ' DayOfWeekMask and Instance, and so on.
                Case RecurrenceType.Daily
                    ' No specific check needed
                Case RecurrenceType.Weekly
                    ' For Weekly the mask getter reads the native value, so 0 here means no
                    ' weekday bits are set.
                    If DayOfWeekMask = 0 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Pattern_InsufficientData", "DayOfWeekMask", "Weekly"))
                    End If
                Case RecurrenceType.Monthly
                    ' For Monthly the getter returns the native day, and 0 is taken as not set,
                    ' since the setter only writes 1–31.
                    If DayOfMonth = 0 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Pattern_InsufficientData", "DayOfMonth", "Monthly"))
                    End If
                Case RecurrenceType.MonthNth
                    If DayOfWeekMask = 0 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Pattern_InsufficientData", "DayOfWeekMask", "MonthNth"))
                    End If
                    ' Both the weekday mask and the Nth instance must be nonzero for a MonthNth
                    ' pattern; the mask is checked first.
                    If Instance = 0 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Pattern_InsufficientData", "Instance", "MonthNth"))
                    End If
                ' Yearly shares the DayOfMonth requirement with Monthly; MonthOfYear is not
                ' checked here.
                Case RecurrenceType.Yearly
                    If DayOfMonth = 0 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Pattern_InsufficientData", "DayOfMonth", "Yearly"))
                    End If
                ' Same two checks as MonthNth, in the same order.
                Case RecurrenceType.YearNth
                    If DayOfWeekMask = 0 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Pattern_InsufficientData", "DayOfWeekMask", "YearNth"))
                    End If
                    If Instance = 0 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Pattern_InsufficientData", "Instance", "YearNth"))
                    End If
                ' Any RecurrenceType value other than the six named ones, including casts of
                ' unknown native integers, ends here.
                Case Else
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                        "Pattern_NoRecurrenceType"))
            End Select
        End Sub

        ''' <summary>
        ''' Private, but because it implements IComWrapper.ComPointer, code holding the object as
        ''' IComWrapper can read the raw pointer.
        ''' </summary>
        Private ReadOnly Property ComPointer() As IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIRecurrencePattern
            End Get
        End Property

        ''' <summary>
        ''' There is no Dispose, so the native pointer is released only when the garbage collector
        ''' finalizes this wrapper.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Core.ReleaseComPtr(Me.ComPointer)
        End Sub

    End Class

    Public NotInheritable Partial Class RecurrenceExceptionCollection
        Implements IComWrapper, IList

        ''' <summary>
        ''' Passed to every RecurrenceException this collection creates and exposed through
        ''' Application.
        ''' </summary>
        Private theApplication As OutlookApplication
        ''' <summary>
        ''' The appointment whose exceptions these are, passed on to each RecurrenceException item.
        ''' </summary>
        Private myAppointmentItem As Appointment
        ''' <summary>
        ''' Native exceptions-list pointer from IRecurrencePattern_get_Exceptions, released in
        ''' Finalize.
        ''' </summary>
        Private myIExceptions As IntPtr

        ''' <summary>
        ''' Friend, so instances come only from this assembly, in the code shown from
        ''' RecurrencePattern.Exceptions.
        ''' </summary>
        Friend Sub New(ByVal application As OutlookApplication, ByVal appointment As Appointment, ByVal pIExceptions As IntPtr)
            theApplication = application
            myAppointmentItem = appointment
            myIExceptions = pIExceptions
        End Sub

        Public ReadOnly Property Application() As OutlookApplication
            Get
                Return theApplication
            End Get
        End Property

        ''' <summary>
        ''' Returns the number of exceptions through rnCount and a status code checked by
        ''' Core.CheckHResult.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IExceptions_get_Count( _
            ByVal pIException As IntPtr, ByRef rnCount As Integer) As Integer
        End Function

        ''' <summary>
        ''' The count is not cached: every read calls native code, and Item, the enumerator, CopyTo,
        ''' Contains and IndexOf all read it again.
        ''' </summary>
        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Dim retval As Integer
                Core.CheckHResult(IExceptions_get_Count(Me.ComPointer, retval))
                Return retval
            End Get
        End Property

        ''' <summary>
        ''' Writes out a new interface pointer for the item at the given zero-based index.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Private Shared Function IExceptions_Item( _
            ByVal pIException As IntPtr, ByVal iIndex As Integer, ByRef rpIException As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' The bounds check uses a live Count. With 3 exceptions, indexes 0 to 2 reach native code
        ''' and 3 or -1 throws ArgumentOutOfRangeException first.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As RecurrenceException
            Get
                If index < 0 OrElse index >= Me.Count Then Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_IndexOutOfBounds"))
                Dim pIException As IntPtr = IntPtr.Zero
                Core.CheckHResult(IExceptions_Item(Me.ComPointer, index, pIException))
                ' Each read builds a new RecurrenceException wrapper, so reading the same index
                ' twice gives two distinct objects.
                Return New RecurrenceException(theApplication, myAppointmentItem, pIException)
            End Get
        End Property

        ''' <summary>
        ''' Private, but reachable through IComWrapper like the pattern's ComPointer.
        ''' </summary>
        Private ReadOnly Property ComPointer() As System.IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIExceptions
            End Get
        End Property

        ''' <summary>
        ''' Releases the exceptions-list pointer when the wrapper is finalized; the item wrappers
        ''' hold their own pointers.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Core.ReleaseComPtr(Me.ComPointer)
        End Sub

        ''' <summary>
        ''' Walks the collection by index: the position starts at -1, MoveNext advances it, and
        ''' Current fetches the item through the collection's indexer.
        ''' </summary>
        Private NotInheritable Class AppointmentExceptionEnumerator
            Implements IEnumerator

            Private iCollection As RecurrenceExceptionCollection
            Private iCurrentIndex As Integer

            Public Sub New(ByVal itemCollection As RecurrenceExceptionCollection)
                iCollection = itemCollection
                Reset()
            End Sub

            ''' <summary>
            ''' Reading Current before the first MoveNext or after MoveNext has returned False
            ''' passes an out-of-range index to Item, which throws ArgumentOutOfRangeException.
            ''' </summary>
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return iCollection(iCurrentIndex)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' The index is compared against a fresh Count on each step, so a change in the
                ' native list during enumeration changes where the loop stops.
                iCurrentIndex += 1
                If iCurrentIndex < iCollection.Count Then Return True
                Return False
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                ' -1 places the enumerator before the first item, so the first MoveNext moves to
                ' index 0.
                iCurrentIndex = -1
            End Sub
        End Class

#Region "IEnumerable Interface Implementation"
        ''' <summary>
        ''' Implemented privately, so For Each works through IEnumerable, and each call starts a new
        ''' enumerator positioned before the first item.
        ''' </summary>
        Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New AppointmentExceptionEnumerator(Me)
        End Function
#End Region

#Region "IList Interface Implementation"
        ''' <summary>
        ''' The checks run in the order shown, and the first failure throws. Example: with Count 2
        ''' and a length-5 array, index 3 passes since 2 is not more than 5 - 3, and items land at 3
        ''' and 4, while index 4 fails the space check.
        ''' </summary>
        Private Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            If array Is Nothing Then
                Throw New ArgumentNullException("array")
            ElseIf index < 0 Then
                Throw New ArgumentOutOfRangeException("Index must be equal to or greater than zero.")
            ElseIf array.Rank() > 1 Then
                Throw New ArgumentException("Array must have single dimension.")
            ElseIf index >= array.Length() Then
                Throw New ArgumentException("Index must be lesser than array length.")
            ElseIf Me.Count > array.Length() - index Then
                Throw New ArgumentException("No enough space in the array.")
            End If
            ' Copies fresh wrappers from Item one by one, so each element costs a native call plus
            ' a Count read.
            For dataIndex As Integer = 0 To Me.Count - 1
                array.SetValue(Me.Item(dataIndex), index + dataIndex)
            Next
        End Sub

        ''' <summary>
        ''' No locking is done, so the collection reports itself as unsynchronized.
        ''' </summary>
        Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing instead of a lock object.
        ''' </summary>
        Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Add, Clear, Insert, Remove, RemoveAt and the IList_Item setter all throw
        ''' NotSupportedException, matching IsFixedSize and IsReadOnly both returning True.
        ''' </summary>
        Private Function IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Throw New NotSupportedException()
        End Function

        Private Overloads Sub IList_Clear() Implements System.Collections.IList.Clear
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' A linear scan that calls Equals on each newly built item with the given value, so the
        ''' result depends on how RecurrenceException implements Equals.
        ''' </summary>
        Private Overloads Function IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            For dataIndex As Integer = 0 To Me.Count - 1
                If Me.Item(dataIndex).Equals(value) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Same scan as Contains; returns the first matching index, or -1 when nothing matches,
        ''' including when the list is empty.
        ''' </summary>
        Private Overloads Function IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            For dataIndex As Integer = 0 To Me.Count - 1
                If Me.Item(dataIndex).Equals(value) Then
                    Return dataIndex
                End If
            Next
            Return -1
        End Function

        Private Overloads Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Reports a fixed size because the list cannot be changed through this interface.
        ''' </summary>
        Private ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Reports read-only for the same reason; exceptions cannot be added or removed through
        ''' IList.
        ''' </summary>
        Private ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The untyped getter goes through the typed Item, so it has the same bounds check and also
        ''' returns a fresh wrapper.
        ''' </summary>
        Private Overloads Property IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
            Get
                Return Me.Item(index)
            End Get
            Set(ByVal Value As Object)
                Throw New NotSupportedException
            End Set
        End Property

        ''' <summary>
        ''' Removal by value is refused like every other IList change.
        ''' </summary>
        Private Overloads Sub IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Removal by index is refused as well.
        ''' </summary>
        Private Overloads Sub IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            Throw New NotSupportedException()
        End Sub
#End Region

    End Class

End Namespace
