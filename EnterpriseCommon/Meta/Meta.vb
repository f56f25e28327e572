Imports System.Xml.Serialization
Imports EnterpriseCommon.Discovery

Namespace Meta
    ''' <summary>The metadata of one business object, as SimpleXmlSerializer writes and reads it.</summary>
    <Serializable()> _
    Public Class ObjectInfo
        <XmlAttribute()> Public Property Name As String
        <XmlArrayItem("Table")> Public Property Tables As TableInfo()
        <XmlArrayItem("Action")> Public Property Actions As ObjectDescriptor()
        <XmlArrayItem("Extender")> Public Property Extenders As ObjectDescriptor()
        <XmlArrayItem("FieldHandler")> Public Property FieldHandlers As ObjectDescriptor()

        ''' <summary>The table of that name, or Nothing.</summary>
        Public Function GetTableInfo(ByVal name As String) As TableInfo
            If Tables Is Nothing Then Return Nothing
            For Each t As TableInfo In Tables
                If String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function
    End Class

    <Serializable()> _
    Public Class TableInfo
        <XmlAttribute()> Public Property Name As String
        ''' <summary>The table's name in the database when it differs from Name.</summary>
        <XmlAttribute()> Public Property SqlName As String
        <XmlAttribute()> Public Property IsLookup As Boolean
        <XmlArrayItem("LookupRelation")> Public Property LookupRelations As LookupRelationInfo()
        <XmlArrayItem("ViewFilter")> Public Property ViewFilters As ViewFilterInfo()
        <XmlArrayItem("LookupTrigger")> Public Property LookupTriggerFields As LookupTriggerFieldInfo()

        ''' <summary>Nothing means: use Name.</summary>
        Public Function GetSqlName() As String
            If String.IsNullOrEmpty(SqlName) Then Return Nothing
            Return SqlName
        End Function

        Public Function GetLookupRelationInfo(ByVal name As String) As LookupRelationInfo
            If LookupRelations Is Nothing Then Return Nothing
            For Each r As LookupRelationInfo In LookupRelations
                If String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Return Nothing
        End Function

        ''' <summary>The view filter of that name (a leading * included), or Nothing.</summary>
        Public Function GetViewFilterInfo(ByVal name As String) As ViewFilterInfo
            If ViewFilters Is Nothing Then Return Nothing
            For Each v As ViewFilterInfo In ViewFilters
                If String.Equals(v.Name, name, StringComparison.OrdinalIgnoreCase) Then Return v
            Next
            Return Nothing
        End Function

        ''' <summary>The table to refill when that column changes, or Nothing.</summary>
        Public Function GetLookupTriggerTable(ByVal column As String) As String
            If LookupTriggerFields Is Nothing Then Return Nothing
            For Each t As LookupTriggerFieldInfo In LookupTriggerFields
                If String.Equals(t.Field, column, StringComparison.OrdinalIgnoreCase) Then Return t.Table
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>A column whose change refills a lookup table.</summary>
    <Serializable()> _
    Public Class LookupTriggerFieldInfo
        <XmlAttribute()> Public Property Field As String
        <XmlAttribute()> Public Property Table As String
    End Class

    ''' <summary>A filter a list offers to its user.</summary>
    <Serializable()> _
    Public Class FilterInfo
    End Class

    ''' <summary>Filters a table's view by the values of the master row.</summary>
    <Serializable()> _
    Public Class ViewFilterInfo
        <XmlAttribute()> Public Property Name As String
        <XmlElement("Field")> Public Property Fields As ViewFilterFieldInfo()
    End Class

    <Serializable()> _
    Public Class ViewFilterFieldInfo
        ''' <summary>The column of the master row.</summary>
        <XmlAttribute()> Public Property Field As String
        ''' <summary>The column of the filtered table.</summary>
        <XmlAttribute()> Public Property TargetField As String
    End Class

    ''' <summary>Ties columns of a table (Name) to a lookup table's columns (Target).</summary>
    <Serializable()> _
    Public Class LookupRelationInfo
        <XmlAttribute()> Public Property Name As String
        <XmlAttribute()> Public Property TargetTable As String
        <XmlElement("Column")> Public Property Fields As LookupRelationColumnInfo()
    End Class

    <Serializable()> _
    Public Class LookupRelationColumnInfo
        <XmlAttribute()> Public Property Name As String
        <XmlAttribute()> Public Property Target As String
    End Class

    ''' <summary>Document-number columns: marked by the schema's ExtendedProperties("DocNumber").</summary>
    Public Class DocNumberInfo
        Public Const PropertyName As String = "DocNumber"

        Public Shared Function IsDocNumberColumn(ByVal col As DataColumn) As Boolean
            Return col IsNot Nothing AndAlso col.ExtendedProperties.ContainsKey(PropertyName)
        End Function
    End Class
End Namespace
