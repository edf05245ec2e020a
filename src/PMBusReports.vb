''' <summary>
''' Two serializable enums: outcome codes for PMBus operations, where Success is the zero default,
''' and a Low/High logic level.
''' </summary>
<Serializable()> _
Public Enum PMBusStatus
    Success
    InvalidResponse
    GeneralFailure
    InvalidAddress
    InvalidLength
    DriverError
    AdapterDetached
    UnsupportedFeature
    SimulatedError
    Skipped
    BadEncoding
    Invalid
    WriteReadBackNACKed
    WriteReadBackMismatch
End Enum

<Serializable()> _
Public Enum LogicLevel
    Low
    High
End Enum
