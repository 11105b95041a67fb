''' <summary>
''' AudioDevice subtype with no added members; the record-device factories return it.
''' </summary>
Public MustInherit Class AudioRecordLWDevice
    Inherits AudioDevice
End Class
