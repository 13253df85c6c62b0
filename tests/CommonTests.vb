Imports Xunit

Public Class ApplicationDataTests

    Dim mAppData As New ApplicationData

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with no data file and no
        ' registry settings.
        ResetState()
    End Sub

    <Fact>
    Public Sub AddedCardsComeBackUnderTheirKeys()
        Dim iKey As Integer = mAppData.Add("Home", "0800111", "1234", 2, 1, "00", 0)
        Dim iSecondKey As Integer = mAppData.Add("Work", "0800222", "9876", 1, 1, "", 1)

        Assert.NotEqual(iKey, iSecondKey)
        Assert.Equal(2, mAppData.GetAll.Tables("CallingCard").Rows.Count)
        Assert.Equal("0800111", mAppData.GetRow(iKey)("accessnumber"))
        Assert.Equal("Work", mAppData.GetRow(iSecondKey)("name"))

        '* a data file that can't be read is kept, not overwritten with the new card alone
        Dim sCutShort As String = IO.File.ReadAllText(DataFile).Substring(0, 20)
        ' Keeping only the first 20 characters leaves a file that can't be read back.
        IO.File.WriteAllText(DataFile, sCutShort)
        ' Add shows an Error box, which CloseBoxes closes and reports, and returns -1 for the key.
        Assert.Equal("Error;", CloseBoxes(Sub() iKey = mAppData.Add("Away", "0800333", "", 0, 0, "", 0)))
        Assert.Equal(-1, iKey)
        Assert.Equal(sCutShort, IO.File.ReadAllText(DataFile))
    End Sub

    <Fact>
    Public Sub EditDeleteAndClearAllChangeTheCards()
        Dim iKey As Integer = mAppData.Add("Home", "0800111", "1234", 2, 1, "00", 0)

        ' Edit replaces every column of the row and reports success with True.
        Assert.True(mAppData.Edit(iKey, "Away", "0800333", "1234", 3, 1, "00", 1))
        Assert.Equal("Away", mAppData.GetRow(iKey)("name"))
        Assert.Equal(3, mAppData.GetRow(iKey)("pause1"))
        Assert.True(mAppData.Delete(iKey))
        ' A deleted key finds no row, so GetRow gives Nothing.
        Assert.Null(mAppData.GetRow(iKey))

        mAppData.Add("Work", "0800222", "9876", 1, 1, "", 1)
        Assert.True(mAppData.ClearAll())
        Assert.Equal(0, mAppData.GetAll.Tables("CallingCard").Rows.Count)
    End Sub

End Class

Public Class LicenceTests

    Public Sub New()
        ResetState()
    End Sub

    <Fact>
    Public Sub TrialStartsAtFirstRunAndExpires()
        Assert.Equal("30", ValidateKey())
        ' A second call still gives 30: the first call records the trial start and later calls
        ' count from it.
        Assert.Equal("30", ValidateKey())
        ExpireTrial()
        Assert.Equal("Expired", ValidateKey())
    End Sub

    <Fact>
    Public Sub RegisterKeyRefusesEmptyAndWrongKeys()
        Dim bResult As Boolean = True

        ' A blank key and a made-up one are both refused with an Invalid key box.
        Assert.Equal("Invalid key;", CloseBoxes(Sub() bResult = RegisterKey(" ")))
        Assert.False(bResult)
        Assert.Equal("Invalid key;", CloseBoxes(Sub() bResult = RegisterKey("WRONG-KEY")))
        Assert.False(bResult)
    End Sub

End Class

Public Class DeviceTests

    <Fact>
    Public Sub InputModesGoThrough()
        Assert.NotEqual(-1, SetTextMode())
        Assert.NotEqual(-1, SetNumberMode())
    End Sub

    <Fact>
    Public Sub ExecuteAppStartsTheProgram()
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)
        Dim sScript As String = IO.Path.Combine(sFolder, "run.sh")
        Dim sMarker As String = IO.Path.Combine(sFolder, "ran")

        IO.Directory.CreateDirectory(sFolder)
        IO.File.WriteAllText(sScript, "#!/bin/sh" & vbLf & "touch '" & sMarker & "'" & vbLf)
        ' The script gets run rights first so it can be started directly.
        Process.Start("chmod", "+x " & sScript).WaitForExit()
        ExecuteApp(sScript)
        ' ExecuteApp doesn't wait for the program, so the test polls for the marker up to 50 times
        ' at 100 ms, five seconds in all.
        For iTry As Integer = 1 To 50
            If IO.File.Exists(sMarker) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(IO.File.Exists(sMarker))
    End Sub

End Class
