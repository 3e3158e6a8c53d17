''' <summary>
''' Contract for a titled control that loads and processes data through an XPO session and SQL
''' connection settings.
''' </summary>
Public Interface IBulkLinkControl

    Sub Process()

    Sub Load()

    Property xpoSession As DevExpress.Xpo.Session

    Property SqlServer As String
    Property SqlUserID As String
    Property SqlPassword As String
    Property SqlDB As String

    ReadOnly Property Title As String
End Interface
