' Keeps key/value settings in a configuration file of their own, opened once when the object is
' built and saved back after each change. The constructor finds the file beside the calling
' assembly and loads it into config, which all three methods then read and change. Reading gives
' an empty string for a missing key or on error, while writing and removing give an empty string
' on success or the exception message on failure.
Option Explicit On

Imports System.Configuration
Imports System.IO
Imports System.Reflection

''' <summary>
''' Reads and writes appSettings in jalderix.config beside the calling assembly, not in the
''' application's own configuration file.
''' </summary>
Public Class clsTConfig

    Private configfile As New ExeConfigurationFileMap
    Private config As System.Configuration.Configuration
    Private newConfigPathFile As String

    ''' <summary>
    ''' Setting this after construction does not reopen the file; config keeps the one loaded in the
    ''' constructor.
    ''' </summary>
    Public Property ConfigPathFile() As String
        Get
            Return newConfigPathFile
        End Get
        Set(ByVal newConfigPathFile As String)
            Me.newConfigPathFile = newConfigPathFile
        End Set
    End Property
    Public Function GetConfigValue(ByVal strKeyName As String) As String
        Try
            System.Configuration.ConfigurationManager.RefreshSection("AppSettings")
            ' A missing key gives "" rather than Nothing, so callers cannot tell an absent key
            ' from an empty value.
            If Not IsNothing(config.AppSettings.Settings(strKeyName)) Then
                Dim strValue As String = config.AppSettings.Settings(strKeyName).Value.ToString
                Return strValue
            Else
                Return ""
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ""
        End Try
    End Function
    Public Function SetConfigValue(ByVal strKeyName As String, ByVal strKeyValue As String) As String
        Try
            If Not IsNothing(config.AppSettings.Settings(strKeyName)) Then
                config.AppSettings.Settings(strKeyName).Value = strKeyValue
            Else
                ' Adds the key when it is absent, so SetConfigValue both creates and updates.
                config.AppSettings.Settings.Add(strKeyName, strKeyValue)
            End If
            ' Full mode writes every property of the configuration, not only the ones that
            ' changed.
            config.Save(ConfigurationSaveMode.Full)
            System.Configuration.ConfigurationManager.RefreshSection("AppSettings")
            Return ""
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ex.Message
        End Try
    End Function
    Public Function RemoveConfigValue(ByVal strKeyName As String) As String
        Try
            If Not IsNothing(config.AppSettings.Settings(strKeyName)) Then
                config.AppSettings.Settings.Remove(strKeyName)
            End If
            ' The file is saved even when the key was absent, so removing a missing key still
            ' reports success.
            config.Save(ConfigurationSaveMode.Full)
            System.Configuration.ConfigurationManager.RefreshSection("AppSettings")
            Return ""
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ex.Message
        End Try
    End Function
    Public Sub New()
        ' The location comes from the assembly that calls the constructor, not from this class's
        ' own assembly.
        Dim dllPath As String = Assembly.GetCallingAssembly.Location
        dllPath = Path.GetDirectoryName(dllPath)

        ' "diska" or "diskb" is removed wherever it occurs, in any case.
        dllPath = Replace(dllPath, "diska", "", Compare:=CompareMethod.Text)
        dllPath = Replace(dllPath, "diskb", "", Compare:=CompareMethod.Text)
        Me.ConfigPathFile = dllPath & "\jalderix.config"

        configfile.ExeConfigFilename = Me.ConfigPathFile
        ' The file is loaded as though it were an exe's configuration file, through the map that
        ' now holds its path.
        config = ConfigurationManager.OpenMappedExeConfiguration(configfile, ConfigurationUserLevel.None)
    End Sub
End Class
