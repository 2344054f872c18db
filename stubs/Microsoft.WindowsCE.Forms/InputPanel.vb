' Stand-in for the Windows Mobile soft keyboard (Microsoft.WindowsCE.Forms.InputPanel), which
' this machine does not have: it only keeps whether the keyboard is shown.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class
End Namespace
