' Shared helpers behind the native interop layer: they install the processor-specific poomlib.dll,
' turn failing HRESULTs into .NET exceptions, convert OLE dates, variant booleans and blobs, and
' load localized exception text. FindNativeLib has to run before any poomlib.dll declaration is
' first called, because it copies the matching binary to the plain file name those declarations
' load. Native wrappers such as OutlookTimeZone pass each return code to CheckHResult, which takes
' its messages from GetExceptionString. The class cannot be instantiated and exposes only shared
' members; its one piece of state is the flag recording that the library is in place.
Imports System
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Resources

Namespace Poom.Internal
    Friend NotInheritable Class Core

#Region "Constants"

        Private Const CAL_MINDATE As Double = 0.0
        Private Const CAL_MAXDATE As Double = 401768
        ''' <summary>
        ''' OLE-date day count that OleDateToDateTime and DateTimeToOleDate exchange for
        ''' DateTime.MinValue.
        ''' </summary>
        Private Const DATE_NONE As Double = 949998

        Private Const PROCESSOR_INTEL_386 As Integer = 386
        Private Const PROCESSOR_INTEL_486 As Integer = 486
        Private Const PROCESSOR_INTEL_PENTIUM As Integer = 586
        Private Const PROCESSOR_INTEL_PENTIUMII As Integer = 686
        Private Const PROCESSOR_MIPS_R4000 As Integer = 4000
        Private Const PROCESSOR_ALPHA_21064 As Integer = 21064
        Private Const PROCESSOR_PPC_403 As Integer = 403
        Private Const PROCESSOR_PPC_601 As Integer = 601
        Private Const PROCESSOR_PPC_603 As Integer = 603
        Private Const PROCESSOR_PPC_604 As Integer = 604
        Private Const PROCESSOR_PPC_620 As Integer = 620
        Private Const PROCESSOR_HITACHI_SH3 As Integer = 10003
        Private Const PROCESSOR_HITACHI_SH3E As Integer = 10004
        Private Const PROCESSOR_HITACHI_SH4 As Integer = 10005
        Private Const PROCESSOR_MOTOROLA_821 As Integer = 821
        Private Const PROCESSOR_SHx_SH3 As Integer = 103
        Private Const PROCESSOR_SHx_SH4 As Integer = 104
        Private Const PROCESSOR_STRONGARM As Integer = 2577
        Private Const PROCESSOR_ARM720 As Integer = 1824
        Private Const PROCESSOR_ARM820 As Integer = 2080
        Private Const PROCESSOR_ARM920 As Integer = 2336
        Private Const PROCESSOR_ARM_7TDMI As Integer = 70001

        ''' <summary>
        ''' Compared against SYSTEM_INFO.wProcessorArchitecture in FindNativeLib to choose the
        ''' suffix of the native library file or folder.
        ''' </summary>
        Private Const PROCESSOR_ARCHITECTURE_INTEL As Short = 0
        Private Const PROCESSOR_ARCHITECTURE_MIPS As Short = 1
        Private Const PROCESSOR_ARCHITECTURE_SHX As Short = 4
        Private Const PROCESSOR_ARCHITECTURE_ARM As Short = 5

#Region "API return values"

        ''' <summary>
        ''' HRESULTs are negative on failure, so S_OK also serves as the success threshold in
        ''' CheckHResult.
        ''' </summary>
        Private Const S_OK As Integer = 0

        Private Const E_NOTIMPL As Integer = &H80004001
        Private Const E_ABORT As Integer = &H80004004
        Private Const E_FAIL As Integer = &H80004005
        Private Const E_INVALIDARG As Integer = &H80070057
        Private Const E_CLOCKRUNNING As Integer = &H80040064
        Private Const E_CITYINROM As Integer = &H80040065
        Private Const E_FIELDTOOLARGE As Integer = &H80040066
        Private Const E_INVALIDREMINDERTIME As Integer = &H80040067
        Private Const E_INVALIDDATES As Integer = &H80040068
        Private Const E_ALLDAYMEETING As Integer = &H80040069
        Private Const E_OVERLAPPINGEXCEPTION As Integer = &H8004006A
        Private Const E_CANTCHANGEDATE As Integer = &H8004006B
        Private Const E_EXCEPTIONSAMEDAY As Integer = &H8004006C
        Private Const E_UNWANTEDITEM As Integer = &H8004006D

        Private Const REGDB_E_CLASSNOTREG As Integer = &H80040154

        ''' <summary>
        ''' Named failure codes. A code outside this set still converts through CType, and
        ''' ComException carries it unchanged.
        ''' </summary>
        Public Enum HResult As Integer
            NotImplemented = E_NOTIMPL
            Aborted = E_ABORT
            Failed = E_FAIL
            ClockRunning = E_CLOCKRUNNING
            CityInRom = E_CITYINROM
            FieldTooLarge = E_FIELDTOOLARGE
            InvalidReminderTime = E_INVALIDREMINDERTIME
            InvalidDates = E_INVALIDDATES
            AllDayMeeting = E_ALLDAYMEETING
            OverlappingException = E_OVERLAPPINGEXCEPTION
            CantChangeDate = E_CANTCHANGEDATE
            ExceptionSameDay = E_EXCEPTIONSAMEDAY
            UnwantedItem = E_UNWANTEDITEM
            ClassNotRegistered = REGDB_E_CLASSNOTREG
            InvalidArgument = E_INVALIDARG
        End Enum

#End Region

#End Region

#Region "DllImports"

        ''' <summary>
        ''' Filled by GetSystemInfo; FindNativeLib reads only wProcessorArchitecture.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Private Structure SYSTEM_INFO
            Public wProcessorArchitecture As Integer
            Public wReserved As Integer
            Public dwPageSize As Integer
            Public lpMinimumApplicationAddress As Integer
            Public lpMaximumApplicationAddress As Integer
            Public dwActiveProcessorMask As Integer
            Public dwNumberOfProcessors As Integer
            Public dwProcessorType As Integer
            Public dwAllocationGranularity As Integer
            Public wProcessorLevel As Short
            Public wProcessorRevision As Short
        End Structure

#Region "Core calls"

        ''' <summary>
        ''' coredll is the Windows CE system library, so this import works before poomlib.dll has
        ''' been put in place.
        ''' </summary>
        Private Declare Sub GetSystemInfo Lib "coredll" (ByRef lpSystemInfo As SYSTEM_INFO)

        ''' <summary>
        ''' Releases one native interface pointer; within this class it is reached only through
        ''' ReleaseComPtr.
        ''' </summary>
        Private Declare Function PocketOutlook_ReleaseCOMPtr Lib "poomlib.dll" ( _
            ByVal p As IntPtr) _
            As Integer

#End Region

#Region "Memory"

        ''' <summary>
        ''' Frees strings returned by native getters, as OutlookTimeZone's name properties do in
        ''' their Finally blocks.
        ''' </summary>
        Public Declare Sub SysFreeString Lib "poomlib.dll" Alias "BSTR_SysFreeString" (ByVal p As IntPtr)

#End Region

#End Region

#Region "Variables"

        ''' <summary>
        ''' Shared for the whole AppDomain; once it is True, non-forced FindNativeLib calls return
        ''' immediately.
        ''' </summary>
        Private Shared ourLibWasFound As Boolean

#End Region

#Region "Public methods"

#Region "Initialization"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Non-forcing form: it returns at once if an earlier call succeeded or if poomlib.dll
        ''' already sits beside the assembly.
        ''' </summary>
        Public Shared Sub FindNativeLib()
            FindNativeLib(False)
        End Sub

        Public Shared Sub FindNativeLib(ByVal forceSearch As Boolean)
            ' Directory of this assembly's module; every candidate path and the copy target are
            ' built from it.
            Dim deviceDir As String = GetAssemblyLocation(GetType(Core))
            ' A forced search skips both shortcuts and always copies again from the
            ' processor-specific source.
            If ourLibWasFound AndAlso Not forceSearch Then Exit Sub

            ' Without force, an existing poomlib.dll beside the assembly is used as it is found.
            If Not forceSearch AndAlso File.Exists(deviceDir & "\poomlib.dll") Then
                ourLibWasFound = True
                Exit Sub
            End If

            Dim architecture As String = String.Empty

            Dim sysInfo As New SYSTEM_INFO
            GetSystemInfo(sysInfo)
            ' Maps the architecture to a name suffix: ARM gives "arm", SHx gives "sh3", MIPS
            ' "mips" and Intel "x86". Any other value throws PlatformNotSupportedException.
            Select Case sysInfo.wProcessorArchitecture
                Case PROCESSOR_ARCHITECTURE_ARM
                    architecture = "arm"
                Case PROCESSOR_ARCHITECTURE_SHX
                    architecture = "sh3"
                Case PROCESSOR_ARCHITECTURE_MIPS
                    architecture = "mips"
                Case PROCESSOR_ARCHITECTURE_INTEL
                    architecture = "x86"
                Case Else
                    Throw New PlatformNotSupportedException(Core.GetExceptionString("Core_PlatformNotSupported"))
            End Select

            ' Candidates are tried in order, e.g. for ARM <dir>\poomlib-arm.dll, then
            ' <dir>\native\poomlib-arm.dll, then <dir>\native\arm\poomlib.dll. The first one that
            ' exists overwrites <dir>\poomlib.dll.
            Dim nativeLibPath As String = deviceDir & "\poomlib-" & architecture & ".dll"
            If Not File.Exists(nativeLibPath) Then nativeLibPath = deviceDir & "\native\poomlib-" & architecture & ".dll"
            If Not File.Exists(nativeLibPath) Then nativeLibPath = deviceDir & "\native\" & architecture & "\poomlib.dll"
            If File.Exists(nativeLibPath) Then
                File.Copy(nativeLibPath, deviceDir & "\poomlib.dll", True)
            Else
                Throw New PlatformNotSupportedException(Core.GetExceptionString("Core_NativeNotFound"))
            End If

            ' Reached only after a successful copy. A throw above leaves the flag as it was, so a
            ' later call searches again unless an earlier call already succeeded.
            ourLibWasFound = True
        End Sub

#End Region

#Region "Called by multiple classes to unify error processing"

        ''' <summary>
        ''' Any non-negative code, including success codes other than S_OK, returns silently; a
        ''' negative code always throws.
        ''' </summary>
        Public Shared Sub CheckHResult(ByVal hResult As Integer)
            If hResult >= S_OK Then Exit Sub

            ' Each recognized code becomes a specific .NET exception. For example, &H80040067
            ' gives InvalidOperationException with the External_InvalidReminderTime text.
            Dim hr As Core.HResult = CType(hResult, Core.HResult)

            If hr = Core.HResult.NotImplemented Then Throw New NotSupportedException(Core.GetExceptionString("External_NotImplemented"))

            If hr = Core.HResult.Aborted Then Throw New UserAbortException(GetExceptionString("External_UserAbort"))
            If hr = Core.HResult.InvalidArgument Then Throw New ArgumentException(GetExceptionString("External_InvalidArguments"))
            If hr = Core.HResult.CityInRom Then Throw New NotSupportedException(GetExceptionString("External_CityInRom"))
            If hr = Core.HResult.ClockRunning Then Throw New InvalidOperationException(GetExceptionString("External_ClockRunning"))
            If hr = Core.HResult.CantChangeDate Then Throw New ExternalException(GetExceptionString("External_CantChangeDate"))
            If hr = Core.HResult.InvalidDates Then Throw New InvalidOperationException(GetExceptionString("External_InvalidDates"))
            If hr = Core.HResult.InvalidReminderTime Then Throw New InvalidOperationException(GetExceptionString("External_InvalidReminderTime"))
            If hr = Core.HResult.OverlappingException Then Throw New InvalidOperationException(GetExceptionString("External_OverlappingException"))
            If hr = Core.HResult.AllDayMeeting Then Throw New NotSupportedException(GetExceptionString("External_AllDayMeeting"))

            ' Failed, FieldTooLarge, ExceptionSameDay, UnwantedItem, ClassNotRegistered and every
            ' unnamed negative code end up here. The raw integer is formatted into the message and
            ' kept on the ComException.
            Throw New ComException(GetExceptionString("External_GenericError", hResult), CType(hResult, Core.HResult))
        End Sub

        ''' <summary>
        ''' Lets callers test a returned code for one specific failure without going through
        ''' CheckHResult's exceptions.
        ''' </summary>
        Public Shared Function IsInvalidArgument(ByVal hResult As Integer) As Boolean
            Return (hResult = E_INVALIDARG)
        End Function

        Public Shared Function IsNotImplemented(ByVal hResult As Integer) As Boolean
            Return (hResult = E_NOTIMPL)
        End Function

        ''' <summary>
        ''' Wrapper finalizers such as OutlookTimeZone's call this to give up their native pointer.
        ''' </summary>
        Public Shared Sub ReleaseComPtr(ByVal p As IntPtr)
            PocketOutlook_ReleaseCOMPtr(p)
            p = IntPtr.Zero
        End Sub

#End Region

#Region "Type conversion"

        ''' <summary>
        ''' OLE dates count days from 1899-12-30, and the fraction is the time of day, so 1.5
        ''' becomes 1899-12-31 12:00. DATE_NONE and -109205.0 are both returned as
        ''' DateTime.MinValue.
        ''' </summary>
        Public Shared Function OleDateToDateTime(ByVal value As Double) As DateTime
            If (value = Core.DATE_NONE) OrElse _
                (value = -109205.0#) Then
                Return DateTime.MinValue
            Else
                Return New DateTime(1899, 12, 30, 0, 0, 0).AddDays(value)
            End If
        End Function

        ''' <summary>
        ''' Inverse of OleDateToDateTime. MinValue goes back to DATE_NONE, so an empty date
        ''' round-trips. Other values must lie between 1899-12-30 and midnight at the start of
        ''' 2999-12-31, or ArgumentOutOfRangeException is thrown; for example, 1900-01-01 06:00
        ''' gives 2.25.
        ''' </summary>
        Public Shared Function DateTimeToOleDate(ByVal value As DateTime) As Double
            Dim oleDate As Double = 0.0#

            If value = DateTime.MinValue Then Return Core.DATE_NONE

            If value >= New DateTime(1899, 12, 30) AndAlso value <= New DateTime(2999, 12, 31) Then
                Dim ts As TimeSpan = value.Subtract(New DateTime(1899, 12, 30))
                oleDate = ts.TotalDays
            Else
                Throw New ArgumentOutOfRangeException(GetExceptionString("Core_DateOutOfRange"))
            End If

            Return oleDate
        End Function

        ''' <summary>
        ''' True is written as 1. VariantBoolToBoolean reads any nonzero value back as True.
        ''' </summary>
        Public Shared Function BooleanToVariantBool(ByVal value As Boolean) As Integer
            If value Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Public Shared Function VariantBoolToBoolean(ByVal value As Integer) As Boolean
            Return Not (value = 0)
        End Function

        ''' <summary>
        ''' Reads the count from the first four bytes at ptr and a 32-bit data pointer from the next
        ''' four, so ptr must point at exactly that layout.
        ''' </summary>
        Public Shared Function BlobPtrToBlob(ByVal ptr As System.IntPtr) As WindowsMobile.CEBlob
            Dim result As WindowsMobile.CEBlob

            result.Count = Marshal.ReadInt32(ptr)
            result.DataPtr = New IntPtr(Marshal.ReadInt32(ptr, 4))

            Return result
        End Function

        Public Shared Function ByteArrayToBlobBlock(ByVal data As Byte()) As WindowsMobile.InteropServices.MemoryBlock
            Dim blob As New WindowsMobile.CEBlob(data)
            Return New WindowsMobile.InteropServices.MemoryBlock(blob)
        End Function

        ''' <summary>
        ''' The block is big enough to hold one marshalled CEBlob.
        ''' </summary>
        Public Shared Function AllocBlobPtr() As IntPtr
            Return WindowsMobile.InteropServices.MemoryBlock.Alloc(Marshal.SizeOf(GetType(WindowsMobile.CEBlob)))
        End Function

#End Region

#Region "String resources"

        ''' <summary>
        ''' Directory part of the module's file path; FindNativeLib uses it as the base for every
        ''' library path.
        ''' </summary>
        Private Shared Function GetAssemblyLocation(ByVal type As Type) As String
            Return Path.GetDirectoryName(type.Module.FullyQualifiedName)
        End Function

        ''' <summary>
        ''' Creates a ResourceManager over this assembly's "Exceptions" resources on every call. If
        ''' the lookup throws, for instance because the resources are missing, the text becomes
        ''' "#key#" so error reporting still produces something readable.
        ''' </summary>
        Public Shared Function GetExceptionString(ByVal key As String) As String
            Dim result As String

            Try
                Dim library As New ResourceManager("Exceptions", GetType(Core).Assembly)
                result = library.GetString(key)
            Catch exc As Exception
                result = "#" & key & "#"
            End Try

            Return result
        End Function

        ''' <summary>
        ''' The resource text is used as a composite format string; its {0}, {1} placeholders take
        ''' the arguments in order, as when CheckHResult passes the raw code for
        ''' External_GenericError.
        ''' </summary>
        Public Shared Function GetExceptionString(ByVal key As String, ByVal arg0 As Object) As String
            Return String.Format(GetExceptionString(key), arg0)
        End Function

        Public Shared Function GetExceptionString(ByVal key As String, ByVal arg0 As Object, ByVal arg1 As Object) As String
            Return String.Format(GetExceptionString(key), arg0, arg1)
        End Function

        Public Shared Function GetExceptionString(ByVal key As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object) As String
            Return String.Format(GetExceptionString(key), arg0, arg1, arg2)
        End Function

        ''' <summary>
        ''' Handles any other argument count by passing the array straight to String.Format.
        ''' </summary>
        Public Shared Function GetExceptionString(ByVal key As String, ByVal ParamArray args() As Object) As String
            Return String.Format(GetExceptionString(key), args)
        End Function

#End Region

#End Region

    End Class
End Namespace
