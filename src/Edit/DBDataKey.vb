' Describes one edited object and table: object name, table name, table type, transient flag,
' filter values, edit mode and lookup relation name, which edit states read to find or create
' their rows. IsNewRecord is derived from the table type and the filter set rather than stored.
' Equals and GetHashCode use object name, table name, table type, transient flag and filter set
' only, so EditMode and LookupRelationName never affect equality. ToString builds a readable debug
' form of the same data.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Xml.Serialization

Namespace Edit

#Region "MainClasses"

    <Serializable()> _
Public Class DBDataKey

#Region "Members"

        Private m_ObjectName As String
        Private m_TableName As String = String.Empty
        ''' <summary>
        ''' Defaults to Itself, and IsNewRecord is False for any type other than Extension, whatever
        ''' the filters hold.
        ''' </summary>
        Private m_TableType As DBTableType = DBTableType.Itself
        Private m_Transient As Boolean = False
        ''' <summary>
        ''' Starts empty, so a freshly built Extension key reports IsNewRecord True until filter
        ''' values are added.
        ''' </summary>
        Private m_FilterSet As New FilterSet()
        Private m_EditMode As EditMode = EditMode.Plain
        ''' <summary>
        ''' Stays Nothing unless set; DetailDataEditState asserts it is given when EditMode is
        ''' ExternalLookup.
        ''' </summary>
        Private m_LookupRelationName As String = Nothing

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Neither constructor fills FilterSet or LookupRelationName; callers set them through the
        ''' properties afterwards.
        ''' </summary>
        Public Sub New(ByVal objectName As String, ByVal tableName As String, ByVal tableType As DBTableType, Optional ByVal transient As Boolean = False, Optional ByVal editMode As EditMode = EditMode.Plain)
            m_ObjectName = objectName
            m_TableName = tableName
            m_TableType = tableType
            m_Transient = transient
            m_EditMode = editMode
        End Sub

#End Region

#Region "Public properties"

        Public Property ObjectName() As String
            Get
                Return m_ObjectName
            End Get
            Set(ByVal value As String)
                m_ObjectName = value
            End Set
        End Property

        Public Property TableName() As String
            Get
                Return m_TableName
            End Get
            Set(ByVal value As String)
                m_TableName = value
            End Set
        End Property

        Public Property Transient() As Boolean
            Get
                Return m_Transient
            End Get
            Set(ByVal value As Boolean)
                m_Transient = value
            End Set
        End Property

        Public Property TableType() As DBTableType
            Get
                Return m_TableType
            End Get
            Set(ByVal value As DBTableType)
                m_TableType = value
            End Set
        End Property

        Public Property FilterSet() As FilterSet
            Get
                Return m_FilterSet
            End Get
            Set(ByVal value As FilterSet)
                m_FilterSet = value
            End Set
        End Property

        Public Property EditMode() As EditMode
            Get
                Return m_EditMode
            End Get
            Set(ByVal value As EditMode)
                m_EditMode = value
            End Set
        End Property

        Public Property LookupRelationName() As String
            Get
                Return m_LookupRelationName
            End Get
            Set(ByVal value As String)
                m_LookupRelationName = value
            End Set
        End Property

        ''' <summary>
        ''' An Extension key with no filter values points at no existing row, so edit states create
        ''' a new one. Example: Extension with 0 filters gives True, Extension with 1 filter gives
        ''' False, and Itself with 0 filters gives False.
        ''' </summary>
        Public ReadOnly Property IsNewRecord() As Boolean
            Get
                Return (m_TableType = DBTableType.Extension AndAlso m_FilterSet.Count = 0)
            End Get
        End Property
#End Region

#Region "Overrides"

        ''' <summary>
        ''' The cheap field and count comparisons run first, so FilterSet.Equals is reached only
        ''' when everything else, including the number of filter entries, already matches.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            If Not TypeOf obj Is DBDataKey Then
                Return False
            End If

            Dim other As DBDataKey = DirectCast(obj, DBDataKey)
            If other.ObjectName <> m_ObjectName OrElse _
                other.TableName <> m_TableName OrElse _
                other.TableType <> m_TableType OrElse _
                other.Transient <> m_Transient OrElse _
                other.FilterSet.Count <> m_FilterSet.Count Then

                Return False
            End If

            Return m_FilterSet.Equals(other.FilterSet)
        End Function

        ''' <summary>
        ''' XOR combines the same five fields Equals compares, so keys that differ only in EditMode
        ''' or LookupRelationName hash alike, as they must when they compare equal.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return (m_ObjectName.GetHashCode Xor _
                m_TableName.GetHashCode Xor _
                m_TableType.GetHashCode Xor _
                m_Transient.GetHashCode Xor _
                m_FilterSet.GetHashCode)
        End Function

        ''' <summary>
        ''' Example result: "#&lt;KEY for Orders.Lines (Extension, Transient: False) :Id 5 :EditMode
        ''' ExternalChild&gt;"; a filter whose value is Nothing prints as "&lt;null&gt;", and a
        ''' Plain edit mode is left out.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim ret As New StringBuilder("#<KEY")
            ' Only a TableName of Nothing drops the "for" part; an empty name still prints it with
            ' the object name.
            If m_TableName IsNot Nothing Then
                ret.AppendFormat(" for {0}.{1}", m_ObjectName, m_TableName)
            End If
            ret.AppendFormat(" ({0}, Transient: {1})", m_TableType, m_Transient)
            For Each key As String In m_FilterSet.Keys
                If m_FilterSet(key) Is Nothing Then
                    ret.AppendFormat(" :{0} <null>", key)
                Else
                    ret.AppendFormat(" :{0} {1}", key, m_FilterSet(key))
                End If
            Next
            If m_EditMode <> EnterpriseClient.Edit.EditMode.Plain Then
                ret.AppendFormat(" :EditMode {0}", m_EditMode)
            End If
            ret.Append(">")
            Return ret.ToString()
        End Function

#End Region

    End Class

#End Region

End Namespace
