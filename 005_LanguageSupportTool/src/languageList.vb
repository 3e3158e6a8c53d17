''' <summary>
''' Dialog that lets the user pick a language by name and hands back that name with its code string.
''' Load fills a name-to-code dictionary, and the button looks up the list box's selected text in
''' it, stores the pair in Selection, sets DialogResult to OK and closes. Callers should read
''' Selection only after ShowDialog returns OK; otherwise it keeps its default, with both key and
''' value Nothing.
''' </summary>
Public Class languageList

    Dim _selection As KeyValuePair(Of String, String)
    ''' <summary>
    ''' Keys must match the list box item text exactly, since Button1_Click looks items up by that
    ''' text.
    ''' </summary>
    Dim codes As New Dictionary(Of String, String)

    Public Sub New()
        InitializeComponent()
        AddHandler Button1.Click, AddressOf Button1_Click
    End Sub

    Public Property Selection() As KeyValuePair(Of String, String)
        Get
            Return _selection
        End Get
        Set(ByVal value As KeyValuePair(Of String, String))
            _selection = value
        End Set
    End Property

    Private Sub languageList_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        codes.Add("Arabic (Saudi Arabia)", "401")
        codes.Add("Chinese (Taiwan)", "404")
        codes.Add("Chinese (China)", "804")
        codes.Add("Chinese (Hong Kong)", "C04")
        codes.Add("Czech", "405")
        codes.Add("Danish", "406")
        codes.Add("German (Standard)", "407")
        codes.Add("Greek", "408")
        codes.Add("English (US)", "409")
        codes.Add("English (UK)", "809")
        codes.Add("Finnish", "40B")
        codes.Add("French (Standard)", "40C")
        codes.Add("Hebrew", "40D")
        codes.Add("Hungarian", "40E")
        codes.Add("Italian (Standard)", "410")
        codes.Add("Japanese", "411")
        codes.Add("Korean", "412")
        codes.Add("Dutch", "413")
        codes.Add("Norwegian", "414")
        codes.Add("Polish", "415")
        codes.Add("Portuguese (Brazil)", "416")
        codes.Add("Portuguese (Portugal)", "816")
        codes.Add("Russian", "419")
        codes.Add("Swedish (Sweden)", "41D")
        codes.Add("Swedish (Finland)", "81D")
        codes.Add("Turkish", "41F")
        codes.Add("Spanish", "C0A")


    End Sub

    ''' <summary>
    ''' With no selection the click does nothing and the dialog stays open. Picking "Greek" stores
    ''' ("Greek", "408"). Item text that is not a dictionary key throws KeyNotFoundException.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As System.EventArgs)
        If ListBox1.SelectedItem Is Nothing Then Return
        Selection = New KeyValuePair(Of String, String)(ListBox1.SelectedItem, codes(ListBox1.SelectedItem))
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
