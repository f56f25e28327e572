Imports System.Runtime.CompilerServices

Namespace Util
    Public Module StringHelper
        ''' <summary>True for Nothing or ""; with ignoreBlanks (the default) also for white space only.</summary>
        <Extension()> _
        Public Function Nihil(ByVal s As String, Optional ByVal ignoreBlanks As Boolean = True) As Boolean
            If ignoreBlanks Then Return String.IsNullOrWhiteSpace(s)
            Return String.IsNullOrEmpty(s)
        End Function
    End Module
End Namespace
