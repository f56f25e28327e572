' Stand-in for the product's server: EnterpriseServer.Core.ServerDataAccessor, the direct data accessor
' that src/Core/DB.vb creates by reflection and wraps in Security.RestrictedDataAccessor.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Util

Namespace Core
    ''' <summary>
    ''' Metadata from Meta/&lt;Object&gt;.xml (ObjectInfo in SimpleXmlSerializer's form), schemas built from the
    ''' database tables the metadata names, and the pumps, lockers, translator and security manager.
    ''' </summary>
    Public Class ServerDataAccessor
        Implements IDataAccessor

        Private Shared ReadOnly s_Infos As New Dictionary(Of String, ObjectInfo)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly s_Schemas As New Dictionary(Of String, DataSet)(StringComparer.OrdinalIgnoreCase)

        Private Shared ReadOnly Property MetaDirectory As String
            Get
                Return Path.Combine(Database.HomeDirectory, "Meta")
            End Get
        End Property

        Public Function GetObjectNames() As String() Implements IDataAccessor.GetObjectNames
            Dim files As String() = Directory.GetFiles(MetaDirectory, "*.xml")
            Dim names(files.Length - 1) As String
            For i As Integer = 0 To files.Length - 1
                names(i) = Path.GetFileNameWithoutExtension(files(i))
            Next
            Array.Sort(names)
            Return names
        End Function

        Public Function GetObjectInfo(ByVal objectName As String) As ObjectInfo Implements IDataAccessor.GetObjectInfo
            SyncLock s_Infos
                Dim info As ObjectInfo = Nothing
                If Not s_Infos.TryGetValue(objectName, info) Then
                    Dim file As String = Path.Combine(MetaDirectory, objectName & ".xml")
                    If Not IO.File.Exists(file) Then Throw New ArgumentException("unknown business object: " & objectName)
                    Dim doc As New Xml.XmlDocument
                    doc.Load(file)
                    info = SimpleXmlSerializer.Deserialize(Of ObjectInfo)(doc.DocumentElement)
                    s_Infos(objectName) = info
                End If
                Return info
            End SyncLock
        End Function

        ''' <summary>
        ''' An empty DataSet: for EditView every table of the object, for List only the main one. Columns are
        ''' typed by their declared SQLite types, keys come from the tables' primary keys, and each non-lookup
        ''' table hangs under the nearest earlier non-lookup table whose key columns it all has.
        ''' </summary>
        Public Function GetSchema(ByVal objectName As String, ByVal type As DBTableType) As DataSet Implements IDataAccessor.GetSchema
            Dim cacheKey As String = objectName & "/" & type.ToString()
            SyncLock s_Schemas
                Dim ds As DataSet = Nothing
                If Not s_Schemas.TryGetValue(cacheKey, ds) Then
                    ds = BuildSchema(GetObjectInfo(objectName), type)
                    s_Schemas(cacheKey) = ds
                End If
                Return ds.Clone()
            End SyncLock
        End Function

        Private Shared Function BuildSchema(ByVal info As ObjectInfo, ByVal type As DBTableType) As DataSet
            Dim ds As New DataSet(info.Name)
            Using cn As SqliteConnection = Database.Open()
                Dim docNumbers As DataTable = Database.Query(cn, Nothing, "SELECT DISTINCT TableName, ColumnName FROM DocumentNumbers")
                For Each ti As TableInfo In info.Tables
                    If type = DBTableType.List AndAlso ds.Tables.Count > 0 Then Exit For
                    Dim dt As DataTable = ds.Tables.Add(ti.Name)
                    Dim sqlName As String = ti.GetSqlName()
                    If sqlName Is Nothing Then sqlName = ti.Name
                    Using cmd As SqliteCommand = Database.NewCommand(cn, Nothing, "SELECT * FROM [" & sqlName & "] LIMIT 0"), r As SqliteDataReader = cmd.ExecuteReader()
                        For i As Integer = 0 To r.FieldCount - 1
                            dt.Columns.Add(r.GetName(i), r.GetFieldType(i))
                        Next
                    End Using
                    Dim key As New List(Of DataColumn)
                    For Each c As String In Database.KeyColumns(cn, sqlName)
                        key.Add(dt.Columns(c))
                    Next
                    dt.PrimaryKey = key.ToArray()
                    For Each r As DataRow In docNumbers.Select()
                        If String.Equals(CStr(r("TableName")), sqlName, StringComparison.OrdinalIgnoreCase) AndAlso dt.Columns.Contains(CStr(r("ColumnName"))) Then
                            dt.Columns(CStr(r("ColumnName"))).ExtendedProperties(DocNumberInfo.PropertyName) = True
                        End If
                    Next
                    If Not ti.IsLookup Then AddParentRelation(ds, info, dt)
                Next
            End Using
            Return ds
        End Function

        ''' <summary>
        ''' Relates a detail table to its header; a whole-number key column beyond the header's key (a line
        ''' number) is numbered by the DataSet for new rows.
        ''' </summary>
        Private Shared Sub AddParentRelation(ByVal ds As DataSet, ByVal info As ObjectInfo, ByVal child As DataTable)
            For i As Integer = ds.Tables.Count - 2 To 0 Step -1
                Dim parent As DataTable = ds.Tables(i)
                If info.GetTableInfo(parent.TableName).IsLookup OrElse parent.PrimaryKey.Length = 0 Then Continue For
                Dim childCols(parent.PrimaryKey.Length - 1) As DataColumn
                Dim hasKey As Boolean = True
                For k As Integer = 0 To childCols.Length - 1
                    childCols(k) = child.Columns(parent.PrimaryKey(k).ColumnName)
                    If childCols(k) Is Nothing Then hasKey = False
                Next
                If Not hasKey Then Continue For
                ds.Relations.Add(parent.TableName & child.TableName, parent.PrimaryKey, childCols)
                For Each c As DataColumn In child.PrimaryKey
                    If Array.IndexOf(childCols, c) < 0 AndAlso (c.DataType Is GetType(Integer) OrElse c.DataType Is GetType(Long)) Then
                        c.AutoIncrement = True
                        c.AutoIncrementSeed = 1
                    End If
                Next
                Return
            Next
        End Sub

        Public Function GetDataPump(ByVal objectName As String, ByVal type As DBTableType) As IDataPump Implements IDataAccessor.GetDataPump
            Return New ServerDataPump(GetObjectInfo(objectName), type)
        End Function

        Public Function GetLocker(ByVal key As FilterSet, ByVal objectName As String, ByVal tableName As String, ByVal userName As String) As ILocker Implements IDataAccessor.GetLocker
            Return New ServerLocker(key, tableName, userName)
        End Function

        Public Function GetTranslator() As ITranslator Implements IDataAccessor.GetTranslator
            Return New ServerTranslator()
        End Function

        Public Function GetSecurityManager() As ISecurityManager Implements IDataAccessor.GetSecurityManager
            Return New ServerSecurityManager(Me)
        End Function
    End Class
End Namespace
