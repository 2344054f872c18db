Imports System.Runtime.InteropServices
Imports TelvoNix.WindowsMobile.InteropServices
Imports Microsoft.WindowsCE.Forms
Imports System.Collections.Specialized

Namespace WindowsMobile.Data

    ''' <summary>
    ''' A hidden message window that receives database notifications for every watched database. Its
    ''' events are raised on the thread that owns the window, and only while that thread pumps
    ''' messages.
    ''' </summary>
    Friend NotInheritable Class DBNotificator : Inherits MessageWindow : Implements IDisposable

        Public Event ChangeNotify As DBNotifyEventHandler
        Public Event CreateNotify As DBNotifyEventHandler
        Public Event DeleteNotify As DBNotifyEventHandler

        ''' <summary>
        ''' One entry per watched database. Dispose closes its handle and frees its request block.
        ''' </summary>
        Private Structure NotifyInfo : Implements IDisposable
            Public DBName As String
            Public Request As MemoryBlock
            Public DBHandle As IntPtr

            Public Sub New(ByVal dbName As String, ByVal request As MemoryBlock, ByVal dbHandle As IntPtr)
                Me.Request = request
                Me.DBHandle = dbHandle
                Me.DBName = dbName
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                DBNotificator.CloseHandle(Me.DBHandle)
                Me.Request.Free()
            End Sub
        End Structure

        Private Const WM_USER As Int32 = &H400
        ''' <summary>
        ''' Every message other than this one is passed on to the base WndProc.
        ''' </summary>
        Private Const WM_DBNOTIFICATION As Int32 = &H3FD
        ''' <summary>
        ''' Requests notifications that carry a CENOTIFICATION in LParam, which must be released
        ''' with CeFreeNotification.
        ''' </summary>
        Private Const CEDB_EXNOTIFICATION As Int32 = &H1
        Private Const DB_CEOID_CREATED As Int32 = &H401
        Private Const DB_CEOID_RECORD_DELETED As Int32 = &H403
        Private Const DB_CEOID_CHANGED As Int32 = &H406

        ''' <summary>
        ''' Keyed by the hash code of the database name, the same value that comes back as dwParam.
        ''' </summary>
        Private myNotifyInfos As New ListDictionary

        ''' <summary>
        ''' Field order and sizes must match the native request. dwSize is filled from the marshaled
        ''' size.
        ''' </summary>
        Private Structure CENOTIFYREQUEST ' It's a class in Microsoft API, but we treat it as structure
            Public dwSize As Int32      ' Set to sizeof(CENOTIFYREQUEST)
            Public hwnd As IntPtr       ' Handle of the window that will receive the WM_DBNOTIFICATION
            Public dwFlags As Int32     ' Reserved, must be CEDB_EXNOTIFICATION
            Public hHeap As IntPtr      ' Handle to heap for allocating blobs. If this is set to NULL, blobs will be allocated using LocalAlloc and must be freed using LocalFree.
            Public dwParam As Int32     ' Hashcode of dbName (and differentiation of notification types, and distinguishing of two systems watching one DB)
        End Structure

        ''' <summary>
        ''' Copied out of LParam with PtrToStructure, so the field order must match the native
        ''' notification.
        ''' </summary>
        Private Structure CENOTIFICATION    ' It's a class in Microsoft API, but we treat it as structure
            Public dwSize As Int32
            Public dwParam As Int32     ' From CENOTIFYREQUEST object
            Public uType As Int32       ' One of DB_CEOID_XXX
            Public guidData1 As Int32
            Public guidData2 As Int32
            Public guidData3 As Int32
            Public guidData4 As Int32
            Public oid As Int32         ' OID of the affected obejct
            Public oidParent As Int32
        End Structure

        ' HANDLE CeOpenDatabaseEx(PCEGUID pceguid, CEOID *poid, LPWSTR lpszName, CEPROPID propid, DWORD dwFlags, CENOTIFYREQUEST *pReq)
        <DllImport("coredll", _
                   EntryPoint:="CeOpenDatabaseEx", _
                   CharSet:=CharSet.Unicode, _
                   SetLastError:=True, _
                   ExactSpelling:=True)> _
        Private Shared Function CeOpenDatabaseEx( _
                        ByVal pceguid As IntPtr, _
                        ByRef poid As Int32, _
                        <MarshalAs(UnmanagedType.LPWStr)> _
                        ByVal lpszName As String, _
                        ByVal propid As Int32, _
                        ByVal dwFlags As Int32, _
                        ByVal pReq As IntPtr) As IntPtr
        End Function

        ' BOOL  CeFreeNotification(HANDLE hRequest, HANDLE hNotify)
        <DllImport("coredll", _
                   EntryPoint:="CeFreeNotification", _
                   CharSet:=CharSet.Ansi, _
                   SetLastError:=True, _
                   ExactSpelling:=True)> _
        Private Shared Function CeFreeNotification(ByVal pRequest As IntPtr, ByVal pNotify As IntPtr) As Int32
        End Function

        ' BOOL  CloseHandle(HANDLE Handle)
        <DllImport("coredll", _
                   EntryPoint:="CloseHandle", _
                   CharSet:=CharSet.Ansi, _
                   SetLastError:=True, _
                   ExactSpelling:=True)> _
        Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Int32
        End Function

        ''' <summary>
        ''' Starts watching at construction. A missing database throws because falseOnNotFound is
        ''' False.
        ''' </summary>
        Public Sub New(ByVal dbName As String)
            Me.AddWatch(dbName)
        End Sub

        Public Sub New(ByVal ParamArray dbNames() As String)
            Dim s As String

            For Each s In dbNames
                Me.AddWatch(s)
            Next
        End Sub

        Public Sub AddWatch(ByVal dbName As String)
            Me.AddWatch(dbName, False)
        End Sub

        ''' <summary>
        ''' Returns False only when falseOnNotFound is set and the database is not found. Any other
        ''' failure throws.
        ''' </summary>
        Public Function AddWatch(ByVal dbName As String, ByVal falseOnNotFound As Boolean) As Boolean
            Dim info As NotifyInfo

            ' Filling out notification request
            Dim request As New CENOTIFYREQUEST

            request.dwSize = Marshal.SizeOf(request)
            request.dwFlags = CEDB_EXNOTIFICATION
            ' This window receives the notifications, so this instance must live as long as the
            ' watch.
            request.hwnd = Me.Hwnd
            request.hHeap = IntPtr.Zero
            ' Must equal the dictionary key, so WndProc can find the entry from dwParam.
            request.dwParam = dbName.GetHashCode()                         ' For differentiation
            ' Stays allocated for the life of the watch, because CeFreeNotification needs its
            ' address. Dispose frees it.
            Dim requestBlock As New MemoryBlock(request)

            ' Open the DB
            Dim oid As Int32
            ' Marshaled so a pointer can be passed. It is freed right after the call.
            Dim guidBlock As New MemoryBlock(CEGuid.Invalid)
            Try
                info.DBHandle = CeOpenDatabaseEx(guidBlock.BaseAddress, oid, dbName, _
                    0, 0, requestBlock.BaseAddress)
            Finally
                guidBlock.Free()
            End Try
            ' No NotifyInfo owns the request block yet, so every failing path frees it here.
            ' Only a failed open (a zero or -1 handle) counts, since the last error may be stale.
            If falseOnNotFound AndAlso (info.DBHandle.Equals(IntPtr.Zero) OrElse info.DBHandle.Equals(New IntPtr(-1))) AndAlso _
                ApiHelper.GetLastError() = ApiError.FileNotFound Then
                requestBlock.Free()
                Return False
            End If
            Try
                ApiHelper.CheckResult(info.DBHandle)
            Catch e As Exception
                requestBlock.Free()
                Throw e
            End Try
            info.DBName = dbName
            info.Request = requestBlock

            ' Adding a name that is already watched, or one whose hash code matches a watched
            ' name, throws from ListDictionary.Add, after closing the handle just opened.
            Try
                Me.myNotifyInfos.Add(dbName.GetHashCode, info)
            Catch e As Exception
                info.Dispose()
                Throw e
            End Try

            Return True
        End Function

        Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
            If m.Msg <> WM_DBNOTIFICATION Then
                MyBase.WndProc(m)
            Else
                Dim info As NotifyInfo
                Dim notification As CENOTIFICATION
                ' Copied out first, because the memory behind LParam is invalid once
                ' CeFreeNotification has run.
                notification = CType(Marshal.PtrToStructure(m.LParam, GetType(CENOTIFICATION)), CENOTIFICATION)
                info = CType(myNotifyInfos(notification.dwParam), NotifyInfo)

                ' Freed before any event is raised, so handlers never see the native notification.
                ApiHelper.CheckResult(CeFreeNotification(info.Request.BaseAddress, m.LParam))

                Dim args As New DBNotifyEventArgs(notification.oid, notification.oidParent, _
                                                    notification.dwParam, info.DBName)

                ' Other notification types are freed but raise no event.
                Select Case notification.uType
                    Case DB_CEOID_CREATED   ' A new record or database was created
                        RaiseEvent CreateNotify(Me, args)
                    Case DB_CEOID_CHANGED   ' Property in a record changed or record was moved 
                                            ' between databases in store
                        RaiseEvent ChangeNotify(Me, args)
                    Case DB_CEOID_RECORD_DELETED    ' A record was deleted from a database
                        ' This code will never be executed.
                        ' As described in MSDN, DB_CEOID_RECORD_DELETED is returned only
                        ' when the database opens by calling CeOpenDatabaseEx with Db_Blind
                        RaiseEvent DeleteNotify(Me, args)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Closes every watched handle and frees its request before the window is destroyed.
        ''' </summary>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dim de As DictionaryEntry
            Dim entries As IDictionaryEnumerator = Me.myNotifyInfos.GetEnumerator

            While entries.MoveNext
                de = CType(entries.Current, DictionaryEntry)
                ' Dispose runs on the stored copy, which closes its handle and frees its request
                ' block.
                CType(de.Value, IDisposable).Dispose()
            End While

            MyBase.Dispose()
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Runs only if Dispose was not called, since Dispose suppresses finalization.
        ''' </summary>
        Protected Overloads Overrides Sub Finalize()
            Dim de As DictionaryEntry
            Dim entries As IDictionaryEnumerator = Me.myNotifyInfos.GetEnumerator

            While entries.MoveNext
                de = CType(entries.Current, DictionaryEntry)
                CType(de.Value, IDisposable).Dispose()
            End While
        End Sub

    End Class

End Namespace
