Namespace Poom
    ''' <summary>
    ''' Implemented by every wrapper of a native Pocket Outlook object.
    ''' </summary>
    Friend Interface IComWrapper
        ReadOnly Property ComPointer() As IntPtr
    End Interface
End Namespace
