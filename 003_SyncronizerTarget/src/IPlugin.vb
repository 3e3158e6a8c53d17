''' <summary>
''' Contract for a pluggable synchronization target. It receives repository transactions through a
''' tracking session to process or cache, and compares transaction payloads. It synchronizes and
''' reconciles against XPO sessions, with Synchronize saving to the user object unless told
''' otherwise. It checks and counts its license using SQL connection details. After processing it
''' exposes the current transaction, the user and a success flag.
''' </summary>
Public Interface IPlugin

    ReadOnly Property Transaction As Repository.Transaction
    ReadOnly Property User As Repository.User
    ReadOnly Property UpdateSuccess As Boolean

    Function ProcessTransaction(ByRef trackingSession As Repository.RepositorySession, ByRef transaction As Repository.Transaction) As Boolean
    ReadOnly Property ID As String
    ReadOnly Property Connection As Object
    Sub Initialize()
    Sub Synchronize(ByRef synchSession As DevExpress.Xpo.Session, Optional ByVal SaveToUserObject As Boolean = True)
    Sub Reconcile(ByRef syncSession As DevExpress.Xpo.Session, ByRef reconcileSession As DevExpress.Xpo.Session)

    Function UpdateCache(ByRef trackingSession As Repository.RepositorySession, ByRef transaction As Repository.Transaction, ByVal timestamp As Date) As DevExpress.Xpo.XPObject
    Function PayloadsEqual(ByRef Transaction1 As Repository.Transaction, ByRef Transaction2 As Repository.Transaction) As Boolean

    Function IsLicensed(SqlServer As String, SqlUser As String, SqlPassword As String, SqlDB As String) As Boolean
    Sub UpdateLicenseCount(ByRef CounterSession As DevExpress.Xpo.Session)

End Interface
