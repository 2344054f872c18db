Imports System.Runtime.InteropServices
Imports System.IO
Imports TelvoNix.WindowsMobile.InteropServices

Namespace WindowsMobile.Data
    ''' <summary>
    ''' Wraps one open database handle and its seek pointer. Once Dispose closes the handle, no
    ''' other member may be used.
    ''' </summary>
    Friend NotInheritable Class PropertyDatabase : Implements IDisposable
        Private myDBHandle As IntPtr
        Private theName As String
        Private theOid As Int32
        Private theRecordsCount As Int32 ' Information read from device

        ''' <summary>
        ''' The name stays empty here and is filled lazily from the device by ReadDBInformation.
        ''' </summary>
        Private Sub New(ByVal handle As IntPtr, ByVal oid As Int32)
            Me.myDBHandle = handle
            Me.theOid = oid
        End Sub
        Private Sub New(ByVal handle As IntPtr, ByVal oid As Int32, ByVal name As String)
            Me.New(handle, oid)
            Me.theName = name
        End Sub

        ''' <summary>
        ''' Throws if the returned handle is zero or -1.
        ''' </summary>
        Shared Function Open(ByVal name As String) As PropertyDatabase
            Dim dbHandle As IntPtr
            Dim oid As Int32

            ' oid is zero on entry, so the database is looked up by name and the call writes back
            ' the oid it found. With CEDB_AUTOINCREMENT, each successful read moves the seek
            ' pointer to the next record.
            dbHandle = Native.CeOpenDatabaseEx(CEGuid.Invalid, oid, name, 0, Native.CEDB_AUTOINCREMENT, IntPtr.Zero)
            ApiHelper.CheckResult(dbHandle)

            Return New PropertyDatabase(dbHandle, oid)
        End Function

        ''' <summary>
        ''' Returns the record at the seek pointer, or Nothing once the pointer is past the last
        ''' record.
        ''' </summary>
        Public Function ReadRecord() As DBRecord
            Dim structSize As Integer = Marshal.SizeOf(GetType(DBProperty))
            Dim oid As Int32 ' receives OID of record 
            Dim result As Int32

            ' Determining necessary buffer size
            Dim returnedBufferSize As Integer ' receives size of memory block for storing props in bytes 

            ' First query the size of the buffer
            result = Native.CeReadRecordPropsEx(myDBHandle, 0, 0, IntPtr.Zero, IntPtr.Zero, returnedBufferSize, IntPtr.Zero)
            ' This probe passes no buffer. A zero result with InsufficientBuffer is the expected
            ' outcome, and returnedBufferSize then holds the byte count needed.
            If result = 0 Then
                Dim errorCode As ApiError = ApiHelper.GetLastError()
                Select Case errorCode
                    Case ApiError.InsufficientBuffer
                        ' This is perhaps normal, no better workaround has been found so far
                    Case ApiError.NoMoreItems
                        ' NoMoreItems means the seek pointer is past the end. Callers treat
                        ' Nothing as the end of data.
                        Return Nothing
                    Case Else
                        ApiHelper.ThrowException(errorCode)
                End Select
            End If

            ' Querying props of current record
            Dim propsCount As Int32 ' receives the number of properties read
            ' Passes the size back in so the second call fills this block in place.
            Dim buffer As New MemoryBlock(returnedBufferSize)
            Dim ptr As IntPtr
            ' On success this call returns the record's oid, and zero on failure.
            oid = Native.CeReadRecordPropsEx(myDBHandle, 0, propsCount, IntPtr.Zero, buffer.BaseAddress, returnedBufferSize, IntPtr.Zero)
            If oid = 0 Then
                Dim errorCode As ApiError = ApiHelper.GetLastError()
                ' Uses the same end-of-data rule as the probe call.
                If errorCode = ApiError.NoMoreItems Then
                    Return Nothing
                Else
                    ApiHelper.ThrowException(errorCode)
                End If
            End If
            ' The strings and blobs follow the properties in the buffer, so only the count read
            ' tells how many properties there are.
            Dim props() As DBProperty = New DBProperty(propsCount - 1) {}
            ptr = buffer.BaseAddress
            For i As Integer = 0 To props.Length - 1
                props(i) = CType(Marshal.PtrToStructure(ptr, GetType(DBProperty)), DBProperty)
                ' Advances structSize bytes per entry. The arithmetic goes through ToInt32, so it
                ' holds only for 32-bit addresses.
                ptr = New IntPtr(ptr.ToInt32() + structSize)
            Next
            ' Ensure that buffer won't be freed by GC while we still need it (for Marshal.PtrToStructure)
            GC.KeepAlive(buffer)

            ' The record keeps the oid from the read and the properties in buffer order.
            Dim theRecord As New DBRecord(oid)
            theRecord.Properties.AddRange(props)
            Return theRecord
        End Function

        ''' <summary>
        ''' Moves the seek pointer relative to origin. For the native seek types, offset counts
        ''' records, not bytes.
        ''' </summary>
        Public Sub Seek(ByVal offset As Int32, ByVal origin As SeekOrigin)
            Dim nativeSeek As Int32
            Dim retCode As Int32

            Select Case origin
                Case SeekOrigin.Begin
                    nativeSeek = Native.CEDB_SEEK_BEGINNING
                Case SeekOrigin.Current
                    nativeSeek = Native.CEDB_SEEK_CURRENT
                Case SeekOrigin.End
                    nativeSeek = Native.CEDB_SEEK_END
            End Select
            ' The index out-parameter is passed as a null pointer because the new position is not
            ' needed.
            retCode = Native.CeSeekDatabase(myDBHandle, nativeSeek, offset, IntPtr.Zero)
            ApiHelper.CheckResult(retCode)
        End Sub

        ''' <summary>
        ''' Positions the seek pointer on the record with this oid, so the next ReadRecord returns
        ''' that record.
        ''' </summary>
        Public Sub Seek(ByVal oid As Int32)
            Dim retCode As Int32
            Dim nativeSeek As Int32

            nativeSeek = Native.CEDB_SEEK_CEOID
            retCode = Native.CeSeekDatabase(myDBHandle, nativeSeek, oid, IntPtr.Zero)
            ApiHelper.CheckResult(retCode)
        End Sub

        ''' <summary>
        ''' Reloads the record count, and the name only if it is still empty, from the device's
        ''' object info.
        ''' </summary>
        Private Sub ReadDBInformation()
            ' The block is freed in the Finally, so ReadFrom must copy everything out before it
            ' goes.
            Dim infoBlock As New MemoryBlock(124)
            Dim info As CEOidInfoDB

            Try
                Dim result As Int32
                ' Looked up under the System GUID by the oid obtained in Open.
                result = Native.CeOidGetInfoEx(CEGuid.System, Oid, infoBlock.BaseAddress)
                ApiHelper.CheckResult(result)
                info = CEOidInfoDB.ReadFrom(infoBlock.BaseAddress)
                GC.KeepAlive(infoBlock)
            Finally
                infoBlock.Free()
            End Try

            ' Runs after the Finally and uses only values already copied into info. If the call
            ' threw, the fields stay unchanged.
            Me.theRecordsCount = info.RecordsNumber
            ' An existing name is kept. In this comparison Nothing also equals "", so a name never
            ' set is filled in.
            If Me.theName = "" Then Me.theName = info.DatabaseName
        End Sub

        ''' <summary>
        ''' Queries the device on every read, so the count includes records added since the last
        ''' call.
        ''' </summary>
        Public ReadOnly Property RecordsCount() As Int32
            Get
                ReadDBInformation()
                Return theRecordsCount
            End Get
        End Property

        Public ReadOnly Property Oid() As Int32
            Get
                Return theOid
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                ' Open never sets a name, so the first access reads it from the device. Later
                ' accesses reuse it.
                If Len(theName) = 0 Then
                    ReadDBInformation()
                End If

                Return theName
            End Get
        End Property

        ''' <summary>
        ''' Closes the database handle that every other member depends on.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Releasing unmanaged resources
            Native.CloseHandle(myDBHandle)
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overloads Overrides Sub Finalize()
            ' Invoking Dispose() in finalizer guarantees that no more unmanaged resources 
            '   will remain unreleased
            Me.Dispose()
        End Sub

        Private NotInheritable Class Native
            Public Const CEDB_AUTOINCREMENT As Int32 = &H1 ' Prop id will be set automatically
            Public Const CEDB_SEEK_CEOID As Int32 = &H1 ' Seek to particular record id
            Public Const CEDB_SEEK_BEGINNING As Int32 = &H2 ' Seek relative to the beginning of the database
            Public Const CEDB_SEEK_END As Int32 = &H4 ' Seek relative to the end of the database
            Public Const CEDB_SEEK_CURRENT As Int32 = &H8 ' Seek relative to the current seek pointer
            Public Const CEDB_SEEK_VALUESMALLER As Int32 = &H10 ' Seek to record with the largest key value less than the supplied key value
            Public Const CEDB_SEEK_VALUEFIRSTEQUAL As Int32 = &H20 ' Seek to the first record with a key value equal to the supplied key value
            Public Const CEDB_SEEK_VALUEGREATER As Int32 = &H40 ' Seek to record with the smallest key value greater than the supplied key value
            Public Const CEDB_SEEK_VALUENEXTEQUAL As Int32 = &H80 ' Key value greater than or euqal to the supplied value
            Public Const CEDB_PROPNOTFOUND As Int32 = &H100 ' Return a record that has the key property not present. Valid for CeSeekDatabase and CeFindFirstDatabase.
            Public Const CEDB_MAXDBASENAMELEN As Int32 = 32 ' Longest allowed database name, including the terminating zero character
            Public Const CEDB_MAXSORTORDER As Int32 = 4 ' Maximum number of sorting fields

            ' HANDLE CeOpenDatabaseEx(PCEGUID pceguid, CEOID *poid, LPWSTR lpszName, CEPROPID propid, DWORD dwFlags, CENOTIFYREQUEST *pReq)
            <DllImport("coredll", _
                       EntryPoint:="CeOpenDatabaseEx", _
                       CharSet:=CharSet.Unicode, _
                       SetLastError:=True, _
                       ExactSpelling:=True)> _
            Public Shared Function CeOpenDatabaseEx( _
                              ByRef pceguid As CEGuid, _
                              ByRef poid As Int32, _
                              <MarshalAs(UnmanagedType.LPWStr)> _
                              ByVal lpszName As String, _
                              ByVal propid As Int32, _
                              ByVal dwFlags As Int32, _
                              ByVal pReq As IntPtr) As IntPtr
            End Function

            ' BOOL  CloseHandle(HANDLE Handle)
            <DllImport("coredll", _
                       EntryPoint:="CloseHandle", _
                       CharSet:=CharSet.Ansi, _
                       SetLastError:=True, _
                       ExactSpelling:=True)> _
            Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Int32
            End Function

            ''' <summary>
            ''' With zero property ids and a null id array, the call reads every property of the
            ''' record.
            ''' </summary>
            <DllImport("coredll", _
                       EntryPoint:="CeReadRecordPropsEx", _
                       CharSet:=CharSet.Ansi, _
                       SetLastError:=True, _
                       ExactSpelling:=True)> _
            Public Shared Function CeReadRecordPropsEx( _
                        ByVal hDbase As IntPtr, _
                        ByVal dwFlags As Int32, _
                        ByRef lpcPropID As Int32, _
                        ByVal rgPropID As IntPtr, _
                        ByRef lplpBuffer As IntPtr, _
                        ByRef lpcbBuffer As Int32, _
                        ByVal hHeap As IntPtr) As Int32
            End Function

            ' BOOL CeSeekDatabase(HANDLE hDatabase, DWORD dwSeekType, DWORD dwValue, SORDERSPEC *rgspecOrderSpec, DWORD cspec, DWORD *dwIndex
            <DllImport("coredll", _
                       EntryPoint:="CeSeekDatabase", _
                       CharSet:=CharSet.Ansi, _
                       SetLastError:=True, _
                       ExactSpelling:=True)> _
            Public Shared Function CeSeekDatabase( _
                        ByVal hDatabase As IntPtr, _
                        ByVal dwSeekType As Int32, _
                        ByVal dwValue As Int32, _
                        ByRef lpdwIndex As Int32) As Int32
            End Function

            ''' <summary>
            ''' Overload that takes the index as IntPtr, so callers can pass a null pointer when the
            ''' resulting index is not wanted.
            ''' </summary>
            <DllImport("coredll", _
                       EntryPoint:="CeSeekDatabase", _
                       CharSet:=CharSet.Ansi, _
                       SetLastError:=True, _
                       ExactSpelling:=True)> _
            Public Shared Function CeSeekDatabase( _
                            ByVal hDatabase As IntPtr, _
                            ByVal dwSeekType As Int32, _
                            ByVal dwValue As Int32, _
                            ByVal lpdwIndex As IntPtr) As Int32
            End Function

            ' BOOL CeOidGetInfoEx(PCEGUID pceguid, CEOID oid, CEOIDINFO *poidInfo)
            <DllImport("coredll", _
                        EntryPoint:="CeOidGetInfoEx", _
                        CharSet:=CharSet.Ansi, _
                        SetLastError:=True, _
                        ExactSpelling:=True)> _
            Public Shared Function CeOidGetInfoEx( _
                                ByRef pceguid As CEGuid, _
                                ByVal oid As Int32, _
                                ByVal poidInfo As IntPtr) As Int32
            End Function

        End Class
    End Class
End Namespace
