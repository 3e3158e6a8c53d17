Imports DevExpress.Xpo

''' <summary>
''' Common base of the user, group and permission payloads. It adds no fields of its own, only the
''' XPObject key and session handling.
''' </summary>
Public Class PayloadBase
    Inherits XPObject

    Public Sub New(ByVal session As DevExpress.Xpo.Session)
        MyBase.New(session)
        ' This constructor is used when an object is loaded from a persistent storage.
        ' Do not place any code here.

    End Sub

    Protected Sub New(ByVal session As DevExpress.Xpo.Session, ByVal classInfo As DevExpress.Xpo.Metadata.XPClassInfo)
        MyBase.New(session, classInfo)
        ' This constructor is called when an object is loaded from a persistent storage. 
        ' Do not place any code here.

    End Sub
End Class
