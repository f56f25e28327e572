Imports System.Web.Services.Protocols
Imports System.Xml
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Validation

Namespace ErrorHandling
    ''' <summary>
    ''' Carries an exception through a SOAP fault. The fault's detail holds
    ''' &lt;Exception type="full type name"&gt;&lt;Message&gt;...&lt;/Message&gt;&lt;Field name="..."&gt;...&lt;/Field&gt;...&lt;/Exception&gt;,
    ''' the fields being the members needed to rebuild the library's own exceptions.
    ''' </summary>
    Public Class ExceptionTransport
        ''' <summary>The fault a web service throws for ex.</summary>
        Public Shared Function CreateSoapException(ByVal ex As Exception) As SoapException
            ' Every element is created in this one document, since AddText creates each child
            ' through the parent's OwnerDocument.
            Dim doc As New XmlDocument
            ' The detail element carries SoapException's own detail name and namespace.
            Dim detail As XmlElement = doc.CreateElement(SoapException.DetailElementName.Name, SoapException.DetailElementName.Namespace)
            Dim e As XmlElement = doc.CreateElement("Exception")
            ' The full name is stored without the assembly, so UnwrapException looks it up across
            ' all loaded assemblies.
            e.SetAttribute("type", ex.GetType().FullName)
            detail.AppendChild(e)
            AddText(e, "Message", Nothing, ex.Message)
            ' Only these two types get Field elements; any other exception carries just its type
            ' and message.
            If TypeOf ex Is AccessDeniedException Then
                Dim a As AccessDeniedException = DirectCast(ex, AccessDeniedException)
                AddText(e, "Field", "ObjectName", a.ObjectName)
                ' Access and ObjectWide travel as their ToString text, e.g. "Update" and "True",
                ' which Enum.Parse and Boolean.Parse read back.
                AddText(e, "Field", "Access", a.Access.ToString())
                AddText(e, "Field", "ObjectWide", a.ObjectWide.ToString())
            ElseIf TypeOf ex Is ValidationException Then
                Dim v As ValidationException = DirectCast(ex, ValidationException)
                AddText(e, "Field", "DetailMessage", v.DetailMessage)
                AddText(e, "Field", "ProblemType", v.ProblemType.ToString())
                AddText(e, "Field", "TableName", v.TableName)
                If v.FieldNames IsNot Nothing Then
                    For Each f As String In v.FieldNames
                        ' One FieldName element is written per field, in order; the reader
                        ' collects them all rather than only the first.
                        AddText(e, "Field", "FieldName", f)
                    Next
                End If
            End If
            ' The original exception is kept as the inner exception on this side only; the
            ' receiver rebuilds from the detail XML.
            Return New SoapException(ex.Message, SoapException.ServerFaultCode, "", detail, ex)
        End Function

        Private Shared Sub AddText(ByVal parent As XmlElement, ByVal tag As String, ByVal name As String, ByVal text As String)
            Dim c As XmlElement = parent.OwnerDocument.CreateElement(tag)
            If name IsNot Nothing Then c.SetAttribute("name", name)
            ' Nothing is written as empty text, so a Nothing string comes back as "".
            c.InnerText = IIf(text Is Nothing, "", text).ToString()
            parent.AppendChild(c)
        End Sub

        ''' <summary>
        ''' The exception a fault carries, rebuilt as its original type where possible; any other
        ''' exception is returned unchanged. Never Nothing.
        ''' </summary>
        Public Shared Function UnwrapException(ByVal ex As Exception) As Exception
            Dim soap As SoapException = TryCast(ex, SoapException)
            ' Anything that is not a fault, or a fault without detail, is passed through
            ' unchanged.
            If soap Is Nothing OrElse soap.Detail Is Nothing Then Return ex
            Dim e As XmlElement = TryCast(soap.Detail.SelectSingleNode("Exception"), XmlElement)
            ' A fault whose detail lacks the Exception element is also returned as it is.
            If e Is Nothing Then Return ex
            Dim typeName As String = e.GetAttribute("type")
            Dim msgNode As XmlNode = e.SelectSingleNode("Message")
            ' The fault's own message is the fallback when no Message element was sent.
            Dim message As String = soap.Message
            If msgNode IsNot Nothing Then message = msgNode.InnerText
            ' Field name to text, the first of a name; a missing name gives Nothing.
            Dim field As New Hashtable
            For Each f As XmlElement In e.SelectNodes("Field")
                If Not field.ContainsKey(f.GetAttribute("name")) Then field(f.GetAttribute("name")) = f.InnerText
            Next

            Select Case typeName
                Case GetType(AccessDeniedException).FullName
                    ' Field values come out of the Hashtable as Object; this branch relies on all
                    ' three fields that CreateSoapException writes for this type.
                    Return New AccessDeniedException(field("ObjectName"), CType([Enum].Parse(GetType(AccessType), field("Access")), AccessType), _
                        Boolean.Parse(field("ObjectWide")))
                Case GetType(ValidationException).FullName
                    Dim names As New List(Of String)
                    ' This XPath gathers every FieldName element in document order, whereas the
                    ' field table keeps only the first.
                    For Each n As XmlNode In e.SelectNodes("Field[@name='FieldName']")
                        names.Add(n.InnerText)
                    Next
                    Return New ValidationException(Nothing, field("DetailMessage"), CType([Enum].Parse(GetType(ProblemType), field("ProblemType")), ProblemType), _
                        field("TableName"), names.ToArray())
            End Select
            ' Any other exception type (StoredProcedureException...) is rebuilt from its message when it is known here.
            Dim t As Type = FindType(typeName)
            ' Other types are rebuilt only when some loaded assembly defines them, they derive
            ' from Exception, and they have a public String constructor;
            ' "System.InvalidOperationException", for example, becomes a new
            ' InvalidOperationException(message).
            If t IsNot Nothing AndAlso GetType(Exception).IsAssignableFrom(t) AndAlso t.GetConstructor(New Type() {GetType(String)}) IsNot Nothing Then
                Return CType(Activator.CreateInstance(t, message), Exception)
            End If
            ' Otherwise a plain Exception carries the message, with the fault kept as its inner
            ' exception.
            Return New Exception(message, soap)
        End Function

        Private Shared Function FindType(ByVal name As String) As Type
            If String.IsNullOrEmpty(name) Then Return Nothing
            ' The first assembly in load order that defines the name wins; GetType with False
            ' gives Nothing instead of throwing.
            For Each asm As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim t As Type = asm.GetType(name, False)
                If t IsNot Nothing Then Return t
            Next
            Return Nothing
        End Function
    End Class
End Namespace
