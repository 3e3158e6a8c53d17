' Stores one named setting value as an XPO record, identified by assembly name, setting name and
' SettingType, with an organizational-unit name and GUID alongside. It derives from
' XPCustomObject, which brings no key of its own, so the public Oid field acts as the primary key.
' A regex check and an integer conversion read the text Value as a number when it contains no
' ASCII letter.
Imports DevExpress.Xpo
Imports System.Text.RegularExpressions

Public Class ConfigurationSetting
    Inherits XPCustomObject
    ''' <summary>
    ''' The character class matches one ASCII letter or a literal '|' (inside brackets the bar is
    ''' not alternation), so a single such character anywhere makes IsMatch true.
    ''' </summary>
    Private Const ALL_NUMERIC_PATTERN As String = "[a-z|A-Z]"
    Private Shared ReadOnly All_Numeric_Regex As Regex = New Regex(ALL_NUMERIC_PATTERN)

    Public Sub New(ByVal session As Session)
        MyBase.New(session)
        ' This constructor is used when an object is loaded from a persistent storage.
        ' Do not place any code here.
    End Sub
#Region "Persistent Properties"
    ''' <summary>
    ''' Key(True) makes this field the primary key and has XPO generate a new Guid for it when the
    ''' object is first saved.
    ''' </summary>
    <Key(True)> Public Oid As Guid
    Private _assemblyname As String
    Public Property AssemblyName() As String
        Get
            Return _assemblyname
        End Get
        Set(ByVal value As String)
            SetPropertyValue("AssemblyName", _assemblyname, value)
        End Set
    End Property
    Private _settingname As String
    Public Property SettingName() As String
        Get
            Return _settingname
        End Get
        Set(ByVal value As String)
            SetPropertyValue("SettingName", _settingname, value)
        End Set
    End Property
    Private _settingtype As SettingType
    Public Property SettingType() As SettingType
        Get
            Return _settingtype
        End Get
        Set(ByVal value As SettingType)
            SetPropertyValue("SettingType", _settingtype, value)
        End Set
    End Property
    Private _value As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            SetPropertyValue("Value", _value, value)
        End Set
    End Property
    Private _ou As String
    <Size(SizeAttribute.Unlimited)> _
    Public Property OU() As String
        Get
            Return _ou
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OU", _ou, value)
        End Set
    End Property
    Private _ouGUID As String
    ''' <summary>
    ''' 切换组织机构老， 之前的记录为string为空！
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OUGuid() As String
        Get
            Return _ouGUID
        End Get
        Set(ByVal value As String)
            SetPropertyValue("OUGuid", _ouGUID, value)
        End Set
    End Property
#End Region
    ''' <summary>
    ''' IsNumeric here is the class's own method, not the VB runtime function. When it passes, CInt
    ''' rounds halves to even, so '2.5' gives 2 and '3.5' gives 4. When it fails, the function ends
    ''' without Return and yields Integer's default, so 'abc' gives 0. Letter-free text that is not
    ''' a number, such as '-' or '', still passes and makes CInt throw InvalidCastException.
    ''' </summary>
    Private Function ToInteger() As Integer
        If IsNumeric() Then
            Return CInt(Value)
        End If
    End Function
    ''' <summary>
    ''' True when the regex finds no letter or '|': '42' and '1.5' give True, while '12a' and '1|2'
    ''' give False. A Nothing Value makes Regex.IsMatch throw ArgumentNullException.
    ''' </summary>
    Private Function IsNumeric() As Boolean
        If All_Numeric_Regex.IsMatch(Value) Then
            Return False
        End If
        Return True
    End Function
End Class
