' Wraps the native infrared folder. AddItem queues items tagged with their item type, and
' SendToInfrared then transmits the folder's contents, so the calls must come in that order. Like
' Folder, it owns its pointer and releases it only when finalized.
Imports TelvoNix.Poom.Internal

Namespace Poom

    Public NotInheritable Class InfraredFolder
        Implements IComWrapper
#Region "Declarations for Unmanaged interface IFolder"
        Private Declare Function IFolder_AddItemToInfraredFolder Lib "poomlib.dll" (ByVal pIFolder As IntPtr, ByVal tItemType As Integer, ByVal pItem As IntPtr) As Integer
        Private Declare Function IFolder_SendToInfrared Lib "poomlib.dll" (ByVal pIFolder As IntPtr) As Integer
#End Region

        Private theApplication As OutlookApplication
        Private myIFolder As IntPtr

        Friend Sub New(ByVal application As OutlookApplication, ByVal pIFolder As IntPtr)
            theApplication = application
            myIFolder = pIFolder
        End Sub

        Public ReadOnly Property Application() As OutlookApplication
            Get
                Return theApplication
            End Get
        End Property

        ''' <summary>
        ''' Puts the item in the folder; SendToInfrared sends what the folder holds.
        ''' </summary>
        Public Sub AddItem(ByVal item As OutlookItem)
            ' A null item is rejected before its ComPointer would be read.
            Argument.VerifyNotNull("item", item)

            ' City is the fallback value. The three independent checks below then overwrite it, so
            ' an Appointment, Contact or Task is tagged with its own type and any other
            ' OutlookItem goes as City.
            Dim type As ItemType = ItemType.City
            If TypeOf item Is Appointment Then type = ItemType.Appointment
            If TypeOf item Is Contact Then type = ItemType.Contact
            If TypeOf item Is Task Then type = ItemType.Task
            Core.CheckHResult(IFolder_AddItemToInfraredFolder(Me.ComPointer, type, item.ComPointer))
        End Sub

        Public Sub SendToInfrared()
            ' Sends whatever AddItem has queued; a native failure code is raised as an exception
            ' by Core.CheckHResult.
            Core.CheckHResult(IFolder_SendToInfrared(Me.ComPointer))
        End Sub

        Friend ReadOnly Property ComPointer() As IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIFolder
            End Get
        End Property

        ''' <summary>
        ''' This is the only release of the folder pointer, so it lives until this wrapper is
        ''' collected.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Core.ReleaseComPtr(Me.ComPointer)

            MyBase.Finalize()
        End Sub
    End Class

End Namespace ' TelvoNix.Poom
