' Shows the configuration plug-ins for one organizational unit as tabs in a dialog. On load, MEF
' composition gathers the plug-in controls from this assembly and a plug-ins folder. Each control
' receives the XPO session, the SQL connection values and the OU identity, and goes on a new tab
' named from its metadata. OK applies every control's settings. Plug-ins can raise ForceRefresh so
' that tabs are shown or hidden by license. The public SQL fields must be set before the form
' loads, because Load copies them into each plug-in only once.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Reflection
Imports DevExpress.XtraTab
Imports DevExpress.Xpo
Imports System.IO

Public Class OUConfigurationContainer
    Public SQLDBName As String = ""
    Public SQLDBUserID As String = ""
    Public SQLDBPassword As String = ""
    Public SQLDBServer As String = ""
    Private directoryCatalog As DirectoryCatalog
    Private compContainer As CompositionContainer
    Private s As Session
    Private _OUGuid As String
    Private _OUName As String


    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK.Click
        Dim exTriggered As Boolean
        For Each page As DevExpress.XtraTab.XtraTabPage In tabAnalyzer.TabPages
            ' Pages titled Agent or MMC are skipped, as are empty pages.
            If page.Text <> "Agent" AndAlso page.Text <> "MMC" AndAlso page.Controls.Count > 0 Then
                For Each c As Control In page.Controls
                    If GetType(IConfigurationControl).IsAssignableFrom(c.GetType) Then
                        Try
                            CType(c, IConfigurationControl).Apply()
                        Catch ex As Exception
                            ' The loop keeps going after a failure, so later controls still apply
                            ' their settings; the flag only stops the dialog from closing.
                            exTriggered = True
                        End Try
                    End If
                Next
            End If
        Next
        If Not exTriggered Then
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub OUConfigurationContainer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Compose must run first so that Plugins is filled before it is enumerated.
        Compose()
        For Each ply As Lazy(Of IConfigurationControl, IDictionary(Of String, Object)) In Plugins
            Try
                ' Reading Value is what creates the plug-in instance.
                Dim _lInstance As IConfigurationControl = ply.Value
                _lInstance.xpoSession = s
                _lInstance.SqlDB = SQLDBName
                _lInstance.SqlServer = SQLDBServer
                _lInstance.SqlUserID = SQLDBUserID
                _lInstance.SqlPassword = SQLDBPassword
                _lInstance.OUDN = _OUName
                _lInstance.OUGuid = _OUGuid
                For Each kvp As KeyValuePair(Of String, Object) In ply.Metadata
                    ' A metadata entry whose value is TargetType gives the tab title through its
                    ' key; for example, key SQL with value TargetType adds a tab titled SQL.
                    If kvp.Value = "TargetType" Then
                        tabAnalyzer.TabPages.Add(kvp.Key)
                    End If
                Next
                _lInstance.Load()
                ' The control goes onto whichever page is last, which is the page added just above
                ' when the metadata had a TargetType entry; the next line's Controls(0) expects
                ' that page to hold only this control.
                tabAnalyzer.TabPages.Item(tabAnalyzer.TabPages.Count - 1).Controls.Add(_lInstance)
                tabAnalyzer.TabPages.Item(tabAnalyzer.TabPages.Count - 1).Controls(0).Dock = DockStyle.Fill

                ' The handler is attached after Load has run, so a ForceRefresh raised during Load
                ' is not handled here.
                AddHandler _lInstance.ForceRefresh, New IConfigurationControl.ForceRefreshEventHandler(AddressOf RefreshTabControl)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Filled by SatisfyImportsOnce in Compose; each entry carries its export metadata as a
    ''' string-to-object dictionary.
    ''' </summary>
    <ImportMany(GetType(IConfigurationControl))> _
        Public Property Plugins() As Lazy(Of IConfigurationControl, IDictionary(Of String, Object))()
    Private Sub Compose()
        Try
            Dim assemb As Reflection.Assembly
            Dim key As Byte() = Reflection.Assembly.GetExecutingAssembly.GetName().GetPublicKey()
            Dim catalog As New AggregateCatalog
            catalog.Catalogs.Add(New AssemblyCatalog(Reflection.Assembly.GetExecutingAssembly))
            Dim pluginsFolder As New DirectoryInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Identity Syncronizer\plugins\")
            ' Only Syncronizer.Target.*.dll files in the plug-ins folder are loaded, besides this
            ' assembly's own exports. Without the folder only those exports are composed.
            If pluginsFolder.Exists Then
                For Each fInfo As FileInfo In pluginsFolder.GetFiles("Syncronizer.Target.*.dll")
                    ' Each matching file is loaded by its full path, and its exports join the
                    ' aggregate catalog.
                    assemb = Assembly.LoadFile(fInfo.FullName)
                    Dim publicKey As Byte() = assemb.GetName.GetPublicKey()
                    catalog.Catalogs.Add(New AssemblyCatalog(assemb))
                Next
            End If

            Me.compContainer = New CompositionContainer(catalog)
            ' Imports are satisfied a single time; catalogs are not recomposed later.
            Me.compContainer.SatisfyImportsOnce(Me)
        Catch ex As System.ComponentModel.Composition.CompositionException
            ' Composition and type-load errors reach the caller; any other error is ignored.
            Throw ex
        Catch ex1 As System.Reflection.ReflectionTypeLoadException
            Throw ex1
        Catch ex2 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on ForceRefresh from any plug-in: each page holding a configuration control is enabled
    ''' and visible exactly when that control reports IsLicensed.
    ''' </summary>
    Private Sub RefreshTabControl()
        For Each page As XtraTabPage In tabAnalyzer.TabPages
            For Each o As Object In page.Controls
                If TypeOf (o) Is IConfigurationControl Then
                    Dim c As IConfigurationControl = o
                    page.PageEnabled = c.IsLicensed
                    page.PageVisible = c.IsLicensed
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Stores the session and OU identity for Load to hand to every plug-in, so all plug-ins work
    ''' on the caller's session object.
    ''' </summary>
    Public Sub New(ByRef xpoSession As Session, ByVal OUGuid As String, ByVal OUName As String)
        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        _OUName = OUName
        _OUGuid = OUGuid
        Me.s = xpoSession
    End Sub
End Class
