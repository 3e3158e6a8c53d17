' Turns a list of column descriptors into unbound columns on a DevExpress FilterControl, so users
' can build filter criteria for fields with no bound data source. Each descriptor's name, caption
' text and type produce one column. The editor offered for the value depends on whether a pick
' list is attached and, if not, on the type. Callers fill the nested descriptor class first and
' then pass the list to AddUnboundColumnToList. That method appends to the control's FilterColumns
' and does not clear them, so calling it twice with the same list adds each column twice.
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.Data.Filtering.Helpers

Namespace Controls
Public Class DevExpressFilterHelper
    ''' <summary>
    ''' Carries one column's field name, caption text, value type and optional pick list. The
    ''' constructor sets only the first three, so the pick list stays Nothing until it is assigned.
    ''' </summary>
    Public Class DevExpressFilterColumnList
        Private _ColumnName As String
        Private _ColumnDescription As String
        Private _Type As Type
        Private _ColumnComboSelection As Collection

        Public Sub New(ByVal Columnname As String, ByVal columndescription As String, ByVal columntype As Type)
            _ColumnName = Columnname
            _ColumnDescription = columndescription
            _Type = columntype
        End Sub


        Public Property ColumnDescription() As String
            Get
                Return _ColumnDescription
            End Get
            Set(ByVal value As String)
                _ColumnDescription = value
            End Set
        End Property

        Public Property ColumnName() As String
            Get
                Return _ColumnName
            End Get
            Set(ByVal value As String)
                _ColumnName = value
            End Set
        End Property

        Public Property ColumnType() As Type
            Get
                Return _Type
            End Get
            Set(ByVal value As Type)
                _Type = value
            End Set
        End Property

        Public Property ColumnComboSelection() As Collection
            Get
                Return _ColumnComboSelection
            End Get
            Set(ByVal value As Collection)
                _ColumnComboSelection = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Editor choice for each descriptor: a non-Nothing ColumnComboSelection wins whatever the type
    ''' and gives a combo box. Otherwise only exactly Date gives a date editor, and every other type
    ''' gets a text editor. All three branches use the Generic clause class.
    ''' </summary>
    Public Sub AddUnboundColumnToList(ByVal Columns As List(Of DevExpressFilterColumnList), ByVal FilterControl As FilterControl)
        For Each f As DevExpressFilterColumnList In Columns
            Dim mUnboundFilterColumn As UnboundFilterColumn
            If Not (f.ColumnComboSelection Is Nothing) Then

                mUnboundFilterColumn = New UnboundFilterColumn(f.ColumnDescription, f.ColumnName, f.ColumnType, New RepositoryItemComboBox, FilterColumnClauseClass.Generic)


                ' This is a flaky piece of code but practically tested. Sometimes the
                ' repository item set is null and sometime inaccessible. Hence creating 
                ' defined objects.

                Dim comboeditor As RepositoryItemComboBox = mUnboundFilterColumn.ColumnEditor

                ' An empty Collection still produces a combo editor, just with no items to pick.
                comboeditor.Items.AddRange(f.ColumnComboSelection)
            Else

                ' The Is comparison matches System.DateTime only, so a Nullable(Of Date) column
                ' falls through to the text editor.
                If GetType(Date) Is f.ColumnType Then
                    mUnboundFilterColumn = New UnboundFilterColumn(f.ColumnDescription, f.ColumnName, f.ColumnType, New RepositoryItemDateEdit, FilterColumnClauseClass.Generic)
                Else
                    mUnboundFilterColumn = New UnboundFilterColumn(f.ColumnDescription, f.ColumnName, f.ColumnType, New RepositoryItemTextEdit, FilterColumnClauseClass.Generic)
                End If


            End If
            ' The caption is set again from the description after construction, in both editor
            ' branches alike.
            mUnboundFilterColumn.SetColumnCaption(f.ColumnDescription)
            FilterControl.FilterColumns.Add(mUnboundFilterColumn)
        Next
    End Sub


End Class
End Namespace
