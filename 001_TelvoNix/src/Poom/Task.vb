' Wraps a native task item from poomlib.dll as an OutlookItem. Every property getter and setter
' forwards to a flat exported function that takes the item's ComPointer and returns an HRESULT,
' which Core.CheckHResult turns into an exception. Strings come back as native buffers that are
' copied and then released, dates travel as Doubles converted by Core, and flags travel as
' Integers. Nothing is cached in managed code, so each read is a fresh native call. Save reads
' StartDate, DueDate and ReminderTime back, checks how they relate and checks any recurrence
' pattern before the native save runs.
Imports System
Imports System.Runtime.InteropServices
Imports TelvoNix.Poom.Internal

Namespace Poom
    ''' <summary>
    ''' Represents a task item exists in Outlook
    ''' </summary>
    Partial Public NotInheritable Class Task
        Inherits OutlookItem

#Region "Win32 API Declares"

        ''' <summary>
        ''' String getters return a native buffer through the ByRef IntPtr. The properties copy the
        ''' characters out and then release the buffer with Core.SysFreeString, so the returned
        ''' managed string never refers to native memory.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_Subject(ByVal self As IntPtr, ByRef pbstrSubject As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' String setters pass the value ByVal as LPWStr, a pointer to its UTF-16 characters.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_Subject(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal bstrSubject As String) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_Categories(ByVal self As IntPtr, ByRef pbstrCategories As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_Categories(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal bstrCategories As String) As Integer
        End Function

        ''' <summary>
        ''' Date functions exchange a Double that the properties convert with Core.OleDateToDateTime
        ''' and Core.DateTimeToOleDate. The setters also take the Double ByRef, so the native side
        ''' receives the address of a temporary value.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_StartDate(ByVal self As IntPtr, ByRef pdaStartDate As Double) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_StartDate(ByVal self As IntPtr, ByRef daStartDate As Double) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_DueDate(ByVal self As IntPtr, ByRef pdaDueDate As Double) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_DueDate(ByVal self As IntPtr, ByRef daDueDate As Double) As Integer
        End Function

        ''' <summary>
        ''' There is only a getter for the completion date. The DateCompleted property calls it only
        ''' after Complete reports True.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_DateCompleted(ByVal self As IntPtr, ByRef pdaDateCompleted As Double) As Integer
        End Function

        ''' <summary>
        ''' Importance, Sensitivity and ReminderOptions cross as plain Integers, and the properties
        ''' cast them to and from their enums.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_Importance(ByVal self As IntPtr, ByRef plImportance As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_Importance(ByVal self As IntPtr, ByVal lImportance As Integer) As Integer
        End Function

        ''' <summary>
        ''' Boolean flags cross as Integers, and the properties convert them with
        ''' Core.VariantBoolToBoolean and Core.BooleanToVariantBool.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_Complete(ByVal self As IntPtr, ByRef pbComplete As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_Complete(ByVal self As IntPtr, ByVal bComplete As Integer) As Integer
        End Function

        ''' <summary>
        ''' There is only a getter for IsRecurring. Save reads it to decide whether the recurrence
        ''' pattern must be checked.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_IsRecurring(ByVal self As IntPtr, ByRef pbIsRecurring As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_Sensitivity(ByVal self As IntPtr, ByRef plSensitivity As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_Sensitivity(ByVal self As IntPtr, ByVal lSensitivity As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_TeamTask(ByVal self As IntPtr, ByRef pbTeamTask As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_TeamTask(ByVal self As IntPtr, ByVal bTeamTask As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_ReminderSet(ByVal self As IntPtr, ByRef pbReminderSet As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_ReminderSet(ByVal self As IntPtr, ByVal bReminderSet As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_ReminderSoundFile(ByVal self As IntPtr, ByRef pbstrReminderSoundFile As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_ReminderSoundFile(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal bstrReminderSoundFile As String) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_ReminderOptions(ByVal self As IntPtr, ByRef plReminderOptions As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_ReminderOptions(ByVal self As IntPtr, ByVal lReminderOptions As Integer) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_ReminderTime(ByVal self As IntPtr, ByRef pdaReminderTime As Double) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_ReminderTime(ByVal self As IntPtr, ByRef daReminderTime As Double) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_Body(ByVal self As IntPtr, ByRef pbstrBody As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_Body(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal bstrBody As String) As Integer
        End Function

        ''' <summary>
        ''' Unlike the other getters, this one receives ByVal the address of a blob structure that
        ''' the caller allocated for the native side to fill. The setter passes the base address of
        ''' a prepared blob block.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_BodyInk(ByVal self As IntPtr, ByVal pBodyInk As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_put_BodyInk(ByVal self As IntPtr, ByVal pBodyInk As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' The object identifier has only a getter. Delete reads it and refuses to run when it is
        ''' zero.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_get_Oid(ByVal self As IntPtr, ByRef plOid As Integer) As Integer
        End Function

        ''' <summary>
        ''' These functions take only the item pointer and report their outcome through the returned
        ''' HRESULT alone.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_Save(ByVal self As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_Delete(ByVal self As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' The new native item pointer comes back through rpItem, and Copy wraps it in a new Task.
        ''' GetRecurrencePattern below hands its pattern pointer back the same way.
        ''' </summary>
        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_Copy(ByVal self As IntPtr, ByRef rpItem As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_Display(ByVal self As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_GetRecurrencePattern(ByVal self As IntPtr, ByRef pIRecurrencePattern As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_ClearRecurrencePattern(ByVal self As IntPtr) As Integer
        End Function

        <DllImport("poomlib.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Private Shared Function ITask_SkipRecurrence(ByVal self As IntPtr, ByRef pIRecurrencePattern As IntPtr) As Integer
        End Function

#End Region

#Region "Public Properties"

        Public Property Subject() As String
            Get
                Dim result As String = String.Empty
                Dim ptr As IntPtr = IntPtr.Zero
                ' The Finally frees whatever pointer the call left in ptr, even when CheckHResult
                ' throws.
                Try
                    Core.CheckHResult(ITask_get_Subject(ComPointer, ptr))
                    ' The characters are copied into a managed string before the Finally frees the
                    ' buffer, so the returned value stays valid.
                    result = Marshal.PtrToStringUni(ptr)
                Finally
                    Core.SysFreeString(ptr)
                End Try
                Return result
            End Get
            Set(ByVal value As String)
                ' Validation runs before any native call, so a rejected value leaves the task
                ' unchanged.
                Argument.VerifyNotNull("value", value)
                ' Length counts UTF-16 characters. A 4095-character subject is accepted, while
                ' 4096 throws ArgumentOutOfRangeException and the native put is never called.
                If value.Length > 4095 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Subject", 4095))
                End If
                Core.CheckHResult(ITask_put_Subject(ComPointer, value))
            End Set
        End Property

        Public Property Categories() As String
            Get
                Dim result As String = String.Empty
                Dim ptr As IntPtr = IntPtr.Zero
                Try
                    Core.CheckHResult(ITask_get_Categories(ComPointer, ptr))
                    result = Marshal.PtrToStringUni(ptr)
                Finally
                    Core.SysFreeString(ptr)
                End Try
                Return result
            End Get
            Set(ByVal value As String)
                Argument.VerifyNotNull("value", value)
                ' Categories allows at most 1023 characters. For example, a 1024-character list
                ' throws here before anything is sent.
                If value.Length > 1023 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Categories", 1023))
                End If
                Core.CheckHResult(ITask_put_Categories(ComPointer, value))
            End Set
        End Property

        Public Property StartDate() As Date
            Get
                Dim result As Double = 0
                ' The native call overwrites result, and zero is only its starting value.
                Core.CheckHResult(ITask_get_StartDate(ComPointer, result))
                Return Core.OleDateToDateTime(result)
            End Get
            Set(ByVal value As Date)
                ' The Date is converted to a Double first, and that Double is what the native
                ' function receives by reference.
                Core.CheckHResult(ITask_put_StartDate(ComPointer, Core.DateTimeToOleDate(value)))
            End Set
        End Property

        Public Property DueDate() As Date
            Get
                Dim result As Double = 0
                Core.CheckHResult(ITask_get_DueDate(ComPointer, result))
                Return Core.OleDateToDateTime(result)
            End Get
            Set(ByVal value As Date)
                Core.CheckHResult(ITask_put_DueDate(ComPointer, Core.DateTimeToOleDate(value)))
            End Set
        End Property

        Public ReadOnly Property DateCompleted() As Date
            Get
                ' Reading Complete costs one native call before the date is fetched. For an
                ' incomplete task no date is read, and Nothing yields Date.MinValue, which callers
                ' can compare against.
                If Complete Then
                    Dim result As Double = 0
                    Core.CheckHResult(ITask_get_DateCompleted(ComPointer, result))
                    Return Core.OleDateToDateTime(result)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Property Importance() As Importance
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_Importance(ComPointer, result))
                ' The cast is unchecked, so a native number with no matching Importance member
                ' still comes back as that number.
                Return CType(result, Importance)
            End Get
            Set(ByVal value As Importance)
                ' The enum value is passed as its underlying Integer without range checks.
                Core.CheckHResult(ITask_put_Importance(ComPointer, value))
            End Set
        End Property

        Public Property Complete() As Boolean
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_Complete(ComPointer, result))
                ' The native integer is interpreted by Core.VariantBoolToBoolean rather than by a
                ' plain nonzero test.
                Return Core.VariantBoolToBoolean(result)
            End Get
            Set(ByVal value As Boolean)
                Core.CheckHResult(ITask_put_Complete(ComPointer, Core.BooleanToVariantBool(value)))
            End Set
        End Property

        Public ReadOnly Property IsRecurring() As Boolean
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_IsRecurring(ComPointer, result))
                ' Save uses this flag alone to decide whether GetRecurrencePattern is called and
                ' checked.
                Return Core.VariantBoolToBoolean(result)
            End Get
        End Property

        Public Property Sensitivity() As Sensitivity
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_Sensitivity(ComPointer, result))
                ' The cast is unchecked, as with Importance.
                Return CType(result, Sensitivity)
            End Get
            Set(ByVal value As Sensitivity)
                Core.CheckHResult(ITask_put_Sensitivity(ComPointer, value))
            End Set
        End Property

        Public Property TeamTask() As Boolean
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_TeamTask(ComPointer, result))
                Return Core.VariantBoolToBoolean(result)
            End Get
            Set(ByVal value As Boolean)
                ' Each Boolean is converted with Core.BooleanToVariantBool before it crosses, as
                ' for Complete and ReminderSet.
                Core.CheckHResult(ITask_put_TeamTask(ComPointer, Core.BooleanToVariantBool(value)))
            End Set
        End Property

        Public Property ReminderSet() As Boolean
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_ReminderSet(ComPointer, result))
                Return Core.VariantBoolToBoolean(result)
            End Get
            Set(ByVal value As Boolean)
                Core.CheckHResult(ITask_put_ReminderSet(ComPointer, Core.BooleanToVariantBool(value)))
            End Set
        End Property

        Public Property ReminderSoundFile() As String
            Get
                Dim result As String = String.Empty
                Dim ptr As IntPtr = IntPtr.Zero
                Try
                    Core.CheckHResult(ITask_get_ReminderSoundFile(ComPointer, ptr))
                    result = Marshal.PtrToStringUni(ptr)
                Finally
                    Core.SysFreeString(ptr)
                End Try
                Return result
            End Get
            Set(ByVal value As String)
                Core.CheckHResult(ITask_put_ReminderSoundFile(ComPointer, value))
            End Set
        End Property

        Public Property ReminderOptions() As ReminderOptions
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_ReminderOptions(ComPointer, result))
                ' The cast is unchecked, so flag combinations or unknown values pass through as
                ' the raw number.
                Return CType(result, ReminderOptions)
            End Get
            Set(ByVal value As ReminderOptions)
                Core.CheckHResult(ITask_put_ReminderOptions(ComPointer, value))
            End Set
        End Property

        Public Property ReminderTime() As Date
            Get
                Dim result As Double = 0
                Core.CheckHResult(ITask_get_ReminderTime(ComPointer, result))
                ' Save compares this value with StartDate and DueDate. Setting it can therefore
                ' succeed here yet make a later Save throw.
                Return Core.OleDateToDateTime(result)
            End Get
            Set(ByVal value As Date)
                Core.CheckHResult(ITask_put_ReminderTime(ComPointer, Core.DateTimeToOleDate(value)))
            End Set
        End Property

        Public Property Body() As String
            Get
                Dim result As String = String.Empty
                Dim ptr As IntPtr = IntPtr.Zero
                Try
                    Core.CheckHResult(ITask_get_Body(ComPointer, ptr))
                    result = Marshal.PtrToStringUni(ptr)
                Finally
                    Core.SysFreeString(ptr)
                End Try
                Return result
            End Get
            Set(ByVal value As String)
                Argument.VerifyNotNull("value", value)
                ' The limit is 61440 characters, which is 60 × 1024, and the message reports the
                ' 60. A body of exactly 61440 characters is still accepted.
                If value.Length > 61440 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_DataOutOfRange", "Body", 60))
                End If

                Core.CheckHResult(ITask_put_Body(ComPointer, value))
            End Set
        End Property

        Public Property BodyInk() As Byte()
            Get
                Dim blob As WindowsMobile.CEBlob
                ' The blob structure is allocated in managed code before the call, so the native
                ' function has memory to write into.
                Dim blobStructPtr As IntPtr = Core.AllocBlobPtr()
                Try
                    Core.CheckHResult(ITask_get_BodyInk(ComPointer, blobStructPtr))
                    blob = Core.BlobPtrToBlob(blobStructPtr)
                    ' GetData returns the bytes as a managed array before the Finally releases the
                    ' blob.
                    Return blob.GetData()
                Finally
                    ' The blob's contents are disposed first and its structure memory is freed
                    ' next, whether or not the read succeeded.
                    blob.Dispose()
                    WindowsMobile.InteropServices.MemoryBlock.Free(blobStructPtr)
                End Try
            End Get
            Set(ByVal value As Byte())
                ' The byte array is packed into a native blob block, and its base address is what
                ' the native setter receives.
                Dim dataBlock As WindowsMobile.InteropServices.MemoryBlock = Core.ByteArrayToBlobBlock(value)
                Try
                    Core.CheckHResult(ITask_put_BodyInk(ComPointer, dataBlock.BaseAddress))
                Finally
                    ' The block is freed as soon as the call returns, so the native side gets no
                    ' use of it afterwards.
                    dataBlock.Free()
                End Try
            End Set
        End Property

        Public ReadOnly Property Oid() As Integer
            Get
                Dim result As Integer = 0
                Core.CheckHResult(ITask_get_Oid(ComPointer, result))
                Return result
            End Get
        End Property

#End Region

#Region "Constructor"
        Friend Sub New(ByVal application As OutlookApplication, ByVal pITask As IntPtr)
            ' pITask is handed to OutlookItem together with the owning application. The
            ' constructor is Friend, so only library code can wrap a native task pointer.
            MyBase.New(application, pITask)
        End Sub
#End Region

#Region "Public methods"
        Public Overloads Overrides Sub Save()
            ' Each of the three dates is read with one native call, and the checks below work on
            ' these snapshots. An unset date reads as Nothing, which is Date.MinValue.
            Dim taskStart As Date = Me.StartDate
            Dim taskDue As Date = Me.DueDate
            Dim taskReminder As Date = Me.ReminderTime

            ' Check the Task is valid before saving
            ' if both start date and due date are set them the due date must be >= the start date
            ' the maximum difference between either one and the reminder time is 45 days
            ' the default time for the task date is 8:00am

            ' check if both start date and due date are set
            If taskStart <> Nothing Then
                ' Check that the startdate is before the duedate
                If taskDue <> Nothing AndAlso taskDue < taskStart Then
                    ' Equal start and due dates pass, and only a due date strictly earlier than
                    ' the start throws.
                    Throw New InvalidOperationException(Core.GetExceptionString("Common_EndBeforeStart", "Task", _
                        "DueDate", "StartDate"))
                End If

                ' The reminder must fall on or before the start and at most 45 days earlier. For
                ' example, a start of 10 June with a reminder on 20 April is 51 days, so Save
                ' throws, while a reminder on 1 May is 40 days and passes. A ReminderTime of
                ' Date.MinValue is far more than 45 days before a start date and is rejected as
                ' well.
                If taskStart >= taskReminder Then
                    If taskStart.Subtract(taskReminder).TotalDays > 45 Then
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Task_ReminderTimeBefore45Days", "StartDate"))
                    End If
                Else
                    ' On this branch a reminder later than the start is rejected, whatever the due
                    ' date is.
                    Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Task_ReminderTimeAfterStart"))
                End If
            Else
                ' Is the due date set ?
                If taskDue <> Nothing Then
                    ' check reminder is <= 45 days from due date
                    If taskDue >= taskReminder Then
                        ' With no start date, the due date is the reference. For example, a due
                        ' date of 31 March with a reminder on 1 March is 30 days and passes.
                        If taskDue.Subtract(taskReminder).TotalDays > 45 Then
                            Throw New InvalidOperationException(Core.GetExceptionString( _
                                "Task_ReminderTimeBefore45Days", "DueDate"))
                        End If
                    Else
                        ' Reminder is after the due date - can only be equal to 8:00 am of due date
                        If taskReminder <> taskDue.Date.AddHours(8) Then
                            ' For a due date of 5 March 00:00, a reminder at 5 March 08:00 passes,
                            ' while 5 March 09:00 or 6 March 08:00 throws.
                            Throw New InvalidOperationException(Core.GetExceptionString( _
                                "Task_ReminderTimeAfterDueNot8AM"))
                        End If
                    End If
                Else
                    ' Neither due date or start date set then reminder time must be set to
                    ' default of zero.
                    If taskReminder <> Nothing Then
                        ' This is the only branch where the reminder has to be Date.MinValue.
                        Throw New InvalidOperationException(Core.GetExceptionString( _
                            "Task_ReminderTimeNoStartNoDue"))
                    End If
                End If
            End If

            If Me.IsRecurring Then
                ' The pattern is checked only after the date rules pass, and a fresh pattern
                ' wrapper is fetched from the native side for the check.
                Me.GetRecurrencePattern().CheckPropertiesCore()
            End If

            ' The native save is reached only when every check above passed. A rejected task never
            ' reaches ITask_Save, although values already set through the properties were sent to
            ' the native item when they were set.
            Core.CheckHResult(ITask_Save(ComPointer))
        End Sub

        Public Overloads Overrides Sub Delete()

            ' Cannot delete an item with a zero OID
            If Me.Oid = 0 Then
                Throw New InvalidOperationException(Core.GetExceptionString("Common_CannotDeleteZeroOid"))
            End If

            ' The Oid check above is its own native call, and the delete runs only when that call
            ' returned nonzero.
            Core.CheckHResult(ITask_Delete(ComPointer))
        End Sub

        ''' <summary>
        ''' Displays the task
        ''' </summary>
        ''' <exception cref="InvalidOperationException">Task was changed or new - cannot display not previously saved tasks</exception>
        Public Sub Display()
            Try
                ' Core.CheckHResult can raise ArgumentException for this call. The handler maps
                ' only that type, and every other exception passes through unchanged.
                Core.CheckHResult(ITask_Display(ComPointer))
            Catch e As ArgumentException
                ' Displaying an unsaved or changed Task fails; report it
                ' as an InvalidOperationException with a meaningful message.
                Throw New InvalidOperationException(Core.GetExceptionString("Common_CannotDisplayChangedItem"), e)
            End Try
        End Sub

        ''' <summary>
        ''' A task's pattern has no appointment, so its time properties are not supported.
        ''' </summary>
        Public Function GetRecurrencePattern() As RecurrencePattern
            Dim pIRecurrencePattern As IntPtr = IntPtr.Zero
            ' The native pointer is filled by the call. Each call creates a new RecurrencePattern
            ' wrapper, so changes made through two wrappers meet only on the native side.
            Core.CheckHResult(ITask_GetRecurrencePattern(ComPointer, pIRecurrencePattern))
            ' Nothing goes where an appointment would, which ties the pattern to no appointment.
            Return New RecurrencePattern(Application, Nothing, pIRecurrencePattern)
        End Function

        Public Overrides Function Copy() As OutlookItem
            Dim pITask As IntPtr = IntPtr.Zero
            Core.CheckHResult(ITask_Copy(ComPointer, pITask))
            ' The copy is a separate native item, wrapped in a new Task that uses this task's
            ' Application.
            Return New Task(Application, pITask)
        End Function

        Public Sub ClearRecurrencePattern()
            ' Save checks a pattern only while IsRecurring reports True, so whether the next Save
            ' checks one depends on that flag after this call.
            Core.CheckHResult(ITask_ClearRecurrencePattern(ComPointer))
        End Sub

        Public Overrides Function ToString() As String
            ' Reading Subject makes a native call and frees the returned buffer, so ToString can
            ' throw whatever Core.CheckHResult raises.
            Return Me.Subject
        End Function
#End Region

    End Class
End Namespace
