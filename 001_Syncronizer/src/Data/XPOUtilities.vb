' Wraps a DevExpress XPO Session around an ADO.NET SQL Server connection, connects it and brings
' the database schema up to date. GetXPOConnection opens the connection through SQLConnection with
' SQL Server login credentials. It then hands that connection to GetXPOSession, which keeps one
' Session for each instance in a field.
Imports Syncronizer.Data.SQLConnection
Imports DevExpress.Xpo
Imports Syncronizer.ServicesFramework

Namespace Data
Public Class XPOUtilities
    Private _CurrentXPsession As New Session
    Private _LastException As Exception
    Private R As New ServiceReporter


    Public ReadOnly Property LastException() As Exception
        Get
            Return _LastException
        End Get
    End Property

    ''' <summary>
    ''' Reuses the held Session and makes a new one only after an earlier failure cleared it. On any
    ''' error from Connect or UpdateSchema it returns Nothing and keeps the exception in
    ''' LastException.
    ''' </summary>
    Public Function GetXPOSession(ByVal SQLConnection As SqlClient.SqlConnection) As Session
        If _CurrentXPsession Is Nothing Then _CurrentXPsession = New Session
        _CurrentXPsession.Connection = SQLConnection

        Try
            _CurrentXPsession.Connect()
            _CurrentXPsession.UpdateSchema()
        Catch ex As Exception
            R.TraceWriteException(ex)
            _LastException = ex
            _CurrentXPsession = Nothing
        End Try
        Return _CurrentXPsession
    End Function

    Public Function GetXPOConnection(ByVal server As String, ByVal user As String, ByVal password As String, ByVal db As String) As Session
        Dim oGetSConnection As New SQLConnection
        ' False selects user ID and password instead of integrated security. Nothing here means
        ' every attempt failed.
        If oGetSConnection.Connect(server, user, password, db, False) Is Nothing Then
            Return Nothing
        End If

        Return GetXPOSession(oGetSConnection.CurrentSQLConnection)

    End Function
End Class
End Namespace
