Imports TelvoNix.Poom.Internal

Namespace Poom
    ''' <summary>
    ''' The items of a folder. AddNew makes a new item of the folder's DefaultItemType; it gets its
    ''' Oid when it is first saved.
    ''' </summary>
    Public NotInheritable Class OutlookItemCollection
        Implements IComWrapper

        ''' <summary>
        ''' Native add: writes the new item's pointer into rpItem and returns an HRESULT, which goes
        ''' through Core.CheckHResult before the pointer is wrapped.
        ''' </summary>
        Private Declare Function IPOutlookItemCollection_Add Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpItem As IntPtr) As Integer

        ''' <summary>
        ''' AddNew reads this folder's DefaultItemType and Application on each call, so the wrapper
        ''' type follows the folder.
        ''' </summary>
        Private theFolder As Folder
        ''' <summary>
        ''' Native collection pointer, handed out by ComPointer and released in Finalize.
        ''' </summary>
        Private myIItems As IntPtr

        Friend Sub New(ByVal folder As Folder, ByVal pIItems As IntPtr)
            theFolder = folder
            myIItems = pIItems
        End Sub

        Public Function AddNew() As OutlookItem
            Dim pItem As IntPtr = IntPtr.Zero
            Core.CheckHResult(IPOutlookItemCollection_Add(Me.ComPointer, pItem))
            ' Appointment, Contact and Task get their own wrappers; any other item type, City
            ' included, falls through to a City wrapper.
            Select Case theFolder.DefaultItemType
                Case ItemType.Appointment
                    Return New Appointment(theFolder.Application, pItem)
                Case ItemType.Contact
                    Return New Contact(theFolder.Application, pItem)
                Case ItemType.Task
                    Return New Task(theFolder.Application, pItem)
                Case Else
                    Return New City(theFolder.Application, pItem)
            End Select
        End Function

        Friend ReadOnly Property ComPointer() As IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIItems
            End Get
        End Property

        ''' <summary>
        ''' Runs only at collection time, so the native collection lives as long as this wrapper
        ''' stays reachable.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Core.ReleaseComPtr(Me.ComPointer)
            MyBase.Finalize()
        End Sub
    End Class
End Namespace
