' Wraps a native folder pointer obtained from the application and exposes the folder's default
' item type and its item collection. It does this through flat calls into poomlib.dll, each taking
' the pointer as its first argument. Every native result code goes through Core.CheckHResult, so a
' failing call surfaces as an exception rather than as a bad value. The pointer is released only
' by the finalizer.
Imports TelvoNix.Poom.Internal

Namespace Poom

    Public NotInheritable Class Folder
        Implements IComWrapper

#Region "Declarations for Unmanaged interface IFolder"
        Private Declare Function IFolder_get_Items Lib "poomlib.dll" (ByVal pIFolder As IntPtr, ByRef pItemCollection As IntPtr) As Integer
        Private Declare Function IFolder_get_DefaultItemType Lib "poomlib.dll" (ByVal pIFolder As IntPtr, ByRef tItemType As Integer) As Integer
        Private Declare Function IFolder_ReceiveFromInfrared Lib "poomlib.dll" (ByVal pIFolder As IntPtr, ByRef pItemCollection As IntPtr) As Integer
#End Region

        ''' <summary>
        ''' Takes ownership of pIFolder; within this class, Finalize is the only place that releases
        ''' it.
        ''' </summary>
        Friend Sub New(ByVal application As OutlookApplication, ByVal pIFolder As IntPtr)
            theApplication = application
            myIFolder = pIFolder
        End Sub

        Public ReadOnly Property Application() As OutlookApplication
            Get
                Return theApplication
            End Get
        End Property

        Public ReadOnly Property DefaultItemType() As ItemType
            Get
                Dim type As Integer = 0

                Core.CheckHResult(IFolder_get_DefaultItemType(Me.ComPointer, type))
                ' The native integer is returned as ItemType without any range check, so whatever
                ' value the library reports passes straight through.
                Return type
            End Get
        End Property

        Public ReadOnly Property Items() As OutlookItemCollection
            Get
                Dim pItems As IntPtr = IntPtr.Zero
                Core.CheckHResult(IFolder_get_Items(Me.ComPointer, pItems))
                ' Each read makes a new native call and builds a new collection wrapper that holds
                ' this folder, so keep the result rather than reading Items repeatedly in a loop.
                Return New OutlookItemCollection(Me, pItems)
            End Get
        End Property

        Friend ReadOnly Property ComPointer() As IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIFolder
            End Get
        End Property

#Region "Private Members"
        Private theApplication As OutlookApplication
        Private myIFolder As IntPtr
#End Region

        ''' <summary>
        ''' There is no Dispose path, so the native folder stays alive until garbage collection runs
        ''' this on the finalizer thread.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Core.ReleaseComPtr(Me.ComPointer)

            MyBase.Finalize()
        End Sub
    End Class

End Namespace ' TelvoNix.Poom
