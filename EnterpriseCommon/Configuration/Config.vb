Imports System.Configuration
Imports System.IO

Namespace Configuration
    ''' <summary>The appSettings of the running program's configuration file, read on every call.</summary>
    Public Class Config
        Public Shared Function GetSetting(ByVal name As String, Optional ByVal defaultValue As String = Nothing) As String
            Dim v As String = ConfigurationManager.AppSettings(name)
            If v Is Nothing Then Return defaultValue
            Return v
        End Function
    End Class

    ''' <summary>Typed settings with their defaults.</summary>
    Public Class ConfigSettings
        ''' <summary>Rows per list page ("BlockSize", default 20).</summary>
        Public Shared ReadOnly Property BlockSize() As Integer
            Get
                Return IntSetting("BlockSize", 20)
            End Get
        End Property

        ''' <summary>Seconds a stored procedure may run ("SqlCommandTimeout", default 30).</summary>
        Public Shared ReadOnly Property SqlCommandTimeout() As Integer
            Get
                Return IntSetting("SqlCommandTimeout", 30)
            End Get
        End Property

        ''' <summary>The server assembly ("ServerAssemblyPath", default EnterpriseServer.dll), relative to the program's folder.</summary>
        Public Shared ReadOnly Property ServerAssemblyPath() As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Config.GetSetting("ServerAssemblyPath", "EnterpriseServer.dll"))
            End Get
        End Property

        Private Shared Function IntSetting(ByVal name As String, ByVal defaultValue As Integer) As Integer
            Dim n As Integer
            If Integer.TryParse(Config.GetSetting(name), n) Then Return n
            Return defaultValue
        End Function
    End Class
End Namespace
