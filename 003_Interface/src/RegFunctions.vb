Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection


Module RegFunctions

    ''' <summary>
    ''' KeyName is a path under HKEY_LOCAL_MACHINE. ExistKey is checked first, so a missing key
    ''' returns False without calling DeleteSubKeyTree; if it exists, the key and all its subkeys
    ''' are removed, and any failure also returns False.
    ''' </summary>
    Public Function DeleteRecursive(ByVal KeyName As String) As Boolean
        Try
            DeleteRecursive = ExistKey(KeyName)
            If DeleteRecursive Then
                Dim regkey As RegistryKey = Registry.LocalMachine
                regkey.DeleteSubKeyTree(KeyName)
            End If
        Catch excpt As Exception
            DeleteRecursive = False
        End Try
    End Function

    Public Function deleteValues(ByVal KeyName As String) As Boolean
        deleteValues = True
        Try
            Dim regkey As RegistryKey
            Dim valueNames As Object

            Dim valueCount As Object
            ' The key is opened writable. A missing key gives Nothing, so the next line throws;
            ' that is caught, logged and returns False.
            regkey = Registry.LocalMachine.OpenSubKey(KeyName, True)
            valueNames = regkey.GetValueNames
            valueCount = regkey.ValueCount
            ' Values are deleted from the last name to the first; with three values, indexes 2, 1
            ' and 0 go in turn. Subkeys are left untouched.
            While valueCount > 0
                valueCount = valueCount - 1
                ' The key's unnamed (default) value has the name "", which DeleteValue takes too;
                ' the key itself stays.
                regkey.DeleteValue(valueNames(valueCount))
            End While
            regkey.Close()

        Catch excpt As Exception
            deleteValues = False
            Main.TextFileLogging(Now & " - deleteValues(" & KeyName & ")" & vbNewLine & excpt.Message)

        End Try

    End Function
    ''' <summary>
    ''' Unlike the other functions, KeyName goes to the late-bound Wscript.Shell RegDelete, so it
    ''' carries its own root, and a trailing backslash names a key instead of a value.
    ''' </summary>
    Public Function deleteValue(ByVal KeyName As String) As Boolean
        deleteValue = True
        Try
            Dim Shell As Object = CreateObject("Wscript.Shell")
            Shell.RegDelete(KeyName)
        Catch excpt As Exception
            deleteValue = False
            Main.TextFileLogging(Now & " - deleteValues(" & KeyName & ")" & vbNewLine & excpt.Message)

        End Try

    End Function
    Public Function ExistValue(ByVal KeyName As String, ByVal KeyValue As String) As Boolean
        ExistValue = True
        Try
            Dim regKeyValue As RegistryKey
            regKeyValue = Registry.LocalMachine.OpenSubKey(KeyName, False)
            ' A missing key makes regKeyValue Nothing and this call throw, so the catch turns that
            ' into False as well.
            If regKeyValue.GetValue(KeyValue) Is Nothing Then
                ExistValue = False
            End If
            regKeyValue.Close()
        Catch excpt As Exception
            ExistValue = False
        End Try
    End Function
    Public Function ExistKey(ByVal KeyName As String) As Boolean
        ExistKey = True
        Try
            Dim regkey As RegistryKey
            regkey = Registry.LocalMachine.OpenSubKey(KeyName, False)
            ' OpenSubKey gives Nothing for a missing key; errors such as denied access land in the
            ' catch and also give False.
            If regkey Is Nothing Then
                ExistKey = False
            Else
                regkey.Close()
            End If
        Catch excpt As Exception
            ExistKey = False
        End Try
    End Function

    Public Function WriteStringValue(ByVal KeyName As String, ByVal KeyValue As String) As Boolean
        WriteStringValue = True
        Try
            Dim Shell As Object = CreateObject("Wscript.Shell")
            ' The full path with root goes to RegWrite, which stores the value as a string.
            Shell.RegWrite(KeyName, KeyValue, "REG_SZ")
        Catch excpt As Exception
            WriteStringValue = False
            Debug.Write(excpt.ToString)
            Main.TextFileLogging(Now & " - deleteValues(" & KeyName & ")" & vbNewLine & excpt.Message)

        End Try
    End Function
    Public Function ReadValue(ByVal KeyName As String, ByVal KeyValue As String) As String
        ' "#False#" is the sentinel for a missing key, missing value or any error, so a stored
        ' value equal to it can't be told apart.
        ReadValue = "#False#"
        Try
            Dim regKeyValue As RegistryKey
            regKeyValue = Registry.LocalMachine.OpenSubKey(KeyName, False)
            If regKeyValue.GetValue(KeyValue) Is Nothing Then
                ReadValue = "#False#"
            Else
                ' The value is converted to String on return; a DWORD of 5 becomes "5", while an
                ' array value fails to convert and falls to the catch.
                ReadValue = regKeyValue.GetValue(KeyValue)
            End If
            regKeyValue.Close()
        Catch excpt As Exception
            ReadValue = "#False#"
        End Try
    End Function

    Public Function CountValues(ByVal KeyName As String) As Integer
        CountValues = 0
        Try
            Dim regkey As RegistryKey
            regkey = Registry.LocalMachine.OpenSubKey(KeyName, False)
            ' A missing key and a key with no values both give 0.
            CountValues = regkey.ValueCount
            regkey.Close()
        Catch excpt As Exception
            CountValues = 0
        End Try

    End Function

End Module
