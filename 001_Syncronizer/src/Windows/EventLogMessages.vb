Namespace Windows
    ' Event ids the framework writes to the event log.
    Public Enum EventLogMessages
        Syncronizer_SQL_Server_Connection_Create_Error = 1000
        Syncronizer_SQL_Server_Connection_Retry_Error = 1001
    End Enum
End Namespace
