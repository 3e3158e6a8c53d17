' Persistent XPO definition of one document retention rule. It holds the SelectionCriteria text
' and the ImageSystem it applies to, the actions to take (delete index, mark for deletion, a wait
' in days, delete from storage, notify by email), and scheduling and bookkeeping state: an enabled
' flag, an interval, the last run time, the last error message, a retry count and a processed
' counter. DocumentRetentionImageTracking rows point at a rule through their DocumentRetentionRule
' reference. New rules start disabled, with a 60-minute interval, a 30-day wait and a
' records-before-disable limit of 250.
Imports DevExpress.Xpo
Imports System

Public Class DocumentRetentionRule
    Inherits XPObject

    Public Sub New(ByVal session As Session)
        MyBase.New(session)
    End Sub
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Size(12) caps the rule name column at 12 characters; it has no initializer, so a new rule's
    ''' name is Nothing until set.
    ''' </summary>
    <Size(12)> Public Property RuleName() As String
        Get
            Return _RuleName
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("RuleName", _RuleName, Value)
        End Set
    End Property
    Dim _RuleName As String

    ''' <summary>
    ''' Capped at 50 characters, and also Nothing until set.
    ''' </summary>
    <Size(50)> Public Property RuleDescription() As String
        Get
            Return _RuleDescription
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("RuleDescription", _RuleDescription, Value)
        End Set
    End Property
    Dim _RuleDescription As String


    ''' <summary>
    ''' Stored verbatim with unlimited length; this class never parses or checks the criteria text.
    ''' </summary>
    <Size(SizeAttribute.Unlimited)> Public Property SelectionCriteria() As String
        Get
            Return _SelectionCriteria
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("SelectionCriteria", _SelectionCriteria, Value)
        End Set
    End Property
    Dim _SelectionCriteria As String = String.Empty

    ''' <summary>
    ''' Every action flag defaults to False, so each one on a new rule reads False until it is
    ''' switched on individually.
    ''' </summary>
    Public Property ActionDeleteDatabaseIndex() As Boolean
        Get
            Return _ActionDeleteDatabaseIndex
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionDeleteDatabaseIndex", _ActionDeleteDatabaseIndex, Value)
        End Set
    End Property
    Dim _ActionDeleteDatabaseIndex As Boolean

    Public Property ActionMarkForDeletion() As Boolean
        Get
            Return _ActionMarkForDeletion
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionMarkForDeletion", _ActionMarkForDeletion, Value)
        End Set
    End Property
    Dim _ActionMarkForDeletion As Boolean


    ''' <summary>
    ''' Plain Integer with no range check, so zero or negative values are stored as given.
    ''' </summary>
    Public Property ActionWaitDaysBeforeDelete() As Integer
        Get
            Return _ActionWaitDaysBeforeDelete
        End Get
        Set(ByVal Value As Integer)
            SetPropertyValue("ActionWaitDaysBeforeDelete", _ActionWaitDaysBeforeDelete, Value)
        End Set
    End Property
    Dim _ActionWaitDaysBeforeDelete As Integer = 30

    Public Property ActionDeleteFromStorage() As Boolean
        Get
            Return _ActionDeleteFromStorage
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionDeleteFromStorage", _ActionDeleteFromStorage, Value)
        End Set
    End Property
    Dim _ActionDeleteFromStorage As Boolean


    Public Property ActionSendNotificationEmail() As Boolean
        Get
            Return _ActionSendNotificationEmail
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionSendNotificationEmail", _ActionSendNotificationEmail, Value)
        End Set
    End Property
    Dim _ActionSendNotificationEmail As Boolean


    ''' <summary>
    ''' A single string with no Size attribute, so the whole recipient list shares the default
    ''' 100-character column; its format is not checked here.
    ''' </summary>
    Public Property ActionSendNotificationEmailRecipients() As String
        Get
            Return _ActionSendNotificationEmailRecipients
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("ActionSendNotificationEmailRecipients", _ActionSendNotificationEmailRecipients, Value)
        End Set
    End Property
    Dim _ActionSendNotificationEmailRecipients As String = String.Empty


    ''' <summary>
    ''' The only Boolean in this class that defaults to True.
    ''' </summary>
    Public Property ActionSendNotificationEmailIncludeIndexInformation() As Boolean
        Get
            Return _ActionSendNotificationEmailIncludeIndexInformation
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionSendNotificationEmailIncludeIndexInformation", _ActionSendNotificationEmailIncludeIndexInformation, Value)
        End Set
    End Property
    Dim _ActionSendNotificationEmailIncludeIndexInformation As Boolean = True

    ''' <summary>
    ''' Singular property name but plural backing field; the SetPropertyValue string follows the
    ''' property name, which is what XPO persists.
    ''' </summary>
    Public Property ActionSendNotificationEmailDocumentAsAttachment() As Boolean
        Get
            Return _ActionSendNotificationEmailDocumentsAsAttachment
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionSendNotificationEmailDocumentAsAttachment", _ActionSendNotificationEmailDocumentsAsAttachment, Value)
        End Set
    End Property
    Dim _ActionSendNotificationEmailDocumentsAsAttachment As Boolean

    Public Property ActionExcludeThisImageItem() As Boolean
        Get
            Return _ActionExcludeThisImageItem
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("ActionExcludeThisImageItem", _ActionExcludeThisImageItem, Value)
        End Set
    End Property
    Dim _ActionExcludeThisImageItem As Boolean

    ''' <summary>
    ''' Rules are created disabled because the Boolean field defaults to False.
    ''' </summary>
    Public Property RuleEnabled() As Boolean
        Get
            Return _RuleEnabled
        End Get
        Set(ByVal Value As Boolean)
            SetPropertyValue(Of Boolean)("RuleEnabled", _RuleEnabled, Value)
        End Set
    End Property
    Dim _RuleEnabled As Boolean


    ''' <summary>
    ''' Stored as a Long in minutes; this class does not combine it with RuleLastExecutedDateTime to
    ''' compute a next run.
    ''' </summary>
    Public Property RuleNextScheduleIntervalInMinutes() As Long
        Get
            Return _RuleNextScheduleIntervalInMinutes
        End Get
        Set(ByVal Value As Long)
            SetPropertyValue(Of Long)("RuleNextScheduleIntervalInMinutes", _RuleNextScheduleIntervalInMinutes, Value)
        End Set
    End Property
    Dim _RuleNextScheduleIntervalInMinutes As Long = 60

    ''' <summary>
    ''' Starts as Nothing, which is DateTime.MinValue, so a rule that never ran can be recognised by
    ''' that value.
    ''' </summary>
    Public Property RuleLastExecutedDateTime() As DateTime
        Get
            Return _RuleLastExecutedDateTime
        End Get
        Set(ByVal Value As DateTime)
            SetPropertyValue("RuleLastExecutedDateTime", _RuleLastExecutedDateTime, Value)
        End Set
    End Property
    Dim _RuleLastExecutedDateTime As DateTime = Nothing

    ''' <summary>
    ''' Plain reference without an Association, stored as a foreign key column, so ImageSystem has
    ''' no collection of its rules.
    ''' </summary>
    Public Property RuleImageSystem() As ImageSystem
        Get
            Return _RuleImageSystem
        End Get
        Set(ByVal Value As ImageSystem)
            SetPropertyValue(Of ImageSystem)("RuleImageSystem", _RuleImageSystem, Value)
        End Set
    End Property
    Dim _RuleImageSystem As ImageSystem


    ''' <summary>
    ''' Defaults to 250; this class performs no comparison against it.
    ''' </summary>
    Public Property RuleMaximumNumberOfRecordsReturnedBeforeDisable() As Long
        Get
            Return _RuleMaximumNumberOfRecordsReturnedBeforeDisable
        End Get
        Set(ByVal Value As Long)
            SetPropertyValue(Of Long)("RuleMaximumNumberOfRecordsReturnedBeforeDisable", _RuleMaximumNumberOfRecordsReturnedBeforeDisable, Value)
        End Set
    End Property
    Dim _RuleMaximumNumberOfRecordsReturnedBeforeDisable As Long = 250

    ''' <summary>
    ''' No initializer and no Size, so it starts as Nothing and holds at most the default 100
    ''' characters.
    ''' </summary>
    Public Property RuleLastExecutionErrorMessage() As String
        Get
            Return _RuleLastExecutionErrorMessage
        End Get
        Set(ByVal Value As String)
            SetPropertyValue(Of String)("RuleLastExecutionErrorMessage", _RuleLastExecutionErrorMessage, Value)
        End Set
    End Property
    Dim _RuleLastExecutionErrorMessage As String


    Public Property RuleLastExecutionRetryCount() As Integer
        Get
            Return _RuleLastExecutionRetryCount
        End Get
        Set(ByVal Value As Integer)
            SetPropertyValue("RuleLastExecutionRetryCount", _RuleLastExecutionRetryCount, Value)
        End Set
    End Property
    Dim _RuleLastExecutionRetryCount As Integer

    ''' <summary>
    ''' Explicitly 0, the same as the Long default; it only changes when a caller assigns a new
    ''' total.
    ''' </summary>
    Public Property RuleNumberOfDocumentsProcessed() As Long
        Get
            Return _RuleNumberOfDocumentsProcessed
        End Get
        Set(ByVal Value As Long)
            SetPropertyValue(Of Long)("RuleNumberOfDocumentsProcessed", _RuleNumberOfDocumentsProcessed, Value)
        End Set
    End Property
    Dim _RuleNumberOfDocumentsProcessed As Long = 0

End Class
