Module TestSupport

    '* the card data file beside the program
    Public ReadOnly DataFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ApplicationData).Assembly.Location), "Callingcard.xml")

    '* a new start: no Callingcard.xml and no Options value in the registry
    Public Sub ResetState()
        IO.File.Delete(DataFile)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(RegSettingsPath, False)
    End Sub

    '* a trial that started long ago, written with the code's own Encrypt
    Public Sub ExpireTrial()
        Dim hKey As Integer = RegistryOpenKey(RegSettingsPath)
        RegistrySetValue(hKey, "Options", Encrypt(FormatDateTime(#1/1/2000#, DateFormat.ShortDate)))
        RegistryCloseKey(hKey)
    End Sub

    '* runs the action, closing each window that it opens, the main one after useWindow; returns their captions
    Public Function CloseBoxes(ByVal action As Action, Optional ByVal useWindow As Action(Of Form) = Nothing) As String
        Dim sCaptions As String = ""
        Dim tmrClose As New Timer With {.Interval = 300}
        AddHandler tmrClose.Tick, Sub()
                                      For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToArray
                                          sCaptions &= frmOpen.Text & ";"
                                          If TypeOf frmOpen Is MainForm AndAlso useWindow IsNot Nothing Then useWindow(frmOpen)
                                          frmOpen.Close()
                                      Next
                                  End Sub
        tmrClose.Start()
        action()
        tmrClose.Dispose()
        Return sCaptions
    End Function

End Module
