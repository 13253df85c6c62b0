''' <summary>
''' Hands out integer handles for keys under HKEY_CURRENT_USER, holding each open RegistryKey in a
''' dictionary under its handle. Callers open a key, read or write string values by handle, then
''' close it to release it; handles count up from 1 and are not reused. A closed or unknown handle
''' makes Get and Set throw, while Close returns False.
''' </summary>
Module RegistryFunctions

    '* registry keys opened under HKEY_CURRENT_USER, kept by handle
    Dim mdicKeys As New Dictionary(Of Integer, Microsoft.Win32.RegistryKey)
    Dim miLastHandle As Integer = 0

    Public Function RegistryOpenKey(ByVal sPath As String) As Integer
        '* open the key, creating it when absent
        miLastHandle += 1
        mdicKeys(miLastHandle) = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sPath)
        Return miLastHandle
    End Function

    Public Function RegistryGetValue(ByVal hKey As Integer, ByVal sName As String) As String
        Return CStr(mdicKeys(hKey).GetValue(sName, ""))
    End Function

    Public Function RegistrySetValue(ByVal hKey As Integer, ByVal sName As String, ByVal sValue As String) As Boolean
        mdicKeys(hKey).SetValue(sName, sValue)
        Return True
    End Function

    Public Function RegistryCloseKey(ByVal hKey As Integer) As Boolean
        If Not mdicKeys.ContainsKey(hKey) Then Return False
        mdicKeys(hKey).Close()
        Return mdicKeys.Remove(hKey)
    End Function

End Module
