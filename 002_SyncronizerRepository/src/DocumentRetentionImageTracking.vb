' Persistent record, stored through DevExpress XPO, that tracks one image item against the
' DocumentRetentionRule it belongs to. It carries a set of string columns whose names start with
' ABA, plus a progress trail for each retention step: suspension state with reason and retry
' count, then completed flags and timestamps for mark-for-deletion, index deletion, storage
' deletion and the notification email. Every setter goes through XPO's SetPropertyValue, so a
' change is recorded on the object and written when its session commits. Unset timestamps hold
' DateTime.MinValue, except the purge date, which starts thirty days after construction.
Imports DevExpress.Xpo
Imports System

Public Class DocumentRetentionImageTracking
    Inherits XPObject

    ''' <summary>
    ''' Constructor XPO uses to create or load the object within a given session. Field initializers
    ''' run on every construction, and for a loaded row the stored values then replace them.
    ''' </summary>
    Public Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub
    ''' <summary>
    ''' Implicitly calls XPObject's parameterless constructor, which binds the object to XPO's
    ''' default session instead of one supplied by the caller.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Plain persistent reference to the owning rule: there is no Association attribute, so it is
    ''' only a foreign key column and the rule class exposes no collection of tracking rows.
    ''' </summary>
    Public Property DocumentRetentionRule() As DocumentRetentionRule
        Get
            Return _DocumentRetentionRule
        End Get
        Set(ByVal Value As DocumentRetentionRule)
            ' The name passed to SetPropertyValue must equal the property name, because XPO uses
            ' it for change notification and to mark the member as modified.
            SetPropertyValue(Of DocumentRetentionRule)("DocumentRetentionRule", _DocumentRetentionRule, Value)
        End Set
    End Property
    Dim _DocumentRetentionRule As DocumentRetentionRule


    ''' <summary>
    ''' Plain persisted flag that defaults to False; this class attaches no behaviour to it.
    ''' </summary>
    Public Property DocumentRetentionImageTrackingNeverDeleteThisImage() As Boolean
        Get
            Return _DocumentRetentionImageTrackingNeverDeleteThisImage
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("DocumentRetentionImageTrackingNeverDeleteThisImage", _DocumentRetentionImageTrackingNeverDeleteThisImage, Value)
        End Set
    End Property
    Dim _DocumentRetentionImageTrackingNeverDeleteThisImage As Boolean


    ''' <summary>
    ''' Nothing for a DateTime is DateTime.MinValue, the same sentinel the action timestamps below
    ''' set explicitly, so comparing with DateTime.MinValue shows whether a time was ever assigned.
    ''' </summary>
    Public Property DocumentRetentionImageTrackingCreateDateTime() As DateTime
        Get
            Return _DocumentRetentionImageTrackingCreateDateTime
        End Get
        Set(ByVal Value As DateTime)
            SetPropertyValue("DocumentRetentionImageTrackingCreateDateTime", _DocumentRetentionImageTrackingCreateDateTime, Value)
        End Set
    End Property
    Dim _DocumentRetentionImageTrackingCreateDateTime As DateTime = Nothing

    Public Property DocumentRetentionImageTrackingCompleteDateTime() As DateTime
        Get
            Return _DocumentRetentionImageTrackingCompleteDateTime
        End Get
        Set(ByVal Value As DateTime)
            SetPropertyValue("DocumentRetentionImageTrackingCompleteDateTime", _DocumentRetentionImageTrackingCompleteDateTime, Value)
        End Set
    End Property
    Dim _DocumentRetentionImageTrackingCompleteDateTime As DateTime = Nothing

    ''' <summary>
    ''' The ABA string properties share one pattern: they default to String.Empty rather than
    ''' Nothing and have no Size attribute, so each maps to XPO's default-width column of 100
    ''' characters and longer values do not fit.
    ''' </summary>
    Public Property ABAACD() As String
        Get
            Return _ABAACD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAACD", _ABAACD, Value)
        End Set
    End Property
    Dim _ABAACD As String = String.Empty

    Public Property ABAANB() As String
        Get
            Return _ABAANB
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAANB", _ABAANB, Value)
        End Set
    End Property
    Dim _ABAANB As String = String.Empty

    Public Property ABABCD() As String
        Get
            Return _ABABCD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABABCD", _ABABCD, Value)
        End Set
    End Property
    Dim _ABABCD As String = String.Empty

    Public Property ABACCD() As String
        Get
            Return _ABACCD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABACCD", _ABACCD, Value)
        End Set
    End Property
    Dim _ABACCD As String = String.Empty

    Public Property ABADCD() As String
        Get
            Return _ABADCD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABADCD", _ABADCD, Value)
        End Set
    End Property
    Dim _ABADCD As String = String.Empty

    Public Property ABAECD() As String
        Get
            Return _ABAECD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAECD", _ABAECD, Value)
        End Set
    End Property
    Dim _ABAECD As String = String.Empty

    Public Property ABAFCD() As String
        Get
            Return _ABAFCD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAFCD", _ABAFCD, Value)
        End Set
    End Property
    Dim _ABAFCD As String = String.Empty

    Public Property ABAGCD() As String
        Get
            Return _ABAGCD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAGCD", _ABAGCD, Value)
        End Set
    End Property
    Dim _ABAGCD As String = String.Empty

    Public Property ABAHCD() As String
        Get
            Return _ABAHCD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAHCD", _ABAHCD, Value)
        End Set
    End Property
    Dim _ABAHCD As String = String.Empty

    Public Property ABABST() As String
        Get
            Return _ABABST
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABABST", _ABABST, Value)
        End Set
    End Property
    Dim _ABABST As String = String.Empty

    Public Property ABAJCD() As String
        Get
            Return _ABAJCD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAJCD", _ABAJCD, Value)
        End Set
    End Property
    Dim _ABAJCD As String = String.Empty

    Public Property ABAICD() As String
        Get
            Return _ABAICD
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAICD", _ABAICD, Value)
        End Set
    End Property
    Dim _ABAICD As String = String.Empty

    Public Property ABAADT() As String
        Get
            Return _ABAADT
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABAADT", _ABAADT, Value)
        End Set
    End Property
    Dim _ABAADT As String = String.Empty

    Public Property ABABDT() As String
        Get
            Return _ABABDT
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABABDT", _ABABDT, Value)
        End Set
    End Property
    Dim _ABABDT As String = String.Empty

    Public Property ABABUN() As String
        Get
            Return _ABABUN
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABABUN", _ABABUN, Value)
        End Set
    End Property
    Dim _ABABUN As String = String.Empty

    Public Property ABACST() As String
        Get
            Return _ABACST
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ABACST", _ABACST, Value)
        End Set
    End Property
    Dim _ABACST As String = String.Empty

    ''' <summary>
    ''' The flag, the free-text reason and the retry counter are independent columns; setting one
    ''' does not change the others.
    ''' </summary>
    Public Property ActionSuspendProcessing() As Boolean
        Get
            Return _ActionSuspendProcessing
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionSuspendProcessing", _ActionSuspendProcessing, Value)
        End Set
    End Property
    Dim _ActionSuspendProcessing As Boolean
    ''' <summary>
    ''' Unlike the ABA columns, the reason is not capped at the default width.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> Public Property ActionSuspendProcessingReason() As String
        Get
            Return _ActionSuspendProcessingReason
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ActionSuspendProcessingReason", _ActionSuspendProcessingReason, Value)
        End Set
    End Property
    Dim _ActionSuspendProcessingReason As String = String.Empty

    ''' <summary>
    ''' Starts at 0 and only changes when a caller assigns it; there is no increment helper or upper
    ''' bound here.
    ''' </summary>
    Public Property ActionSuspendProcessingRetryCount() As Integer
        Get
            Return _ActionSuspendProcessingRetryCount
        End Get
        Set(ByVal Value As Integer)
            SetPropertyValue("ActionSuspendProcessingRetryCount", _ActionSuspendProcessingRetryCount, Value)
        End Set
    End Property
    Dim _ActionSuspendProcessingRetryCount As Integer


    ''' <summary>
    ''' Each step below pairs a completed flag with a timestamp that defaults to DateTime.MinValue.
    ''' They are separate columns, so a row can read True with a MinValue time if only the flag was
    ''' set.
    ''' </summary>
    Public Property ActionMarkForDeletionCompleted() As Boolean
        Get
            Return _ActionMarkForDeletionCompleted
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionMarkForDeletionCompleted", _ActionMarkForDeletionCompleted, Value)
        End Set
    End Property
    Dim _ActionMarkForDeletionCompleted As Boolean

    Public Property ActionMarkForDeletionCompletedDateTime() As DateTime
        Get
            Return _ActionMarkForDeletionCompletedDateTime
        End Get
        Set(ByVal Value As DateTime)
            SetPropertyValue("ActionMarkForDeletionCompletedDateTime", _ActionMarkForDeletionCompletedDateTime, Value)
        End Set
    End Property
    Dim _ActionMarkForDeletionCompletedDateTime As DateTime = DateTime.MinValue

    Public Property ActionDeleteDatabaseIndexCompleted() As Boolean
        Get
            Return _ActionDeleteDatabaseIndexCompleted
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionDeleteDatabaseIndexCompleted", _ActionDeleteDatabaseIndexCompleted, Value)
        End Set
    End Property
    Dim _ActionDeleteDatabaseIndexCompleted As Boolean

    Public Property ActionDeleteDatabaseIndexCompletedDateTime() As DateTime
        Get
            Return _ActionDeleteDatabaseIndexCompletedDateTime
        End Get
        Set(ByVal Value As DateTime)
            SetPropertyValue("ActionDeleteDatabaseIndexCompletedDateTime", _ActionDeleteDatabaseIndexCompletedDateTime, Value)
        End Set
    End Property
    Dim _ActionDeleteDatabaseIndexCompletedDateTime As DateTime = DateTime.MinValue

    Public Property ActionDeleteFromStoragePurgeDateTime() As DateTime
        Get
            Return _ActionDeleteFromStoragePurgeDateTime
        End Get
        Set(ByVal Value As DateTime)
            SetPropertyValue("ActionDeleteFromStoragePurgeDateTime", _ActionDeleteFromStoragePurgeDateTime, Value)
        End Set
    End Property
    ''' <summary>
    ''' Set from the local clock at construction: a record created on day 0 at 09:00 gets a purge
    ''' time of day 30 at 09:00. The 30 is fixed here and is independent of the rule's
    ''' ActionWaitDaysBeforeDelete, so a rule-specific wait has to be assigned explicitly.
    ''' </summary>
    Dim _ActionDeleteFromStoragePurgeDateTime As DateTime = Now.AddDays(30)

    Public Property ActionDeleteFromStorageCompleted() As Boolean
        Get
            Return _ActionDeleteFromStorageCompleted
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionDeleteFromStorageCompleted", _ActionDeleteFromStorageCompleted, Value)
        End Set
    End Property
    Dim _ActionDeleteFromStorageCompleted As Boolean

    ''' <summary>
    ''' The property ends in Complete while its backing field ends in Completed. The string passed
    ''' to SetPropertyValue follows the property name, which is also the persisted member name, so
    ''' both must change together if the property is renamed.
    ''' </summary>
    Public Property ActionSendNotificationEmailComplete() As Boolean
        Get
            Return _ActionSendNotificationEmailCompleted
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionSendNotificationEmailComplete", _ActionSendNotificationEmailCompleted, Value)
        End Set
    End Property
    Dim _ActionSendNotificationEmailCompleted As Boolean

    ''' <summary>
    ''' Stays DateTime.MinValue until assigned, independent of the Complete flag above.
    ''' </summary>
    Public Property ActionSendNotificationEmailDateTime() As DateTime
        Get
            Return _ActionSendNotificationEmailDateTime
        End Get
        Set(ByVal Value As DateTime)
            SetPropertyValue("ActionSendNotificationEmailDateTime", _ActionSendNotificationEmailDateTime, Value)
        End Set
    End Property
    Dim _ActionSendNotificationEmailDateTime As DateTime = DateTime.MinValue

End Class
