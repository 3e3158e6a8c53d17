' Stand-in for DevExpress WinForms (DevExpress.XtraEditors.Filtering, DevExpress.Data.Filtering.Helpers): filter columns.
Imports System.Collections.ObjectModel
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.Data.Filtering.Helpers
    Public Enum FilterColumnClauseClass
        Generic
    End Enum
End Namespace

Namespace DevExpress.XtraEditors.Filtering
    ''' <summary>A column offered by a FilterControl: its caption, field and the editor for its values.</summary>
    Public MustInherit Class FilterColumn
        Public ReadOnly Property ColumnCaption As String
        Public ReadOnly Property FieldName As String
        Public ReadOnly Property ColumnType As Type
        Public ReadOnly Property ColumnEditor As RepositoryItem

        Protected Sub New(caption As String, fieldName As String, columnType As Type, editor As RepositoryItem)
            ColumnCaption = caption
            Me.FieldName = fieldName
            Me.ColumnType = columnType
            ColumnEditor = editor
        End Sub

        Public Sub SetColumnCaption(caption As String)
            _ColumnCaption = caption
        End Sub
    End Class

    ''' <summary>A filter column not bound to a data source.</summary>
    Public Class UnboundFilterColumn
        Inherits FilterColumn

        Public Sub New(caption As String, fieldName As String, columnType As Type, editor As RepositoryItem, clauseClass As FilterColumnClauseClass)
            MyBase.New(caption, fieldName, columnType, editor)
        End Sub
    End Class

    Public Class FilterColumnCollection
        Inherits Collection(Of FilterColumn)
    End Class
End Namespace
