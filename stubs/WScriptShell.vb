' Stand-in for the Windows Script Host's "Wscript.Shell" object (registry part only).
' RegRead, RegWrite and RegDelete take WScript paths such as HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskThreshold
' and hand them on to Microsoft.Win32.Registry, which Mono keeps in files under MONO_REGISTRY_PATH. Each call
' opens and closes its key, so that values written by another process are read back.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

<ProgId("Wscript.Shell")>
Public Class WScriptShell
    ''' <summary>Splits "HKLM\A\B\Name" into the hive, the key path "A\B" and the value name "Name".</summary>
    Private Shared Function Split(ByVal path As String, ByRef key As String, ByRef name As String) As RegistryKey
        Dim first As Integer = path.IndexOf("\"c)
        Dim last As Integer = path.LastIndexOf("\"c)
        key = path.Substring(first + 1, Math.Max(0, last - first - 1))
        name = path.Substring(last + 1)
        Select Case path.Substring(0, first).ToUpperInvariant()
            Case "HKLM", "HKEY_LOCAL_MACHINE" : Return Registry.LocalMachine
            Case "HKCU", "HKEY_CURRENT_USER" : Return Registry.CurrentUser
            Case Else : Throw New ArgumentException("Invalid root in registry key """ & path & """.")
        End Select
    End Function

    Public Function RegRead(ByVal path As String) As Object
        Dim key As String = Nothing, name As String = Nothing
        Using k As RegistryKey = Split(path, key, name).OpenSubKey(key, False)
            Dim value As Object = If(k Is Nothing, Nothing, k.GetValue(name))
            If value Is Nothing Then Throw New ArgumentException("Unable to open registry key """ & path & """ for reading.")
            Return value
        End Using
    End Function

    Public Sub RegWrite(ByVal path As String, ByVal value As Object, Optional ByVal type As String = "REG_SZ")
        Dim key As String = Nothing, name As String = Nothing
        Using k As RegistryKey = Split(path, key, name).CreateSubKey(key)
            k.SetValue(name, CStr(value))
        End Using
    End Sub

    ''' <summary>A path that ends in a backslash names a key, which is deleted (it must have no subkeys).</summary>
    Public Sub RegDelete(ByVal path As String)
        Dim key As String = Nothing, name As String = Nothing
        Dim root As RegistryKey = Split(path, key, name)
        If name = "" Then
            root.DeleteSubKey(key)
            Return
        End If
        Using k As RegistryKey = root.OpenSubKey(key, True)
            If k Is Nothing Then Throw New ArgumentException("Unable to remove registry key """ & path & """.")
            k.DeleteValue(name)
        End Using
    End Sub
End Class
