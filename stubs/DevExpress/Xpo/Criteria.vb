' Stand-in for DevExpress XPO: criteria (DevExpress.Data.Filtering) - a parser and evaluator for the
' subset the project writes: Name = value, Name is NULL, joined by AND; '?' parameters, quoted strings, numbers.
Imports System.Collections.Generic
Imports System.Globalization

Namespace DevExpress.Data.Filtering

    Public Enum BinaryOperatorType
        Equal
    End Enum

    ''' <summary>A condition on the columns of one row, evaluated with SQL Server's rules.</summary>
    Public MustInherit Class CriteriaOperator

        ''' <summary>Tests one row (column name to value).</summary>
        Friend MustOverride Function Fit(ByVal row As IDictionary(Of String, Object)) As Boolean
        ''' <summary>A copy with each property name replaced by its column name.</summary>
        Friend MustOverride Function Rename(ByVal column As Func(Of String, String)) As CriteriaOperator

        Public Shared Function Parse(ByVal criteria As String, ByVal ParamArray parameters As Object()) As CriteriaOperator
            Return New CriteriaParser(criteria, parameters).ParseAll()
        End Function

        ''' <summary>SQL equality: NULL equals nothing; text ignores case and trailing blanks; numbers by value.</summary>
        Friend Shared Function SqlEquals(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return False
            Return SqlCompare(a, b) = 0
        End Function

        ''' <summary>SQL ordering: NULL first, text case-insensitive without trailing blanks, numbers by value.</summary>
        Friend Shared Function SqlCompare(ByVal a As Object, ByVal b As Object) As Integer
            If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, If(b Is Nothing, 0, -1), 1)
            If TypeOf a Is [Enum] Then a = Convert.ToInt64(a)
            If TypeOf b Is [Enum] Then b = Convert.ToInt64(b)
            If TypeOf a Is String OrElse TypeOf b Is String Then
                Return String.Compare(Convert.ToString(a, CultureInfo.InvariantCulture).TrimEnd(" "c),
                                      Convert.ToString(b, CultureInfo.InvariantCulture).TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
            End If
            If IsNumber(a) AndAlso IsNumber(b) Then Return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b))
            Return Comparer(Of Object).Default.Compare(a, b)
        End Function

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Select Case Type.GetTypeCode(v.GetType())
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Decimal, TypeCode.Double, TypeCode.Single
                    Return True
            End Select
            Return False
        End Function
    End Class

    Public Class BinaryOperator
        Inherits CriteriaOperator
        Friend ReadOnly PropertyName As String
        Friend ReadOnly Value As Object

        Public Sub New(ByVal propertyName As String, ByVal value As Object, ByVal type As BinaryOperatorType)
            Me.PropertyName = propertyName
            Me.Value = value
        End Sub

        Friend Overrides Function Fit(ByVal row As IDictionary(Of String, Object)) As Boolean
            Dim v As Object = Nothing
            row.TryGetValue(PropertyName, v)
            Return SqlEquals(v, Value)
        End Function

        Friend Overrides Function Rename(ByVal column As Func(Of String, String)) As CriteriaOperator
            Return New BinaryOperator(column(PropertyName), Value, BinaryOperatorType.Equal)
        End Function
    End Class

    ''' <summary>Name is NULL.</summary>
    Friend Class NullOperator
        Inherits CriteriaOperator
        Private ReadOnly PropertyName As String
        Friend Sub New(ByVal propertyName As String)
            Me.PropertyName = propertyName
        End Sub
        Friend Overrides Function Fit(ByVal row As IDictionary(Of String, Object)) As Boolean
            Dim v As Object = Nothing
            row.TryGetValue(PropertyName, v)
            Return v Is Nothing
        End Function
        Friend Overrides Function Rename(ByVal column As Func(Of String, String)) As CriteriaOperator
            Return New NullOperator(column(PropertyName))
        End Function
    End Class

    ''' <summary>All operands hold.</summary>
    Friend Class AndOperator
        Inherits CriteriaOperator
        Friend ReadOnly Operands As New List(Of CriteriaOperator)
        Friend Overrides Function Fit(ByVal row As IDictionary(Of String, Object)) As Boolean
            For Each op As CriteriaOperator In Operands
                If Not op.Fit(row) Then Return False
            Next
            Return True
        End Function
        Friend Overrides Function Rename(ByVal column As Func(Of String, String)) As CriteriaOperator
            Dim r As New AndOperator
            For Each op As CriteriaOperator In Operands
                r.Operands.Add(op.Rename(column))
            Next
            Return r
        End Function
    End Class

    Friend Class CriteriaParser
        Private ReadOnly _text As String
        Private ReadOnly _parameters As Object()
        Private _pos As Integer
        Private _next As Integer

        Friend Sub New(ByVal text As String, ByVal parameters As Object())
            _text = text
            _parameters = If(parameters, New Object() {})
        End Sub

        Friend Function ParseAll() As CriteriaOperator
            Dim all As New AndOperator
            Do
                all.Operands.Add(ParseTerm())
                SkipBlanks()
            Loop While Word("and")
            If _pos < _text.Length Then Fail("unexpected text")
            Return If(all.Operands.Count = 1, all.Operands(0), all)
        End Function

        Private Function ParseTerm() As CriteriaOperator
            SkipBlanks()
            Dim start As Integer = _pos
            While _pos < _text.Length AndAlso (Char.IsLetterOrDigit(_text(_pos)) OrElse _text(_pos) = "_"c OrElse _text(_pos) = "."c)
                _pos += 1
            End While
            If _pos = start Then Fail("property name expected")
            Dim name As String = _text.Substring(start, _pos - start)
            SkipBlanks()
            If _pos < _text.Length AndAlso _text(_pos) = "="c Then
                _pos += 1
                Return New BinaryOperator(name, ParseValue(), BinaryOperatorType.Equal)
            End If
            If Word("is") AndAlso Word("null") Then Return New NullOperator(name)
            Fail("'=' or 'is NULL' expected")
            Return Nothing
        End Function

        Private Function ParseValue() As Object
            SkipBlanks()
            If _pos >= _text.Length Then Fail("value expected")
            Dim c As Char = _text(_pos)
            If c = "?"c Then
                _pos += 1
                If _next >= _parameters.Length Then Fail("too few parameters")
                _next += 1
                Return _parameters(_next - 1)
            End If
            If c = "'"c Then
                Dim sb As New Text.StringBuilder
                _pos += 1
                Do
                    If _pos >= _text.Length Then Fail("unterminated string")
                    If _text(_pos) = "'"c Then
                        If _pos + 1 < _text.Length AndAlso _text(_pos + 1) = "'"c Then
                            sb.Append("'"c)
                            _pos += 2
                        Else
                            _pos += 1
                            Return sb.ToString()
                        End If
                    Else
                        sb.Append(_text(_pos))
                        _pos += 1
                    End If
                Loop
            End If
            Dim start As Integer = _pos
            If c = "-"c Then _pos += 1
            While _pos < _text.Length AndAlso Char.IsDigit(_text(_pos))
                _pos += 1
            End While
            Dim number As Long
            If Not Long.TryParse(_text.Substring(start, _pos - start), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, number) Then Fail("value expected")
            If number >= Integer.MinValue AndAlso number <= Integer.MaxValue Then Return CInt(number)
            Return number
        End Function

        ''' <summary>Consumes the keyword when it comes next (any case, followed by a blank or the end).</summary>
        Private Function Word(ByVal keyword As String) As Boolean
            SkipBlanks()
            Dim e As Integer = _pos + keyword.Length
            If e > _text.Length OrElse String.Compare(_text, _pos, keyword, 0, keyword.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
            If e < _text.Length AndAlso Not Char.IsWhiteSpace(_text(e)) Then Return False
            _pos = e
            Return True
        End Function

        Private Sub SkipBlanks()
            While _pos < _text.Length AndAlso Char.IsWhiteSpace(_text(_pos))
                _pos += 1
            End While
        End Sub

        Private Sub Fail(ByVal reason As String)
            Throw New ArgumentException(String.Format("Cannot parse criteria ""{0}"" at {1}: {2}.", _text, _pos, reason))
        End Sub
    End Class

End Namespace
