Namespace RFID.EPCglobal.LLRP
' LLRP 1.0.1 enumerations, with the members the callers use; values are the wire values.

Public Enum StatusCode As UInt16
    M_Success = 0
    M_ParameterError = 100
    M_FieldError = 101
    M_UnexpectedParameter = 102
    M_MissingParameter = 103
    M_DuplicateParameter = 104
    M_OverflowParameter = 105
    M_OverflowField = 106
    M_UnknownParameter = 107
    M_UnknownField = 108
    M_UnsupportedMessage = 109
    M_UnsupportedVersion = 110
    M_UnsupportedParameter = 111
    P_ParameterError = 200
    P_FieldError = 201
    P_UnexpectedParameter = 202
    P_MissingParameter = 203
    P_DuplicateParameter = 204
    P_OverflowParameter = 205
    P_OverflowField = 206
    P_UnknownParameter = 207
    P_UnknownField = 208
    P_UnsupportedParameter = 209
    A_Invalid = 300
    A_OutOfRange = 301
    R_DeviceError = 401
End Enum

Public Enum NotificationEventType
    GPIEvent = 1
    ReportBufferFillWarning = 3
    ReaderExceptionEvent = 4
    AISpecEvent = 6
    AntennaEvent = 8
End Enum

Public Enum ROSpecStartTriggerType
    Immediate = 1
End Enum

Public Enum ROSpecStopTriggerType
    Null = 0
    Duration = 1
End Enum

Public Enum AISpecStopTriggerType
    Null = 0
    Duration = 1
End Enum

Public Enum ROSpecState
    Disabled = 0
End Enum

Public Enum AirProtocols
    EPCGlobalClass1Gen2 = 1
End Enum

Public Enum ROReportTriggerType
    Upon_N_Tags_Or_End_Of_ROSpec = 2
End Enum

Public Enum C1G2TruncateAction
    UnspecifiedC0 = 0
End Enum

Public Enum C1G2MemoryBank
    Reserved = 0
    TID = 2
End Enum

''' <summary>
''' GET_READER_CONFIG's RequestedData (LLRP 0 All ... 11 EventsAndReports; values other than those
''' named here pass through as numbers). ReaderCapabilities is no LLRP value: LLRPComm sends
''' GET_READER_CAPABILITIES(All) for it instead.
''' </summary>
Public Enum GetReaderConfigRequestedData
    All = 0
    ReaderCapabilities = 1000
End Enum

Public Enum C1G2WriteOpResults
    Success = 0
    Tag_Memory_Overrun_Error = 1
    Tag_Memory_Locked_Error = 2
    Insufficient_Power = 3
    Nonspecific_Tag_Error = 4
    No_Response_From_Tag = 5
    Nonspecific_Reader_Error = 6
End Enum
End Namespace
