' Reads a native database information block from unmanaged memory, field by field at fixed byte
' offsets, into a managed structure. ReadFrom is the only code that fills the fields, and
' RecordsNumber and DatabaseName expose two of them.
Imports System.Runtime.InteropServices

Namespace WindowsMobile.Data
Friend Structure CEOidInfoDB
    Private myObjectType As Short
    Private myPad As Short
    Private myFlags As Integer
    Private theDatabaseName() As Char
    Private myDatabaseType As Integer
    Private theRecordsNumber As Short
    Private mySortOrdersNumber As Short
    Private mySize As Integer
    Private myFileTime As Long
    Private mySortOrderSpecs() As CESortOrderSpec

    ''' <summary>
    ''' The name buffer holds 32 UTF-16 characters, or 64 bytes, which is why the offset jumps by 64
    ''' after it.
    ''' </summary>
    Private Const CEDB_MAXDBASENAMELEN As Integer = 32 'This is in TCHARs
    Private Const CEDB_MAXSORTORDER As Integer = 4  'Max number of SORTORDERSPEC supported

    Friend Shared Function ReadFrom(ByVal ptr As IntPtr) _
        As CEOidInfoDB
        Dim offset As Integer = 0

        Dim info As New CEOidInfoDB
        info.myObjectType = Marshal.ReadInt16(ptr)
        offset += 2
        info.myPad = Marshal.ReadInt16(ptr, offset)
        offset += 2
        info.myFlags = Marshal.ReadInt32(ptr, offset)
        offset += 4
        ReDim info.theDatabaseName(CEDB_MAXDBASENAMELEN - 1)
        ' ptr2 points at the name, 8 bytes into the block, and the offsets from here on are
        ' measured from ptr2 rather than ptr.
        Dim ptr2 As New IntPtr(ptr.ToInt32 + offset)
        ' This overload of Marshal.Copy copies 32 Chars, which is 64 bytes.
        Marshal.Copy(ptr2, info.theDatabaseName, 0, CEDB_MAXDBASENAMELEN)
        ' Offset 64 from ptr2 is byte 72 of the block, that is 8 header bytes plus the 64-byte
        ' name. The database type therefore sits at 72, the record count at 76, the sort-order
        ' count at 78 and the size at 80.
        offset = 64
        info.myDatabaseType = Marshal.ReadInt32(ptr2, offset)
        offset += 4
        info.theRecordsNumber = Marshal.ReadInt16(ptr2, offset)
        offset += 2
        info.mySortOrdersNumber = Marshal.ReadInt16(ptr2, offset)
        offset += 2
        info.mySize = Marshal.ReadInt32(ptr2, offset)

        Return info
    End Function

    Public ReadOnly Property RecordsNumber() As Integer
        Get
            ' The Short count is widened to Integer.
            Return theRecordsNumber
        End Get
    End Property

    Public ReadOnly Property DatabaseName() As String
        Get
            ' The string keeps all 32 characters, including any null characters after the name.
            Return New String(theDatabaseName)
        End Get
    End Property
End Structure
End Namespace
