Imports System.Data.SqlClient
Imports Microsoft.Win32

''' <summary>
''' The settings of one SQL Server connection: either the fields of the standard mode, from which
''' UpdateAdvancedString builds the connection string, or the connection string itself
''' (AdvancedSettingsString), which is read back into the fields when it is set.
''' </summary>
Public Class SQLConnSettings

    Public Enum SQLAuthMode
        WindowsAuthentication = 0
        Integrated_Security = WindowsAuthentication
        SQLAuthentication = 1
    End Enum

    Public Enum SQLSettingsMode
        Standard = 0
        Easy = Standard
        Advanced = 1
    End Enum

    Public Enum SQLVersion
        SQLSvr2008 = 0
    End Enum

    Private mAdvancedSettingsString As String = ""

    Public Property SQLEnabled As Boolean
    Public Property ServerNameInstance As String = ""
    Public Property AuthenticationMode As SQLAuthMode = SQLAuthMode.WindowsAuthentication
    Public Property LoginName As String = ""
    Public Property Password As String = ""
    Public Property SettingsMode As SQLSettingsMode = SQLSettingsMode.Standard
    Public Property ServerVersion As SQLVersion = SQLVersion.SQLSvr2008
    ''' <summary>
    ''' Further connection string keywords of the standard mode, e.g. "Initial Catalog=x".
    ''' </summary>
    Public Property AdditionalParameters As String = ""

    ''' <summary>
    ''' The connection string. Setting it reads server, authentication, login, password and the
    ''' remaining keywords back into the fields; a string that does not parse is kept as it is.
    ''' </summary>
    Public Property AdvancedSettingsString As String
        Get
            Return mAdvancedSettingsString
        End Get
        Set(value As String)
            mAdvancedSettingsString = If(value, "")
            Try
                Dim builder As New SqlConnectionStringBuilder(mAdvancedSettingsString)
                ServerNameInstance = builder.DataSource
                AuthenticationMode = If(builder.IntegratedSecurity, SQLAuthMode.WindowsAuthentication, SQLAuthMode.SQLAuthentication)
                LoginName = builder.UserID
                Password = builder.Password
                For Each key In {"Data Source", "Integrated Security", "User ID", "Password"}
                    builder.Remove(key)
                Next
                AdditionalParameters = builder.ConnectionString
            Catch ex As ArgumentException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Builds AdvancedSettingsString from the standard mode's fields.
    ''' </summary>
    Public Sub UpdateAdvancedString()
        Dim builder As New SqlConnectionStringBuilder(If(AdditionalParameters, ""))
        builder.DataSource = ServerNameInstance
        If AuthenticationMode = SQLAuthMode.SQLAuthentication Then
            builder.UserID = LoginName
            builder.Password = Password
        Else
            builder.IntegratedSecurity = True
        End If
        mAdvancedSettingsString = builder.ConnectionString
    End Sub

    ''' <summary>
    ''' Reads the settings from the registry key's values of the same names as the properties. The
    ''' advanced mode (also when the key holds an AdvancedSettingsString and no SettingsMode) takes
    ''' AdvancedSettingsString; the standard mode builds it from the fields. Returns False when the
    ''' key does not exist.
    ''' </summary>
    Public Function ReadSettings(hive As RegistryHive, keyPath As String) As Boolean
        Using root = RegistryKey.OpenBaseKey(hive, RegistryView.Default), key = root.OpenSubKey(keyPath)
            If key Is Nothing Then Return False
            SQLEnabled = Val(key.GetValue("SQLEnabled", 1)) <> 0
            ServerNameInstance = CStr(key.GetValue("ServerNameInstance", ServerNameInstance))
            AuthenticationMode = CType(Val(key.GetValue("AuthenticationMode", CInt(AuthenticationMode))), SQLAuthMode)
            LoginName = CStr(key.GetValue("LoginName", LoginName))
            Password = CStr(key.GetValue("Password", Password))
            AdditionalParameters = CStr(key.GetValue("AdditionalParameters", AdditionalParameters))
            ServerVersion = CType(Val(key.GetValue("ServerVersion", CInt(ServerVersion))), SQLVersion)
            Dim advanced = key.GetValue("AdvancedSettingsString")
            SettingsMode = CType(Val(key.GetValue("SettingsMode", If(advanced Is Nothing, SQLSettingsMode.Standard, SQLSettingsMode.Advanced))), SQLSettingsMode)
            If SettingsMode = SQLSettingsMode.Advanced Then
                AdvancedSettingsString = CStr(If(advanced, ""))
            Else
                UpdateAdvancedString()
            End If
        End Using
        Return True
    End Function

End Class
