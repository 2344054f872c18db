' Wraps a native appointment from poomlib.dll as a managed Appointment, turning each property read
' or write into a flat native call that takes ComPointer and returns an HRESULT, which is passed
' to CheckHResult. Values are converted at the boundary: strings come back as native buffers that
' are copied and then released, dates travel as OLE automation doubles, flags as VARIANT_BOOL
' integers, and durations as whole minutes. Setters check lengths and ranges before anything
' reaches the native side. Save cross-checks Start, End and any recurrence pattern before
' committing, while Copy, GetRecurrencePattern and Recipients wrap newly returned native pointers
' in fresh managed objects tied to the same application.
Option Explicit On
Option Strict On

Imports TelvoNix.Poom.Internal
Imports TelvoNix.WindowsMobile
Imports TelvoNix.WindowsMobile.InteropServices
Imports System.Runtime.InteropServices

Namespace Poom

Partial Public NotInheritable Class Appointment
  Inherits OutlookItem

#Region "Declarations of Native Methods"

  ''' <summary>
  ''' Every import takes the native appointment pointer as self and returns an HRESULT. Getters
  ''' write their result through a ByRef out parameter, and Boolean values cross as Integer rather
  ''' than Boolean.
  ''' </summary>
  Private Declare Function IAppointment_get_AllDayEvent Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pfAllDay As Integer) As Integer

  Private Declare Function IAppointment_put_AllDayEvent Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal fAllDay As Integer) As Integer


  Private Declare Function IAppointment_get_BusyStatus Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pnState As Integer) As Integer


  Private Declare Function IAppointment_put_BusyStatus Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal nState As Integer) As Integer


  ''' <summary>
  ''' String getters hand back a pointer to a native string rather than a managed String, so the
  ''' caller must copy it and then release it with SysFreeString.
  ''' </summary>
  Private Declare Function IAppointment_get_Categories Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef ppwsz As IntPtr) As Integer


  ''' <summary>
  ''' The Unicode modifier makes the String parameter marshal as UTF-16 to match the native
  ''' wide-string API.
  ''' </summary>
  Private Declare Unicode Function IAppointment_put_Categories Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pwsz As String) As Integer


  Private Declare Function IAppointment_get_Duration Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pnLen As Integer) As Integer

  Private Declare Function IAppointment_put_Duration Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal nLen As Integer) As Integer


  ''' <summary>
  ''' Dates cross the boundary as OLE automation date doubles, and the Start and End properties
  ''' convert them in both directions.
  ''' </summary>
  Private Declare Function IAppointment_get_End Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pst As Double) As Integer


  Private Declare Function IAppointment_put_End Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef st As Double) As Integer

  Private Declare Function IAppointment_get_IsRecurring Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pfIsRecurring As Integer) As Integer


  Private Declare Function IAppointment_get_Location Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pzLocation As IntPtr) As Integer


  Private Declare Unicode Function IAppointment_put_Location Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef zLocation As String) As Integer


  Private Declare Function IAppointment_get_MeetingStatus Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pnStatus As Integer) As Integer


  Private Declare Function IAppointment_get_Oid Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pOid As Integer) As Integer


  Private Declare Function IAppointment_get_ReminderMinutesBeforeStart Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef plMinutes As Integer) As Integer
  Private Declare Function IAppointment_put_ReminderMinutesBeforeStart Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal lMinutes As Integer) As Integer


  Private Declare Function IAppointment_get_ReminderOptions Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pdwOptions As Integer) As Integer


  Private Declare Function IAppointment_put_ReminderOptions Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal dwOptions As Integer) As Integer


  Private Declare Function IAppointment_get_ReminderSet Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pfReminderSet As Integer) As Integer


  Private Declare Function IAppointment_put_ReminderSet Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal fReminderSet As Integer) As Integer


  Private Declare Function IAppointment_get_ReminderSoundFile Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pzFile As IntPtr) As Integer


  Private Declare Unicode Function IAppointment_put_ReminderSoundFile Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef zFile As String) As Integer


  Private Declare Function IAppointment_get_Sensitivity Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef plState As Integer) As Integer


  Private Declare Function IAppointment_put_Sensitivity Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal lState As Integer) As Integer


  Private Declare Function IAppointment_get_Start Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pst As Double) As Integer


  Private Declare Function IAppointment_put_Start Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef st As Double) As Integer

  Private Declare Function IAppointment_get_Subject Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef rbzSubject As IntPtr) As Integer


  Private Declare Unicode Function IAppointment_put_Subject Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef zSubject As String) As Integer


  ''' <summary>
  ''' Unlike the other getters, this one takes the pointer ByVal: the caller allocates the blob
  ''' structure beforehand, and the native side fills in that memory.
  ''' </summary>
  Private Declare Function IAppointment_get_BodyInk Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal pBodyInk As IntPtr) As Integer


  Private Declare Function IAppointment_put_BodyInk Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByVal pBodyInk As IntPtr) As Integer


  Private Declare Function IAppointment_get_Body Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef rzBody As IntPtr) As Integer


  Private Declare Unicode Function IAppointment_put_Body Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef zBody As String) As Integer


  ''' <summary>
  ''' Save, Send, Delete, Cancel and Display act on the item as a whole and take nothing but self.
  ''' </summary>
  Private Declare Function IAppointment_Save Lib "poomlib.dll" ( _
        ByVal self As IntPtr) As Integer


  Private Declare Function IAppointment_Send Lib "poomlib.dll" ( _
        ByVal self As IntPtr) As Integer


  Private Declare Function IAppointment_Delete Lib "poomlib.dll" ( _
        ByVal self As IntPtr) As Integer


  Private Declare Function IAppointment_Cancel Lib "poomlib.dll" ( _
        ByVal self As IntPtr) As Integer


  ''' <summary>
  ''' Copy returns a pointer to a second native appointment, which the managed Copy method wraps in
  ''' a new object.
  ''' </summary>
  Private Declare Function IAppointment_Copy Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pIAppointment As IntPtr) As Integer


  Private Declare Function IAppointment_Display Lib "poomlib.dll" ( _
        ByVal self As IntPtr) As Integer


  Private Declare Function IAppointment_GetRecurrencePattern Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pIRecurrencePattern As IntPtr) As Integer


  Private Declare Function IAppointment_ClearRecurrencePattern Lib "poomlib.dll" ( _
        ByVal self As IntPtr) As Integer

  Private Declare Function IAppointment_get_Recipients Lib "poomlib.dll" ( _
        ByVal self As IntPtr, _
        ByRef pRecipients As IntPtr) As Integer

#End Region

  Public Property Subject() As String
    Get
      ' The pointer starts at zero, so the SysFreeString call in Finally receives zero if the
      ' native call never wrote a buffer.
      Dim str As IntPtr = IntPtr.Zero

      Dim hr As Integer = IAppointment_get_Subject(ComPointer, str)
      Dim returnStr As String = Nothing

      ' CheckHResult runs inside the Try so the native buffer is released even when the call
      ' failed. PtrToStringUni copies the text into a managed string before SysFreeString frees
      ' the original.
      Try
        CheckHResult(hr)
        returnStr = Marshal.PtrToStringUni(str)
      Finally
        SysFreeString(str)
      End Try
      Return returnStr
    End Get
    Set(ByVal value As String)

      Argument.VerifyNotNull("value", value)

      ' At most 4095 characters are accepted. A longer value is rejected before the native call,
      ' so the stored subject stays unchanged.
      If value.Length > 4095 Then
        Throw New ArgumentOutOfRangeException( _
              GetExceptionString( _
                    "Common_StringTooLong", _
                    "Subject", _
                    4096 _
                    ) _
              )
      End If

      CheckHResult(IAppointment_put_Subject(ComPointer, value))
    End Set
  End Property


  Public Property Location() As String
    Get
      Dim str As IntPtr = IntPtr.Zero

      Dim hr As Integer = IAppointment_get_Location(ComPointer, str)
      Dim returnStr As String = Nothing

      Try
        CheckHResult(hr)
        returnStr = Marshal.PtrToStringUni(str)
      Finally
        SysFreeString(str)
      End Try
      Return returnStr
    End Get
    Set(ByVal value As String)

      Argument.VerifyNotNull("value", value)

      ' Location accepts at most 1023 characters, and the check runs before the native setter.
      If value.Length > 1023 Then
        Throw New ArgumentOutOfRangeException( _
              GetExceptionString( _
                    "Common_StringTooLong", _
                    "Location", _
                    1023 _
                    ) _
        )
      End If

      CheckHResult(IAppointment_put_Location(ComPointer, value))
    End Set
  End Property

  Public Property Categories() As String
    Get
      Dim str As IntPtr = IntPtr.Zero

      Dim hr As Integer = IAppointment_get_Categories(ComPointer, str)
      Dim returnStr As String = String.Empty

      Try
        CheckHResult(hr)
        ' The same copy-then-free pattern as Subject: the managed copy survives after
        ' SysFreeString releases the native buffer.
        returnStr = Marshal.PtrToStringUni(str)
      Finally
        SysFreeString(str)
      End Try
      Return returnStr
    End Get
    Set(ByVal value As String)

      Argument.VerifyNotNull("value", value)

      ' Categories shares the 1023-character limit with Location.
      If value.Length > 1023 Then
        Throw New ArgumentOutOfRangeException( _
              GetExceptionString( _
                    "Common_StringTooLong", _
                    "Categories", _
                    1023 _
                    ) _
        )
      End If

      CheckHResult(IAppointment_put_Categories(ComPointer, value))
    End Set
  End Property


  Public Property Start() As DateTime
    Get
      Dim result As Double
      CheckHResult(IAppointment_get_Start(ComPointer, result))
      ' The native double is converted by OleDateToDateTime. Start has no range check of its own,
      ' because Save compares it with End.
      Return OleDateToDateTime(result)
    End Get

    Set(ByVal value As DateTime)
      CheckHResult(IAppointment_put_Start(ComPointer, DateTimeToOleDate(value)))
    End Set
  End Property


  Public Property Duration() As TimeSpan
    Get
      Dim result As Integer
      CheckHResult(IAppointment_get_Duration(ComPointer, result))
      ' The native value is a count of whole minutes, so 90 becomes a TimeSpan of 1:30:00.
      Return TimeSpan.FromMinutes(result)
    End Get

    Set(ByVal value As System.TimeSpan)


      ' Any negative span is rejected, while a zero duration is allowed.
      If value.Ticks < 0 Then
        Throw New ArgumentOutOfRangeException( _
              GetExceptionString( _
                    "Common_DurationNegative", _
                    "Appointment" _
                    ) _
        )
      End If

      ' The limit is strict: 30 days 23 hours 59 minutes (44639 minutes) passes, but exactly 31
      ' days (44640 minutes) is rejected.
      If value.TotalDays >= 31 Then
        Throw New ArgumentOutOfRangeException( _
              GetExceptionString( _
                    "Common_DurationOutOfRange", _
                    "Appointment" _
                    ) _
        )
      End If

      ' Converting the Double to Integer rounds to the nearest whole minute, with ties going to
      ' the even number. For example, 90 seconds is 1.5 minutes and is stored as 2, while 150
      ' seconds is 2.5 minutes and is also stored as 2.
      CheckHResult( _
            IAppointment_put_Duration(ComPointer, _
                  CType(value.TotalMinutes, Integer) _
                  ) _
            )
    End Set
  End Property


  Public Property [End]() As DateTime
    Get
      Dim result As Double
      CheckHResult(IAppointment_get_End(ComPointer, result))
      Return OleDateToDateTime(result)
    End Get

    Set(ByVal value As DateTime)
      CheckHResult(IAppointment_put_End(ComPointer, DateTimeToOleDate(value)))
    End Set
  End Property

  Public Property AllDayEvent() As Boolean

    Get
      Dim result As Integer = 0
      CheckHResult(IAppointment_get_AllDayEvent(ComPointer, result))
      ' The native flag is a VARIANT_BOOL integer and is converted to Boolean here. The setter
      ' converts it back in the same way.
      Return VariantBoolToBoolean(result)
    End Get

    Set(ByVal value As Boolean)
      CheckHResult(IAppointment_put_AllDayEvent(ComPointer, BooleanToVariantBool(value)))
    End Set
  End Property

  Public ReadOnly Property IsRecurring() As Boolean
    Get
      Dim result As Integer = 0
      CheckHResult(IAppointment_get_IsRecurring(ComPointer, result))
      Return VariantBoolToBoolean(result)
    End Get
  End Property


  Public ReadOnly Property MeetingStatus() As MeetingStatus

    Get
      Dim result As Integer
      CheckHResult(IAppointment_get_MeetingStatus(ComPointer, result))
      ' The cast does not check the value against the enum, so an integer with no named member is
      ' still returned as is.
      Return CType(result, MeetingStatus)
    End Get
  End Property

  Public Property Sensitivity() As Sensitivity

    Get
      Dim result As Integer
      CheckHResult(IAppointment_get_Sensitivity(ComPointer, result))
      Return CType(result, Sensitivity)
    End Get

    Set(ByVal value As Sensitivity)
      CheckHResult(IAppointment_put_Sensitivity(ComPointer, CType(value, Int32)))
    End Set
  End Property


  Public Property BusyStatus() As BusyStatus

    Get
      Dim result As Integer
      CheckHResult(IAppointment_get_BusyStatus(ComPointer, result))
      Return CType(result, BusyStatus)
    End Get

    Set(value As BusyStatus)
      CheckHResult(IAppointment_put_BusyStatus(ComPointer, CType(value, Int32)))
    End Set
  End Property

  Public Property ReminderSet() As Boolean

    Get
      Dim hr As Integer
      Dim result As Integer = 0
      ' The Boolean result is only read after CheckHResult accepts the HRESULT.
      hr = IAppointment_get_ReminderSet(ComPointer, result)

      CheckHResult(hr)
      Return VariantBoolToBoolean(result)

    End Get

    Set(ByVal value As Boolean)
      CheckHResult(IAppointment_put_ReminderSet(ComPointer, BooleanToVariantBool(value)))
    End Set
  End Property


  Public Property ReminderSoundFile() As String
    Get
      Dim str As IntPtr = IntPtr.Zero
      Dim hr As Integer = IAppointment_get_ReminderSoundFile(ComPointer, str)
      Dim returnStr As String = Nothing
      Try
        CheckHResult(hr)
        returnStr = Marshal.PtrToStringUni(str)
      Finally
        SysFreeString(str)
      End Try
      Return returnStr
    End Get
    Set(ByVal value As String)
      Argument.VerifyNotNull("value", value)
      ' The sound file path is limited to 255 characters and is checked before the native call.
      If value.Length > 255 Then
        Throw New ArgumentOutOfRangeException( _
              GetExceptionString( _
                    "Common_StringTooLong", _
                    "ReminderSoundFile", _
                    255 _
                    ) _
        )
      End If
      CheckHResult(IAppointment_put_ReminderSoundFile(ComPointer, value))
    End Set
  End Property


  Public Property ReminderOptions() As ReminderOptions

    Get
      Dim nReminderOptions As Integer = 0
      CheckHResult(IAppointment_get_ReminderOptions(ComPointer, nReminderOptions))
      Return CType(nReminderOptions, ReminderOptions)
    End Get

    Set(ByVal value As ReminderOptions)
      CheckHResult(IAppointment_put_ReminderOptions(ComPointer, CType(value, Int32)))
    End Set
  End Property


  Public Property ReminderMinutesBeforeStart() As System.TimeSpan
    Get
      Dim result As Integer
      CheckHResult(IAppointment_get_ReminderMinutesBeforeStart(ComPointer, result))
      Return TimeSpan.FromMinutes(result)
    End Get
    Set(ByVal value As System.TimeSpan)
      ' 69993 days is 9999 weeks (9999 × 7). Because Days counts only whole days, a value of 69993
      ' days and 23 hours still passes, and its TotalMinutes (about 100.8 million) fits in an
      ' Integer.
      If value.Days > 69993 Then
        Throw New ArgumentOutOfRangeException(GetExceptionString("Appointment.ReminderMinutesMoreThan9999Weeks"))
      End If
      ' As with Duration, the minute count is rounded to a whole number before it is sent to the
      ' native side.
      CheckHResult(IAppointment_put_ReminderMinutesBeforeStart(ComPointer, CType(value.TotalMinutes, Integer)))
    End Set
  End Property


  Public Property Body() As String
    Get
      Dim str As IntPtr = IntPtr.Zero
      Dim hr As Integer = IAppointment_get_Body(ComPointer, str)
      Dim returnStr As String = String.Empty
      Try
        CheckHResult(hr)
        returnStr = Marshal.PtrToStringUni(str)
      Finally
        SysFreeString(str)
      End Try
      Return returnStr
    End Get

    Set(ByVal value As String)
      Argument.VerifyNotNull("value", value)
      ' Body is limited to 20480 characters, and the limit is checked before the native setter.
      If value.Length > 20480 Then
        Throw New ArgumentOutOfRangeException( _
              GetExceptionString( _
                    "Common_DataOutOfRange", _
                    "Body", _
                    20 _
                    ) _
         )
      End If

      CheckHResult(IAppointment_put_Body(ComPointer, value))
    End Set
  End Property

  Public Property BodyInk() As Byte()
    Get
      Dim blob As CEBlob
      Dim result() As Byte
      ' A native blob structure is allocated first, because the native getter fills memory
      ' supplied by the caller rather than returning a pointer of its own.
      Dim pBlob As IntPtr = AllocBlobPtr()
      Try
        CheckHResult(IAppointment_get_BodyInk(ComPointer, pBlob))
        ' The filled structure is read back into a CEBlob, and GetData copies its bytes into a
        ' managed array before Finally disposes the blob and frees the allocation.
        blob = BlobPtrToBlob(pBlob)
        result = blob.GetData()
      Finally
        blob.Dispose()
        MemoryBlock.Free(pBlob)
      End Try
      Return result
    End Get

    Set(ByVal value As Byte())
      Argument.VerifyNotNull("value", value)
      ' The byte array is copied into a native block whose base address is handed to the native
      ' setter. The block is freed once the call returns, whether or not it failed.
      Dim blockContainingInk As MemoryBlock = ByteArrayToBlobBlock(value)
      Try
        CheckHResult(IAppointment_put_BodyInk(ComPointer, blockContainingInk.BaseAddress))
      Finally
        blockContainingInk.Free()
      End Try
    End Set
  End Property

  Public ReadOnly Property Recipients() As RecipientCollection
    Get
      Dim pRecipients As IntPtr = IntPtr.Zero
      CheckHResult(IAppointment_get_Recipients(ComPointer, pRecipients))
      ' Every read makes a new RecipientCollection that wraps the pointer just returned, bound to
      ' this item's application.
      Return New RecipientCollection(Application, pRecipients)
    End Get
  End Property

  Public ReadOnly Property Oid() As Integer
    Get
      Dim result As Integer
      ' The object identifier comes straight from the native item. Delete treats a value of zero
      ' as an item that has not been stored.
      CheckHResult(IAppointment_get_Oid(ComPointer, result))
      Return result
    End Get
  End Property


  ''' <summary>
  ''' Hands the application and the native pointer to OutlookItem, the base class.
  ''' </summary>
  Friend Sub New(ByVal application As OutlookApplication, ByRef pIAppointment As IntPtr)
    MyBase.New(application, pIAppointment)
  End Sub


  Public Overrides Sub Save()

    ' Both End and Start are read fresh from the native item, so the check sees their current
    ' values.
    Dim span As TimeSpan = Me.End.Subtract(Me.Start)

    ' An all-day event may have End before Start. Any other appointment with a negative span is
    ' refused before anything is saved.
    If Not AllDayEvent AndAlso span.Ticks < 0 Then
      Throw New InvalidOperationException( _
            GetExceptionString( _
                    "Common_EndBeforeStart", _
                    "Appointment", _
                    "Start", _
                    "End" _
                    ) _
            )
    End If

    ' The 31-day limit applies even to all-day events, matching the limit in the Duration setter.
    If span.TotalDays >= 31 Then
      Throw New InvalidOperationException( _
            GetExceptionString( _
                    "Common_DurationOutOfRange", _
                    "Appointment" _
                    ) _
      )
    End If

    ' A recurring appointment has its pattern validated through CheckPropertiesCore, so an invalid
    ' pattern stops the save before the native Save runs.
    If IsRecurring Then

      GetRecurrencePattern().CheckPropertiesCore()

    End If

    CheckHResult(IAppointment_Save(ComPointer))
  End Sub

  Public Sub Send()

    ' Send makes a single native call and does no validation of its own.
    CheckHResult(IAppointment_Send(ComPointer))

  End Sub


  Public Overrides Function Copy() As OutlookItem
    Dim pIAppointment As IntPtr = IntPtr.Zero
    CheckHResult(IAppointment_Copy(ComPointer, pIAppointment))
    ' The copy wraps the new native pointer and shares this item's application.
    Return New Appointment(Application, pIAppointment)
  End Function


  Public Sub Cancel()
    CheckHResult(IAppointment_Cancel(ComPointer))
  End Sub


  Public Sub Display()
    ' If CheckHResult raises an ArgumentException during Display, it is rethrown as an
    ' InvalidOperationException that keeps the original as its inner exception.
    Try
      CheckHResult(IAppointment_Display(ComPointer))
    Catch argEx As ArgumentException
      Throw New InvalidOperationException( _
              GetExceptionString( _
                    "Common_CannotDisplayChangedItem"), argEx)
    End Try
  End Sub


  Public Overrides Sub Delete()
    ' Oid is read through its own native call. A zero value stops the delete before the native
    ' Delete is called.
    If Oid = 0 Then
      Throw New InvalidOperationException( _
              GetExceptionString( _
                    "Common_CannotDeleteZeroOid") _
      )
    End If
    CheckHResult(IAppointment_Delete(ComPointer))
  End Sub


  Public Function GetRecurrencePattern() As RecurrencePattern
    Dim pIRecurrencePattern As IntPtr = IntPtr.Zero
    CheckHResult(IAppointment_GetRecurrencePattern(ComPointer, pIRecurrencePattern))
    ' Passing Me ties the new pattern to this appointment, and Save uses that pattern to validate
    ' recurrences.
    Return New RecurrencePattern(Application, Me, pIRecurrencePattern)
  End Function

  Public Sub ClearRecurrencePattern()
    ' Removes the recurrence pattern from the native item. It is not saved until Save is called.
    CheckHResult(IAppointment_ClearRecurrencePattern(ComPointer))
  End Sub

  Public Overrides Function ToString() As String

    ' Returns the Subject property, so ToString makes a native call and can throw just as the
    ' Subject getter can.
    Return Subject

  End Function
End Class
End Namespace
