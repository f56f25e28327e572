Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Discovery
    ''' <summary>Marks a class as a plug-in of a category (e.g. "action") under a name.</summary>
    <AttributeUsage(AttributeTargets.Class, Inherited:=False)> _
    Public Class LibAttribute
        Inherits Attribute

        Public Sub New(ByVal category As String, ByVal name As String)
            m_Category = category
            m_Name = name
        End Sub

        Private ReadOnly m_Category As String
        Private ReadOnly m_Name As String

        Public ReadOnly Property Category() As String
            Get
                Return m_Category
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property
    End Class

    ''' <summary>The assemblies whose LibAttribute classes ObjectLoader can create.</summary>
    Public Class ObjectFactory
        ''' <summary>
        ''' The assembly list doubles as the lock for both itself and the type cache, so a
        ''' registration and a lookup never run at the same time and the cache is never rebuilt
        ''' halfway through an addition.
        ''' </summary>
        Private Shared ReadOnly s_Assemblies As New List(Of Assembly)
        ' (category, name) -> class; rebuilt when an assembly is added.
        Private Shared s_Types As Dictionary(Of String, Type)

        ''' <summary>Registers the calling assembly; calling it again does nothing.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)> _
        Public Shared Sub EnsureAssemblyRegistered()
            ' NoInlining keeps this method its own stack frame, so GetCallingAssembly names the
            ' assembly that called it and not that caller's caller.
            RegisterAssembly(Assembly.GetCallingAssembly())
        End Sub

        Public Shared Sub RegisterAssembly(ByVal asm As Assembly)
            SyncLock s_Assemblies
                ' A repeat registration returns before the cache is cleared, so calling this from
                ' many places costs nothing after the first time.
                If s_Assemblies.Contains(asm) Then Return
                s_Assemblies.Add(asm)
                ' Clearing the cache makes the next FindType rescan every registered assembly, the
                ' new one included.
                s_Types = Nothing
            End SyncLock
        End Sub

        ''' <summary>The registered class of that category and name, or Nothing.</summary>
        Public Shared Function FindType(ByVal category As String, ByVal name As String) As Type
            SyncLock s_Assemblies
                ' The cache is built lazily on the first lookup after any registration, and its
                ' keys compare case-insensitively, so LibAttribute("action", "Save") is found by
                ' both "action/Save" and "ACTION/save".
                If s_Types Is Nothing Then
                    s_Types = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                    For Each asm As Assembly In s_Assemblies
                        For Each t As Type In asm.GetTypes()
                            For Each a As LibAttribute In t.GetCustomAttributes(GetType(LibAttribute), False)
                                Dim key As String = a.Category & "/" & a.Name
                                If s_Types.ContainsKey(key) Then
                                    ' Two classes under one category and name, in any letter case,
                                    ' are reported here at lookup time, not when their assemblies
                                    ' are registered.
                                    Throw New InvalidOperationException(String.Format("{0} and {1} are both registered as {2}", s_Types(key).FullName, t.FullName, key))
                                End If
                                s_Types(key) = t
                            Next
                        Next
                    Next
                End If
                Dim found As Type = Nothing
                ' The lookup key is joined with "/" exactly as the stored keys are; no match
                ' leaves found as Nothing.
                s_Types.TryGetValue(category & "/" & name, found)
                Return found
            End SyncLock
        End Function
    End Class

    ''' <summary>Creates and configures the plug-ins of one category that metadata names.</summary>
    Public Class ObjectLoader(Of T)
        Private ReadOnly m_Category As String

        Public Sub New(ByVal category As String)
            m_Category = category
        End Sub

        ''' <summary>One new object per descriptor, in order, each with the descriptor's properties set.</summary>
        Public Function LoadObjects(ByVal descriptors As ObjectDescriptor()) As T()
            ' No descriptors give an empty array, never Nothing.
            If descriptors Is Nothing Then Return New T() {}
            Dim result As New List(Of T)
            For Each d As ObjectDescriptor In descriptors
                ' Descriptors are loaded in order; the first one that fails throws, and the
                ' objects already made are not returned.
                result.Add(LoadObject(d))
            Next
            Return result.ToArray()
        End Function

        Private Function LoadObject(ByVal d As ObjectDescriptor) As T
            Dim type As Type = ObjectFactory.FindType(m_Category, d.Name)
            If type Is Nothing Then
                Throw New InvalidOperationException(String.Format("no {0} named ""{1}"" in the registered assemblies", m_Category, d.Name))
            End If
            ' The class needs a public parameterless constructor; properties are set only after it
            ' has run.
            Dim obj As Object = Activator.CreateInstance(type)
            If d.Properties IsNot Nothing Then
                For Each p As ObjectProperty In d.Properties
                    ' GetProperties lists a redeclared property of a subclass before its base's.
                    Dim pi As PropertyInfo = Nothing
                    For Each x As PropertyInfo In type.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                        If x.CanWrite AndAlso String.Equals(x.Name, p.Name, StringComparison.OrdinalIgnoreCase) Then
                            pi = x
                            Exit For
                        End If
                    Next
                    ' An unknown or read-only property name fails here with the category, plugin
                    ' name and class in the message.
                    If pi Is Nothing Then
                        Throw New InvalidOperationException(String.Format("{0} ""{1}"" ({2}) has no settable property {3}", m_Category, d.Name, type.FullName, p.Name))
                    End If
                    ' A missing value becomes "" before conversion, so it sets a Boolean to False,
                    ' a String to "", and a number to whatever Convert.ChangeType makes of "" (a
                    ' FormatException for Integer).
                    pi.SetValue(obj, ConvertValue(IIf(p.Value Is Nothing, "", p.Value).ToString(), pi.PropertyType), Nothing)
                Next
            End If
            ' A registered class that is not a T fails here with an InvalidCastException.
            Return CType(obj, T)
        End Function

        Private Shared Function ConvertValue(ByVal text As String, ByVal target As Type) As Object
            ' String and Object targets get the text as written, spaces kept; every other target
            ' is converted from trimmed text.
            If target Is GetType(String) OrElse target Is GetType(Object) Then Return text
            ' Enum names match ignoring case, so "select" sets AccessType.Select.
            If target.IsEnum Then Return [Enum].Parse(target, text.Trim(), True)
            If target Is GetType(Boolean) Then
                ' Text such as "on" matches no case and falls to Convert.ChangeType, which accepts
                ' only True or False in any case.
                Select Case text.Trim().ToLowerInvariant()
                    Case "true", "1", "yes"
                        Return True
                    Case "false", "0", "no", ""
                        Return False
                End Select
            End If
            ' The invariant culture makes " 1.5 " become 1.5 on any server culture.
            Return Convert.ChangeType(text.Trim(), target, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
