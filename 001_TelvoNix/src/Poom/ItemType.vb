' Fixed integer codes distinguishing appointment, contact, task and city items.
Namespace Poom
    Public Enum ItemType
        Appointment = 1
        Contact = 2
        Task = 3
        City = 102
    End Enum
End Namespace
