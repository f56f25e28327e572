Imports System.Xml.Serialization
Imports EnterpriseCommon.Core

Namespace QueryBuilder
    ''' <summary>
    ''' A filter expression. ToString gives it as a DataView.RowFilter (also valid SQL); the
    ''' subclasses travel as XML through XmlSerializer.
    ''' </summary>
    <XmlInclude(GetType(QValue)), XmlInclude(GetType(QIsNull)), XmlInclude(GetType(QEquals)), XmlInclude(GetType(QAnd))> _
    <Serializable()> _
    Public MustInherit Class QExpr
        ''' <summary>A constant.</summary>
        Public Shared Function WrapValue(ByVal value As Object) As QExpr
            ' Any value is accepted; Nothing and DBNull render as NULL.
            Return New QValue(value)
        End Function
    End Class

    ''' <summary>A constant; it travels as its invariant text and type name.</summary>
    <Serializable()> _
    Public Class QValue
        Inherits QExpr

        ''' <summary>
        ''' XmlSerializer needs this parameterless constructor on each subclass.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub

        ''' <summary>
        ''' An Object cannot travel as XML together with its type, so it is ignored here and carried
        ''' by Wire instead.
        ''' </summary>
        <XmlIgnore()> Public Property Value As Object

        ''' <summary>{type name, invariant text}, as FilterSet sends values.</summary>
        <XmlArrayItem("Part")> _
        Public Property Wire As String()
            Get
                ' The serializer writes whatever FilterSet.ToWire makes of the current value.
                Return FilterSet.ToWire(Value)
            End Get
            Set(ByVal v As String())
                Dim text As String = Nothing
                ' A one-part array leaves the text as Nothing; the first part, the type name, must
                ' be present.
                If v.Length > 1 Then text = v(1)
                Value = FilterSet.ParseValue(v(0), text)
            End Set
        End Property

        Public Overrides Function ToString() As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
            Return FilterSet.SqlLiteral(Value)
        End Function
    End Class

    <Serializable()> _
    Public Class QIsNull
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Sub New(ByVal field As String)
            Me.Field = field
        End Sub

        <XmlAttribute()> Public Property Field As String

        Public Overrides Function ToString() As String
            ' The field name goes in brackets so a name with spaces still parses, e.g. "Company
            ' ID" gives "[Company ID] IS NULL".
            Return "[" & Field & "] IS NULL"
        End Function
    End Class

    <Serializable()> _
    Public Class QEquals
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Sub New(ByVal field As String, ByVal value As QExpr)
            Me.Field = field
            Me.Value = value
        End Sub

        <XmlAttribute()> Public Property Field As String
        Public Property Value As QExpr

        Public Overrides Function ToString() As String
            ' The right side is the nested expression's own text, so QEquals("A",
            ' WrapValue(Nothing)) gives "[A] = NULL".
            Return "[" & Field & "] = " & Value.ToString()
        End Function
    End Class

    <Serializable()> _
    Public Class QAnd
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Sub New(ByVal items As IEnumerable(Of QExpr))
            ' The items are copied into a new list, so later changes to the passed sequence do not
            ' reach this expression.
            Me.Items = New List(Of QExpr)(items)
        End Sub

        ''' <summary>
        ''' The list starts empty so that a parameterless or deserialized QAnd can take items, and
        ''' ToString never meets Nothing.
        ''' </summary>
        <XmlArrayItem("Expr")> Public Property Items As List(Of QExpr) = New List(Of QExpr)

        ''' <summary>The items in parentheses joined by AND; no item gives "".</summary>
        Public Overrides Function ToString() As String
            Dim parts As New List(Of String)
            For Each i As QExpr In Items
                ' Each item is wrapped in parentheses so nested expressions keep their grouping:
                ' two QIsNull items give "([A] IS NULL) AND ([B] IS NULL)", and one gives "([A] IS
                ' NULL)".
                parts.Add("(" & i.ToString() & ")")
            Next
            Return String.Join(" AND ", parts)
        End Function
    End Class
End Namespace
