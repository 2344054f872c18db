' Presents a native time-zone object through System.TimeZone. Each private getter calls a
' poomlib.dll export with the stored pointer, passes the HRESULT to Core.CheckHResult and converts
' the result, so every read reaches native code afresh. GetDaylightChanges builds the transition
' dates and delta from those getters, turning relative rules into dates with
' DateTimeFromRelativeDate. GetUtcOffset combines the base bias with the inherited
' IsDaylightSavingTime, which itself calls GetDaylightChanges. The wrapper owns the pointer from
' construction until Finalize releases it, and meanwhile keeps the OutlookApplication reference
' alive.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Poom.Internal
    ''' <summary>
    ''' Nothing is cached: every property read and every offset calculation goes back to the native
    ''' object.
    ''' </summary>
    Friend NotInheritable Class OutlookTimeZone
        Inherits TimeZone
        Implements IComWrapper

        ' References.
        Private myApplication As OutlookApplication


        ' Object self pointer.
        Private myITimeZone As IntPtr


        ' Public methods.

#Region "TimeZone overrides"

        ''' <summary>
        ''' One call makes up to thirteen native reads: DST support, the two absolute-date flags,
        ''' for each side either its date or its month, instance, mask and date, and both biases.
        ''' </summary>
        Public Overrides Function GetDaylightChanges(ByVal year As Integer) As System.Globalization.DaylightTime
            Dim start As DateTime = DateTime.MinValue
            Dim [end] As DateTime = DateTime.MinValue
            Dim delta As TimeSpan = TimeSpan.Zero

            ' Without DST support the result has MinValue start and end and a zero delta.
            If CoreSupportsDst Then
                ' An absolute date is used exactly as native code returns it, whatever its year; a
                ' relative rule is rebuilt for the requested year.
                If CoreIsDaylightAbsoluteDate Then
                    start = CoreDaylightDate
                Else
                    start = DateTimeFromRelativeDate(year, CoreDaylightMonthOfYear, CoreDaylightInstance, CoreDaylightDayOfWeekMask, CoreDaylightDate)
                End If

                If CoreIsStandardAbsoluteDate Then
                    [end] = CoreStandardDate
                Else
                    [end] = DateTimeFromRelativeDate(year, CoreStandardMonthOfYear, CoreStandardInstance, CoreStandardDayOfWeekMask, CoreStandardDate)
                End If

                ' The difference between DLT and STD bias below is already negative,
                ' so just negate this value to have correct result.
                Dim diff As TimeSpan = CoreDaylightBias.Subtract(CoreStandardBias)
                ' For example, a daylight bias of -60 and a standard bias of 0 give -60 minutes,
                ' which is negated to a delta of +1 hour.
                delta = diff.Negate
            End If

            Return New DaylightTime(start, [end], delta)
        End Function

        ''' <summary>
        ''' The base bias negated, plus the daylight delta when time falls in daylight time.
        ''' Example: a bias of 300 minutes gives -05:00, and -04:00 in summer with a delta of 1 hour.
        ''' </summary>
        Public Overrides Function GetUtcOffset(ByVal time As DateTime) As TimeSpan
            ' On this branch GetDaylightChanges runs twice: once inside the inherited
            ' IsDaylightSavingTime and once here to read Delta.
            If IsDaylightSavingTime(time) Then Return CoreBias.Negate.Add(GetDaylightChanges(time.Year).Delta)
            Return CoreBias.Negate
        End Function

#End Region

#Region "Relative date conversions"

        ''' <summary>
        ''' Resolves a rule such as "second Sunday of March" to a date in the given year, taking the
        ''' time of day from the time argument.
        ''' </summary>
        Private Function DateTimeFromRelativeDate(ByVal year As Integer, ByVal month As Integer, ByVal week As Integer, ByVal day As DaysOfWeek, ByVal time As DateTime) As DateTime
            ' A month outside 1 to 12 makes this constructor throw ArgumentOutOfRangeException.
            Dim firstDayOfMonth As New DateTime(year, month, 1, time.Hour, time.Minute, time.Second)
            Dim current As DateTime = firstDayOfMonth

            Dim i As Integer
            ' Scans for the first day of the month whose weekday equals the mask. A zero or
            ' multi-day mask never matches, which leaves current at the first day plus 30 days.
            For i = 0 To 30
                current = firstDayOfMonth.AddDays(i)
                If AreDaysEqualCore(current.DayOfWeek, day) Then Exit For
            Next i

            ' March 2024 begins on a Friday, so the first Sunday is the 3rd, and week 2 gives 3 +
            ' 7 = the 10th.
            If current.Day + (7 * (week - 1)) <= DateTime.DaysInMonth(year, month) Then
                current = current.AddDays(7 * (week - 1))
            Else
                ' An instance past the month's end falls back to the fourth occurrence. That is
                ' then the last one, because the first occurrence lies within days 1 to 7. For
                ' October 2024, week 5, Sunday: the first Sunday is the 6th, 6 + 28 exceeds 31, so
                ' the result is the 27th.
                current = current.AddDays(21)
            End If

            Return current
        End Function

        ''' <summary>
        ''' Bridges the zero-based System.DayOfWeek and the single-bit DaysOfWeek flags.
        ''' DayOfWeek.Monday (1) matches only DaysOfWeek.Monday (2), never a combined mask.
        ''' </summary>
        Private Function AreDaysEqualCore(ByVal day1 As System.DayOfWeek, ByVal day2 As DaysOfWeek) As Boolean
            Select Case day1
                Case DayOfWeek.Sunday
                    Return day2 = DaysOfWeek.Sunday
                Case DayOfWeek.Monday
                    Return day2 = DaysOfWeek.Monday
                Case DayOfWeek.Tuesday
                    Return day2 = DaysOfWeek.Tuesday
                Case DayOfWeek.Wednesday
                    Return day2 = DaysOfWeek.Wednesday
                Case DayOfWeek.Thursday
                    Return day2 = DaysOfWeek.Thursday
                Case DayOfWeek.Friday
                    Return day2 = DaysOfWeek.Friday
                Case DayOfWeek.Saturday
                    Return day2 = DaysOfWeek.Saturday
            End Select
        End Function

#End Region

#Region "Private getters"

#Region "Native calls"

        ''' <summary>
        ''' Every export takes the native self pointer, writes its value through the ByRef argument
        ''' and returns an HRESULT, which each getter passes to Core.CheckHResult before using the
        ''' value.
        ''' </summary>
        Private Declare Function ITimeZone_get_Bias Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plBias As Integer) As Integer

        Private Declare Function ITimeZone_get_SupportsDST Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pbSupportsDST As Integer) As Integer
        Private Declare Function ITimeZone_get_IsStandardAbsoluteDate Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pbIsStandardAbsoluteDate As Integer) As Integer
        Private Declare Function ITimeZone_get_IsDaylightAbsoluteDate Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pbIsDaylightAbsoluteDate As Integer) As Integer

        Private Declare Function ITimeZone_get_StandardDate Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pdaStandardDate As Double) As Integer
        Private Declare Function ITimeZone_get_StandardBias Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plStandardBias As Integer) As Integer
        ''' <summary>
        ''' The name exports hand back a native string pointer, which the callers free with
        ''' Core.SysFreeString after copying it.
        ''' </summary>
        Private Declare Function ITimeZone_get_StandardName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pbstrStandardName As IntPtr) As Integer
        Private Declare Function ITimeZone_get_StandardDayOfWeekMask Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plStandardDayOfWeekMask As Integer) As Integer
        Private Declare Function ITimeZone_get_StandardInstance Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plStandardInstance As Integer) As Integer
        Private Declare Function ITimeZone_get_StandardMonthOfYear Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plStandardMonthOfYear As Integer) As Integer

        Private Declare Function ITimeZone_get_DaylightDate Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pdaDaylightDate As Double) As Integer
        Private Declare Function ITimeZone_get_DaylightBias Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plDaylightBias As Integer) As Integer
        Private Declare Function ITimeZone_get_DaylightName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pbstrDaylightName As IntPtr) As Integer
        Private Declare Function ITimeZone_get_DaylightDayOfWeekMask Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plDaylightDayOfWeekMask As Integer) As Integer
        Private Declare Function ITimeZone_get_DaylightInstance Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plDaylightInstance As Integer) As Integer
        Private Declare Function ITimeZone_get_DaylightMonthOfYear Lib "poomlib.dll" (ByVal self As IntPtr, ByRef plDaylightMonthOfYear As Integer) As Integer


#End Region


        ''' <summary>
        ''' Bias values arrive in minutes, and TimeSpan.FromMinutes turns 60 into one hour; the
        ''' other bias getters follow the same pattern.
        ''' </summary>
        Private ReadOnly Property CoreBias() As TimeSpan
            Get
                Dim lBias As Integer = 0
                Core.CheckHResult(ITimeZone_get_Bias(ComPointer, lBias))
                Return TimeSpan.FromMinutes(lBias)
            End Get
        End Property


        ''' <summary>
        ''' The Boolean getters treat any nonzero native value as True through VariantBoolToBoolean.
        ''' </summary>
        Private ReadOnly Property CoreSupportsDst() As Boolean
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_SupportsDST(ComPointer, value))
                Return Core.VariantBoolToBoolean(value)
            End Get
        End Property

        Private ReadOnly Property CoreIsStandardAbsoluteDate() As Boolean
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_IsStandardAbsoluteDate(ComPointer, value))
                Return Core.VariantBoolToBoolean(value)
            End Get
        End Property

        Private ReadOnly Property CoreIsDaylightAbsoluteDate() As Boolean
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_IsDaylightAbsoluteDate(ComPointer, value))
                Return Core.VariantBoolToBoolean(value)
            End Get
        End Property

        ''' <summary>
        ''' Converted from an OLE date, so a DATE_NONE or -109205 value comes back as
        ''' DateTime.MinValue.
        ''' </summary>
        Private ReadOnly Property CoreStandardDate() As DateTime
            Get
                Dim oleDate As Double = 0.0#
                Core.CheckHResult(ITimeZone_get_StandardDate(ComPointer, oleDate))
                Return Core.OleDateToDateTime(oleDate)
            End Get
        End Property

        Private ReadOnly Property CoreStandardBias() As TimeSpan
            Get
                Dim lBias As Integer = 0
                Core.CheckHResult(ITimeZone_get_StandardBias(ComPointer, lBias))
                Return TimeSpan.FromMinutes(lBias)
            End Get
        End Property

        ''' <summary>
        ''' PtrToStringUni copies the text into a managed String before the Finally frees the native
        ''' buffer. The Finally also runs when CheckHResult throws.
        ''' </summary>
        Public Overrides ReadOnly Property StandardName() As String
            Get
                Dim result As String = String.Empty
                Dim ptr As IntPtr = IntPtr.Zero
                Try
                    Core.CheckHResult(ITimeZone_get_StandardName(ComPointer, ptr))
                    result = Marshal.PtrToStringUni(ptr)
                Finally
                    Core.SysFreeString(ptr)
                End Try

                Return result
            End Get
        End Property

        ''' <summary>
        ''' The raw mask is cast without checking; DateTimeFromRelativeDate only matches a mask with
        ''' a single day bit.
        ''' </summary>
        Private ReadOnly Property CoreStandardDayOfWeekMask() As DaysOfWeek
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_StandardDayOfWeekMask(ComPointer, value))
                Return CType(value, DaysOfWeek)
            End Get
        End Property

        ''' <summary>
        ''' Used as the week number in DateTimeFromRelativeDate: 1 is the first occurrence, and any
        ''' value too large for the month falls back to the fourth.
        ''' </summary>
        Private ReadOnly Property CoreStandardInstance() As Integer
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_StandardInstance(ComPointer, value))
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Passed straight to the DateTime constructor in DateTimeFromRelativeDate, so it must be
        ''' between 1 and 12.
        ''' </summary>
        Private ReadOnly Property CoreStandardMonthOfYear() As Integer
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_StandardMonthOfYear(ComPointer, value))
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Serves both as the absolute daylight start and, for relative rules, as the source of the
        ''' transition's time of day.
        ''' </summary>
        Private ReadOnly Property CoreDaylightDate() As DateTime
            Get
                Dim oleDate As Double = 0.0#
                Core.CheckHResult(ITimeZone_get_DaylightDate(ComPointer, oleDate))
                Return Core.OleDateToDateTime(oleDate)
            End Get
        End Property

        ''' <summary>
        ''' GetDaylightChanges subtracts CoreStandardBias from this value and negates the result to
        ''' get the daylight delta.
        ''' </summary>
        Public ReadOnly Property CoreDaylightBias() As TimeSpan
            Get
                Dim lBias As Integer = 0
                Core.CheckHResult(ITimeZone_get_DaylightBias(ComPointer, lBias))
                Return TimeSpan.FromMinutes(lBias)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same copy-then-free pattern as StandardName.
        ''' </summary>
        Public Overrides ReadOnly Property DaylightName() As String
            Get
                Dim result As String = String.Empty
                Dim ptr As IntPtr = IntPtr.Zero
                Try
                    Core.CheckHResult(ITimeZone_get_DaylightName(ComPointer, ptr))
                    result = Marshal.PtrToStringUni(ptr)
                Finally
                    Core.SysFreeString(ptr)
                End Try

                Return result
            End Get
        End Property

        Private ReadOnly Property CoreDaylightDayOfWeekMask() As DaysOfWeek
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_DaylightDayOfWeekMask(ComPointer, value))
                Return CType(value, DaysOfWeek)
            End Get
        End Property

        Private ReadOnly Property CoreDaylightInstance() As Integer
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_DaylightInstance(ComPointer, value))
                Return value
            End Get
        End Property

        Private ReadOnly Property CoreDaylightMonthOfYear() As Integer
            Get
                Dim value As Integer = 0
                Core.CheckHResult(ITimeZone_get_DaylightMonthOfYear(ComPointer, value))
                Return value
            End Get
        End Property


#End Region

#Region "Constructors and finalizer"

        ''' <summary>
        ''' Takes over the given native pointer, which Finalize later releases, so the caller must
        ''' not release it separately.
        ''' </summary>
        Friend Sub New(ByVal application As OutlookApplication, ByVal pITimeZone As IntPtr)
            ' Make sure reference to application root.
            myApplication = application

            ' Make sure object is allocated in native code.
            myITimeZone = pITimeZone
        End Sub

        ''' <summary>
        ''' Runs on the finalizer thread once the wrapper is unreachable and releases the pointer
        ''' taken over in the constructor.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Core.ReleaseComPtr(ComPointer)
            MyBase.Finalize()
        End Sub

#End Region

#Region "IComWrapper implementation"

        ''' <summary>
        ''' Although it is Private, code holding an IComWrapper reference can still read the pointer
        ''' through the interface.
        ''' </summary>
        Private ReadOnly Property ComPointer() As System.IntPtr Implements IComWrapper.ComPointer
            Get
                Return myITimeZone
            End Get
        End Property

#End Region

    End Class
End Namespace
