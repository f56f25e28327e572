Imports System.Xml
Imports System.Xml.Serialization

Namespace Util
    ''' <summary>Objects to and from an XmlElement through XmlSerializer (the form metadata travels in).</summary>
    Public Class SimpleXmlSerializer
        ''' <summary>
        ''' Serializers are cached per type because building one is costly. The dictionary is shared
        ''' by all callers, so every read and write of it happens under its own lock.
        ''' </summary>
        Private Shared ReadOnly s_Cache As New Dictionary(Of Type, XmlSerializer)

        Private Shared Function GetSerializer(ByVal t As Type) As XmlSerializer
            SyncLock s_Cache
                Dim s As XmlSerializer = Nothing
                If Not s_Cache.TryGetValue(t, s) Then
                    s = New XmlSerializer(t)
                    s_Cache(t) = s
                End If
                Return s
            End SyncLock
        End Function

        ''' <summary>
        ''' The serializer is chosen by GetType(T), the declared type, not by obj.GetType(). A
        ''' subclass passed as its base type is therefore serialized with the base type's
        ''' serializer.
        ''' </summary>
        Public Shared Function Serialize(Of T)(ByVal obj As T) As XmlElement
            Dim doc As New XmlDocument
            ' The writer appends straight into doc through its navigator. DocumentElement is
            ' complete only after End Using has closed the writer.
            Using w As XmlWriter = doc.CreateNavigator().AppendChild()
                GetSerializer(GetType(T)).Serialize(w, obj)
            End Using
            Return doc.DocumentElement
        End Function

        Public Shared Function Deserialize(Of T)(ByVal xml As XmlElement) As T
            ' A missing element gives the default of T: Nothing for a class, zero or empty for a
            ' structure.
            If xml Is Nothing Then Return Nothing
            Using r As New XmlNodeReader(xml)
                Return CType(GetSerializer(GetType(T)).Deserialize(r), T)
            End Using
        End Function
    End Class
End Namespace
