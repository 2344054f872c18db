' Abstract base for item wrappers. A derived class passes in the owning OutlookApplication and a
' native item pointer. The base exposes that pointer through IComWrapper and hands it to
' ReleaseComPtr when the object is finalized. Save, Delete and Copy are left to each derived item
' type.
Imports TelvoNix.Poom.Internal.Core

Namespace Poom
    Public MustInherit Class OutlookItem
        Implements IComWrapper

        Private theApplication As OutlookApplication
        Private myIItem As IntPtr

#Region "Saving And Deleting"

        Public MustOverride Sub Save()
        Public MustOverride Sub Delete()

#End Region

#Region "Copy"

        Public MustOverride Function Copy() As OutlookItem

#End Region

#Region "Implementation"

        Public ReadOnly Property Application() As OutlookApplication
            Get
                Return theApplication
            End Get
        End Property

        Protected Friend Sub New(ByVal application As OutlookApplication, ByVal pIItem As IntPtr)
            theApplication = application
            myIItem = pIItem
        End Sub

        Friend ReadOnly Property ComPointer() As System.IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIItem
            End Get
        End Property

        Protected Overrides Sub Finalize()
            ' This runs on the finalizer thread, and the stored pointer is released before the
            ' base finalizer runs.
            ReleaseComPtr(ComPointer)
            MyBase.Finalize()
        End Sub

#End Region

    End Class
End Namespace
