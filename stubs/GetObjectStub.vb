' Stand-in for Visual Basic's GetObject on a WMI moniker. Mono's Marshal.BindToMoniker throws, so this
' module, in the global namespace, binds ahead of Microsoft.VisualBasic.Interaction.GetObject:
' "winmgmts:root\default:StdRegProv" gives the registry provider (StdRegProv), "winmgmts:...\root\cimv2"
' gives this machine's root\cimv2 (Wmi.vb); any other moniker goes on to Interaction.GetObject.
Imports Microsoft.Win32

Public Module GetObjectStub
    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If PathName IsNot Nothing AndAlso PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then
            If PathName.EndsWith("root\default:StdRegProv", StringComparison.OrdinalIgnoreCase) Then Return New StdRegProv()
            If PathName.EndsWith("\root\cimv2", StringComparison.OrdinalIgnoreCase) Then Return WmiService.Connect(PathName)
        End If
        Return Interaction.GetObject(PathName, [Class])
    End Function
End Module

''' <summary>The registry provider of WMI's root\default namespace; only EnumValues.</summary>
Public Class StdRegProv
    ''' <summary>Fills names with the value names of the key; Nothing when it holds none. Returns 0, or 2 for a missing key.</summary>
    Public Function EnumValues(ByVal hDefKey As Integer, ByVal sSubKeyName As String, ByRef sNames As Object) As Integer
        Dim root As RegistryKey = If(hDefKey = &H80000001, Registry.CurrentUser, Registry.LocalMachine)
        Using k As RegistryKey = root.OpenSubKey(sSubKeyName, False)
            sNames = Nothing
            If k Is Nothing Then Return 2
            Dim names As String() = k.GetValueNames()
            If names.Length > 0 Then sNames = names
            Return 0
        End Using
    End Function
End Class
