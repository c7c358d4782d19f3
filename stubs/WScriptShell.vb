' Stand-in for the Windows Script Host's "Wscript.Shell" object (registry part only).
' RegRead, RegWrite and RegDelete take WScript paths such as HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskThreshold
' and hand them on to Microsoft.Win32.Registry, which Mono keeps in files under MONO_REGISTRY_PATH.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

<ProgId("Wscript.Shell")>
Public Class WScriptShell
    ''' <summary>Splits "HKLM\A\B\Name" into the hive, the key path "A\B" and the value name "Name".</summary>
    Friend Shared Function Split(ByVal path As String, ByRef key As String, ByRef name As String) As RegistryKey
        Dim first As Integer = path.IndexOf("\"c)
        Dim last As Integer = path.LastIndexOf("\"c)
        key = path.Substring(first + 1, Math.Max(0, last - first - 1))
        name = path.Substring(last + 1)
        Return Hive(path.Substring(0, first))
    End Function

    Friend Shared Function Hive(ByVal root As String) As RegistryKey
        Select Case root.ToUpperInvariant()
            Case "HKLM", "HKEY_LOCAL_MACHINE" : Return Registry.LocalMachine
            Case "HKCU", "HKEY_CURRENT_USER" : Return Registry.CurrentUser
            Case "HKCR", "HKEY_CLASSES_ROOT" : Return Registry.ClassesRoot
            Case "HKU", "HKEY_USERS" : Return Registry.Users
            Case Else : Throw New ArgumentException("Invalid root in registry key """ & root & """.")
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
            If type = "REG_DWORD" Then k.SetValue(name, CInt(value)) Else k.SetValue(name, CStr(value))
        End Using
    End Sub

    Public Sub RegDelete(ByVal path As String)
        Dim key As String = Nothing, name As String = Nothing
        Dim root As RegistryKey = Split(path, key, name)
        If name = "" Then
            root.DeleteSubKey(key)
        Else
            Using k As RegistryKey = root.OpenSubKey(key, True)
                If k Is Nothing Then Throw New ArgumentException("Unable to remove registry key """ & path & """.")
                k.DeleteValue(name)
            End Using
        End If
    End Sub
End Class
