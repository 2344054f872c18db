' Owns the root native session object from poomlib.dll: the constructor creates it and logs on.
' Other members pass the stored pointer to a flat native call whose result code goes through
' Core.CheckHResult. Folders, the infrared folder and time zones come back as new wrappers that
' keep a reference to this application and hold their own native pointers. Logoff and IDisposable
' both end in Dispose(True), which logs off and releases the pointer, while the finalizer only
' releases it. Once disposed, the public members other than Logoff throw ObjectDisposedException.
Imports System.Runtime.InteropServices
Imports TelvoNix.Poom.Internal

Namespace Poom

    Partial Public NotInheritable Class OutlookApplication
        Implements IComWrapper, IDisposable

#Region "Declarations for Unmanaged interface IPOutlookApp"
        Private Declare Function IPOutlookApp_Create Lib "poomlib.dll" (ByRef rpApp As IntPtr) As Integer
        Private Declare Function IPOutlookApp_Logon Lib "poomlib.dll" (ByVal self As IntPtr, ByVal hWindowHandle As Integer) As Integer
        Private Declare Function IPOutlookApp_Logoff Lib "poomlib.dll" (ByVal self As IntPtr) As Integer
        Private Declare Function IPOutlookApp_GetDefaultFolder Lib "poomlib.dll" (ByVal self As IntPtr, ByVal tFolder As Integer, ByRef rpFolder As IntPtr) As Integer
        Private Declare Function IPOutlookApp_CreateCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpCity As IntPtr) As Integer
        Private Declare Function IPOutlookApp_CreateTask Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpTask As IntPtr) As Integer
        Private Declare Function IPOutlookApp_CreateContact Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpContact As IntPtr) As Integer
        Private Declare Function IPOutlookApp_CreateAppointment Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpAppointment As IntPtr) As Integer
        Private Declare Function IPOutlookApp_GetItemFromOid Lib "poomlib.dll" (ByVal self As IntPtr, ByVal Oid As Integer, ByRef rpItem As IntPtr) As Integer
        Private Declare Function IPOutlookApp_ReceiveFromInfrared Lib "poomlib.dll" (ByVal self As IntPtr) As Integer
        Private Declare Function IPOutlookApp_GetTimeZoneFromIndex Lib "poomlib.dll" (ByVal self As IntPtr, ByVal cTimeZone As Integer, ByRef rpTimeZone As IntPtr) As Integer
        Private Declare Function IPOutlookApp_get_Version Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbzVersion As IntPtr) As Integer
        Private Declare Function IPOutlookApp_get_OutlookCompatible Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbCompatible As Boolean) As Integer
        Private Declare Function IPOutlookApp_get_HomeCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpCity As IntPtr) As Integer
        Private Declare Function IPOutlookApp_put_HomeCity Lib "poomlib.dll" (ByVal self As IntPtr, ByVal pCity As IntPtr) As Integer
        Private Declare Function IPOutlookApp_get_VisitingCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpCity As IntPtr) As Integer
        Private Declare Function IPOutlookApp_put_VisitingCity Lib "poomlib.dll" (ByVal self As IntPtr, ByVal pCity As IntPtr) As Integer
        Private Declare Function IPOutlookApp_get_CurrentCityIndex Lib "poomlib.dll" (ByVal self As IntPtr, ByRef riIndex As Integer) As Integer
        Private Declare Function IPOutlookApp_put_CurrentCityIndex Lib "poomlib.dll" (ByVal self As IntPtr, ByVal iIndex As Integer) As Integer
#End Region

        ''' <summary>
        ''' Zero before creation and after disposal; Dispose(Boolean) relies on that zero to skip a
        ''' second logoff and release.
        ''' </summary>
        Private myIPOutlookApp As IntPtr

        Public Sub New()
            ' Public construction always logs on with a zero window handle; the overload taking a
            ' handle is private.
            Me.New(IntPtr.Zero)
        End Sub

        Private Sub New(ByVal windowHandle As IntPtr)
            myIPOutlookApp = IntPtr.Zero

            ' A MissingMethodException means the native entry point could not be bound.
            ' Core.FindNativeLib(True) gets one chance to locate the library before a retry, and a
            ' second failure becomes FileNotFoundException. Other failures from CheckHResult
            ' propagate unchanged.
            Try
                Core.CheckHResult(IPOutlookApp_Create(myIPOutlookApp))
            Catch ex As MissingMethodException
                Try
                    Core.FindNativeLib(True)
                    Core.CheckHResult(IPOutlookApp_Create(myIPOutlookApp))
                Catch ee As MissingMethodException
                    Throw New IO.FileNotFoundException(Core.GetExceptionString("Core_NativeNotFound"))
                End Try
            End Try

            ' ToInt32 narrows the handle to the 32-bit value the native Logon takes.
            Core.CheckHResult(IPOutlookApp_Logon(Me.ComPointer, windowHandle.ToInt32))
        End Sub

        ' Hide it from public interface
        Private Sub Logon(ByVal windowHandle As Integer)
            Core.CheckHResult(IPOutlookApp_Logon(Me.ComPointer, windowHandle))
        End Sub

        Public Sub Logoff()
            ' Logoff is just another name for Dispose. Afterwards this instance cannot log on
            ' again and its members throw ObjectDisposedException.
            Me.Dispose()
        End Sub

        Public Sub ReceiveFromInfrared()
            If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Core.CheckHResult(IPOutlookApp_ReceiveFromInfrared(Me.ComPointer))
        End Sub

        Public ReadOnly Property Version() As String
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Dim versionPtr As IntPtr = IntPtr.Zero
                ' The result is checked inside the Try so that Core.SysFreeString frees the
                ' returned string even when CheckHResult throws. PtrToStringUni copies the text
                ' into a managed string before the free.
                Dim hResult As Integer = IPOutlookApp_get_Version(Me.ComPointer, versionPtr)
                Dim versionStr As String = String.Empty
                Try
                    Core.CheckHResult(hResult)
                    versionStr = Marshal.PtrToStringUni(versionPtr)
                Finally
                    Core.SysFreeString(versionPtr)
                End Try
                Return versionStr
            End Get
        End Property

        Public Property CurrentCityIndex() As CurrentCity
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Dim result As Integer
                Dim index As Integer = 0
                result = IPOutlookApp_get_CurrentCityIndex(Me.ComPointer, index)
                Core.CheckHResult(result)
                ' The native Integer is returned as the CurrentCity enum without any range check.
                Return index
            End Get
            Set(ByVal value As CurrentCity)
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                ' The enum reaches the native call as its underlying Integer.
                Core.CheckHResult(IPOutlookApp_put_CurrentCityIndex(Me.ComPointer, value))
            End Set
        End Property

        Public WriteOnly Property HomeCity() As City
            Set(ByVal value As City)
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                ' Rejected before value.ComPointer would be read.
                Argument.VerifyNotNull("value", value)

                Core.CheckHResult(IPOutlookApp_put_HomeCity(Me.ComPointer, value.ComPointer))
            End Set
        End Property

        Public WriteOnly Property VisitingCity() As City
            Set(ByVal value As City)
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Argument.VerifyNotNull("value", value)

                Core.CheckHResult(IPOutlookApp_put_VisitingCity(Me.ComPointer, value.ComPointer))
            End Set
        End Property

        Public ReadOnly Property OutlookCompatible() As Boolean
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Dim compat As Boolean
                Dim result As Integer
                compat = False
                result = IPOutlookApp_get_OutlookCompatible(Me.ComPointer, compat)
                Core.CheckHResult(result)
                Return compat
            End Get
        End Property

        Public ReadOnly Property HasCities() As Boolean
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                ' Probes the Cities folder on every read instead of reading a stored flag, so each
                ' call costs a native round trip.
                Return Me.GetCitySupportCore
            End Get
        End Property

        Private Function GetCitySupportCore() As Boolean
            Dim theResult As Integer
            Dim folderPtr As IntPtr = IntPtr.Zero
            ' The folder pointer is fetched only to test support. Whenever the call filled it in,
            ' it is released at once, before the result code is examined.
            theResult = IPOutlookApp_GetDefaultFolder(Me.ComPointer, DefaultFolder.Cities, folderPtr)
            If Not folderPtr.Equals(IntPtr.Zero) Then Core.ReleaseComPtr(folderPtr)

            ' A not-implemented result means no cities store and yields False. Any other failure
            ' throws through CheckHResult, and success yields True.
            If Not Core.IsNotImplemented(theResult) Then
                Core.CheckHResult(theResult)
                Return True
            Else
                Return False
            End If
        End Function

        Private Function GetDefaultFolderCore(ByVal folder As DefaultFolder) As Folder
            Dim folderPtr As IntPtr = IntPtr.Zero
            ' Each call hands a new pointer to a new Folder, so repeated reads of Calendar or
            ' Contacts give separate wrappers.
            Core.CheckHResult(IPOutlookApp_GetDefaultFolder(Me.ComPointer, folder, folderPtr))
            Return New Folder(Me, folderPtr)
        End Function

        ''' <summary>
        ''' The time zone with the given index, as City.TimeZoneIndex gives it.
        ''' </summary>
        Public Function GetTimeZoneFromIndex(ByVal index As Integer) As TimeZone
            If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Dim timeZonePtr As IntPtr = IntPtr.Zero
            ' The index is passed unchecked; an index the native side rejects comes back as an
            ' exception from CheckHResult.
            Core.CheckHResult(IPOutlookApp_GetTimeZoneFromIndex(Me.ComPointer, index, timeZonePtr))
            Return New OutlookTimeZone(Me, timeZonePtr)
        End Function

        Public ReadOnly Property Infrared() As InfraredFolder
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Dim folderPtr As IntPtr = IntPtr.Zero
                ' Uses the same default-folder call as the other folders but wraps the result as
                ' InfraredFolder, which adds and sends items instead of listing them.
                Core.CheckHResult(IPOutlookApp_GetDefaultFolder(Me.ComPointer, DefaultFolder.Infrared, folderPtr))
                Return New InfraredFolder(Me, folderPtr)
            End Get
        End Property

        Public ReadOnly Property Calendar() As Folder    'property
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Return Me.GetDefaultFolderCore(DefaultFolder.Calendar)
            End Get
        End Property

        Public ReadOnly Property Contacts() As Folder    'property
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Return Me.GetDefaultFolderCore(DefaultFolder.Contacts)
            End Get
        End Property

        Public ReadOnly Property Cities() As Folder    'property
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Return Me.GetDefaultFolderCore(DefaultFolder.Cities)
            End Get
        End Property

        Public ReadOnly Property Tasks() As Folder    'property
            Get
                If meIsDisposed Then Throw New ObjectDisposedException(Me.GetType.Name)

                Return Me.GetDefaultFolderCore(DefaultFolder.Tasks)
            End Get
        End Property

#Region "IDisposable Support"
        Private meIsDisposed As Boolean = False
        Private thisSupportsCities As Boolean = False

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Makes repeated calls, such as Logoff followed by Dispose, into no-ops.
            If meIsDisposed Then Return
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
            Me.Dispose(True)
            ' The pointer is already gone, so a later finalizer pass would have nothing left to
            ' release.
            GC.SuppressFinalize(Me)
        End Sub

        Private Overloads Sub Dispose(ByVal disposing As Boolean) ' Dispose new items
            Dim result As Integer
            If Not Me.ComPointer.Equals(IntPtr.Zero) Then
                Try
                    ' Logoff runs only on an explicit Dispose; from the finalizer, disposing is
                    ' False and the pointer is only released.
                    If disposing Then
                        ' Logoff.

                        result = IPOutlookApp_Logoff(Me.ComPointer)
                        Core.CheckHResult(result)
                    End If
                Finally
                    ' ReleaseCOMObj, once: a second Logoff after a failing one finds no pointer.
                    Core.ReleaseComPtr(Me.ComPointer)
                    myIPOutlookApp = IntPtr.Zero
                End Try
            End If

            ' Reached only if Logoff succeeded or the pointer was already zero. When CheckHResult
            ' throws, the flag stays False but the pointer has been cleared, so the next Dispose
            ' comes straight here.
            meIsDisposed = True
        End Sub

        ''' <summary>
        ''' Last-chance cleanup for an instance that was never disposed: it releases the native
        ''' pointer without logging off.
        ''' </summary>
        Protected Overrides Sub Finalize()
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
            Dispose(False)
            MyBase.Finalize()
        End Sub

#End Region

        ''' <summary>
        ''' Although private, this is reachable through IComWrapper.ComPointer by code holding the
        ''' application as that interface.
        ''' </summary>
        Private ReadOnly Property ComPointer() As IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIPOutlookApp
            End Get
        End Property
    End Class 'OutlookApplication

End Namespace ' TelvoNix.Poom
