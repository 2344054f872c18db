' Wraps one native appointment-exception pointer together with the Appointment and
' OutlookApplication it belongs to, reading its state through poomlib.dll on each property access.
' Deleted and OriginalDate pass the pointer to a native getter, check the status with CheckHResult
' and convert the raw value. AppointmentItem consults Deleted first and withholds the appointment
' when it is set. The pointer is given to ReleaseComPtr on finalization.
Imports TelvoNix.Poom.Internal.Core

Namespace Poom
    Public NotInheritable Class RecurrenceException
        Implements IComWrapper

        Private myIAppointmentException As IntPtr
        Private theAppointmentItem As Appointment
        Private theApplication As OutlookApplication

        Friend Sub New(ByVal application As OutlookApplication, ByVal appointment As Appointment, ByVal pIAppointmentException As IntPtr)
            theApplication = application
            theAppointmentItem = appointment
            myIAppointmentException = pIAppointmentException
        End Sub

#Region "Deleted"

        Private Declare Function IException_get_Deleted Lib "poomlib.dll" ( _
                ByVal pIAppointmentException As IntPtr, _
                ByRef rbDeleted As Integer _
            ) As Integer

        Public ReadOnly Property Deleted() As Boolean
            Get
                Dim bDeleted As Integer
                CheckHResult(IException_get_Deleted(ComPointer, bDeleted))
                ' The native getter fills an Integer rather than a Boolean, and
                ' VariantBoolToBoolean turns that raw value into the returned Boolean.
                Return VariantBoolToBoolean(bDeleted)
            End Get
        End Property

#End Region

#Region "Original Date"

        Private Declare Function IException_get_OriginalDate Lib "poomlib.dll" ( _
                ByVal pIAppointmentException As IntPtr, _
                ByRef pdaOriginalDate As Double _
            ) As Integer

        Public ReadOnly Property OriginalDate() As Date
            Get
                Dim daOriginalDate As Double
                CheckHResult(IException_get_OriginalDate(ComPointer, daOriginalDate))
                ' The date comes back as a Double, which OleDateToDateTime converts. Nothing is
                ' cached, so each read calls native code.
                Return OleDateToDateTime(daOriginalDate)
            End Get
        End Property

#End Region

        Public ReadOnly Property Application() As OutlookApplication
            Get
                Return theApplication
            End Get
        End Property

        Public ReadOnly Property AppointmentItem() As Appointment
            Get
                ' Every read of AppointmentItem first makes a native Deleted call. A deleted
                ' occurrence yields Nothing, so callers must check for it before use.
                If Deleted = True Then
                    Return Nothing
                Else
                    Return theAppointmentItem
                End If
            End Get
        End Property

        Private ReadOnly Property ComPointer() As IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIAppointmentException
            End Get
        End Property

        Protected Overrides Sub Finalize()
            ReleaseComPtr(ComPointer)
            MyBase.Finalize()
        End Sub

    End Class
End Namespace
