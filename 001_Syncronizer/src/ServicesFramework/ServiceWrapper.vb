Imports System.ServiceProcess


Namespace ServicesFramework
    ''' <summary>Service wrapper, for an application that is not built as a .Net Service
    ''' </summary>
    Public Class ServiceWrapper
        Inherits System.ServiceProcess.ServiceBase
        ' Required by the Component Designer
        Private components As System.ComponentModel.IContainer = Nothing

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso Not components Is Nothing Then

                components.Dispose()

            End If
            MyBase.Dispose(disposing)
        End Sub 'Dispose

        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container
        End Sub 'InitializeComponent

        Private application As IServiceControl
        Private assyPath As String
        Private className As String

        ''' <summary>
        ''' The assembly is not loaded here; loading and instantiation wait until OnStart.
        ''' </summary>
        Public Sub New(ByVal ServiceName As String, ByVal AssemblyPath As String, ByVal [Class] As String)
            MyBase.New()

            'This call is required by the Component Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
            Me.ServiceName = ServiceName
            assyPath = AssemblyPath
            className = [Class]
            Me.CanPauseAndContinue = False
            Me.CanHandlePowerEvent = False
        End Sub 'New

        ''' <summary>
        ''' Loads and Executes the Assembly
        ''' </summary>
        ''' <param name="args"></param>
        Protected Overrides Sub OnStart(ByVal args As String())


            ' CreateInstance needs the namespace-qualified type name and returns Nothing when no
            ' such type exists; a missing file makes LoadFrom throw and fails the start.
            Dim application As Object = System.Reflection.Assembly.LoadFrom(assyPath).CreateInstance(className)

            ' If the type is absent or does not implement IServiceControl, OnStart still returns
            ' normally, so the service reports running with nothing hosted and OnStop exits early.
            If Not application Is Nothing AndAlso (TypeOf application Is IServiceControl) Then

                'Verify we can cast it to our application base
                Dim xapp As IServiceControl = CType(application, IServiceControl)
                Me.application = xapp
                xapp.ApplicationName = Me.ServiceName
                xapp.Start()

            End If
        End Sub 'OnStart


        ''' <summary>
        ''' Mechanism to shutdown service
        ''' </summary>
        Protected Overrides Sub OnStop()
            If application Is Nothing Then
                Exit Sub
            End If
            ' Errors from Shutdown are swallowed so the base stop always runs.
            Try
                application.Shutdown()
            Catch
            End Try
            Try
                MyBase.OnStop()
            Catch ex As Exception
            End Try
        End Sub 'OnStop
        Protected Overrides Sub OnPause()

            MyBase.OnPause()

        End Sub
    End Class

End Namespace
