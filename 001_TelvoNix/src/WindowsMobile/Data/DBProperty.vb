' Mirrors one native record property. The low 16 bits of its ID pick a type code, and two 32-bit
' slots hold the value, read according to that type. PropertyDatabase.ReadRecord copies each
' property out of a native buffer with Marshal.PtrToStructure, and Value turns it into a managed
' object.
Imports System.Runtime.InteropServices

Namespace WindowsMobile.Data

    ''' <summary>
    ''' Field order and sizes must match the native layout: the ID, two 16-bit fields, then eight
    ''' bytes of value, which ReadRecord steps over with Marshal.SizeOf.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Class DBProperty
        Private Const CEVT_I2 As Int32 = 2
        Private Const CEVT_UI2 As Int32 = 18
        Private Const CEVT_I4 As Int32 = 3
        Private Const CEVT_UI4 As Int32 = 19
        Private Const CEVT_FILETIME As Int32 = 64
        Private Const CEVT_LPWSTR As Int32 = 31
        Private Const CEVT_BLOB As Int32 = 65
        Private Const CEVT_BOOL As Int32 = 11
        Private Const CEVT_R8 As Int32 = 5

        Private myID As Int32
        Private myLength As Int16
        Private myFlags As Int16
        Private myValue1 As Int32
        Private myValue2 As Int32

        Public Sub New()
        End Sub

        Private Shared Function TypeFromPropID(ByVal id As Integer) As DBPropertyType
            ' Keeps the low word only, so an ID of &H10003 gives type code 3.
            Return CType(id And &HFFFF, DBPropertyType)
        End Function

        Public ReadOnly Property Type() As DBPropertyType
            Get
                Return TypeFromPropID(myID)
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                Select Case Me.Type
                    Case DBPropertyType.Boolean
                        Throw New NotSupportedException
                    Case DBPropertyType.CeBlob
                        ' The first slot holds the byte count and the second holds the address of
                        ' the bytes.
                        Return New CEBlob(Me.myValue1, New IntPtr(myValue2))
                    Case DBPropertyType.FileTime
                        Throw New NotSupportedException
                    Case DBPropertyType.Int16, DBPropertyType.UInt16
                        ' Keeps the low two bytes of the first slot as a signed value, so
                        ' &H0000FFFF gives -1.
                        Return BitConverter.ToInt16(BitConverter.GetBytes(Me.myValue1), 0)
                    Case DBPropertyType.Int32, DBPropertyType.UInt32
                        Return Me.myValue1
                    ' For example, value2 = &H3FF00000 and value1 = 0 give 1.0; the mask keeps a
                    ' negative low half from being sign-extended into the high half.
                    Case DBPropertyType.Double
                        ' Code 5 is an 8-byte double, its low half first.
                        Return BitConverter.Int64BitsToDouble((CType(Me.myValue2, Int64) << 32) Or (Me.myValue1 And &HFFFFFFFFL))
                    Case DBPropertyType.String
                        ' The first slot holds the address of a null-terminated UTF-16 string.
                        Return Marshal.PtrToStringUni(New IntPtr(Me.myValue1))
                    Case Else
                        Throw New NotSupportedException
                End Select
            End Get
        End Property

    End Class
End Namespace
