' Value structures for a three-level tree: LinkStructure holds SubStructure items, which hold
' SubStructure2 leaves, each carrying an ID, name, system code and enabled flag.
' TL2000LinkStructure flattens one company, menu and option path into a single record.
Imports System.Xml.Serialization
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Data.Filtering


#Region "Company /Databases"

Public Structure LinkStructure
    Public ID As String
    Public Name As String
    Public SystemCode As String
    Public Enabled As Boolean
    ''' <summary>
    ''' Copying a structure copies this list reference, not the list, so copies share the same
    ''' children; the field is Nothing until a list is assigned.
    ''' </summary>
    Public SubStructures As List(Of SubStructure)
End Structure

Public Structure SubStructure
    Public ID As String
    Public Name As String
    Public SystemCode As String
    Public Enabled As Boolean
    Public SubStructures As List(Of SubStructure2)
End Structure

Public Structure SubStructure2
    Public ID As String
    Public Name As String
    Public SystemCode As String
    Public Enabled As Boolean
End Structure

Public Structure TL2000LinkStructure
    Public CompanyID As String
    Public CompanyName As String
    Public CompanySystemCode As String
    Public CompanyEnabled As Boolean
    Public MenuID As String
    Public MenuName As String
    Public MenuSystemCode As String
    Public MenuEnabled As Boolean
    Public OptionID As String
    Public OptionName As String
    Public OptionSystemCode As String
    Public OptionEnabled As Boolean
End Structure

#End Region
