Imports Microsoft.Win32

''' <summary>
''' Reads values from the registry.
''' </summary>
Public NotInheritable Class BRRegistry

    Public Enum HiveConstants
        HKEY_LOCAL_MACHINE = RegistryHive.LocalMachine
    End Enum

    ''' <summary>
    ''' The value as text, or Nothing when the key or the value is missing.
    ''' </summary>
    Public Shared Function ReadString(hive As HiveConstants, keyPath As String, valueName As String) As String
        Using root = RegistryKey.OpenBaseKey(CType(hive, RegistryHive), RegistryView.Default), key = root.OpenSubKey(keyPath)
            Return key?.GetValue(valueName)?.ToString
        End Using
    End Function

End Class
