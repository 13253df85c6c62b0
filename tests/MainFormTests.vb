Imports Xunit

Public Class MainFormTests

    Public Sub New()
        ResetState()
    End Sub

    <Fact>
    Public Sub CardsAddedInTheWindowAreDialledInTheirOrder()
        Dim sLog As String = IO.Path.GetTempFileName
        Dim asCards As String()() = {New String() {"Home", "0800111", "1234", "2", "1", "00", "0"},
                                     New String() {"Work", "0800222", "9876", "", "2", "9", "1"}}

        ' The dialled strings and the app name land in this file, one line per call, which the
        ' last assertion reads.
        Environment.SetEnvironmentVariable("PHONE_LOG", sLog)
        Assert.Equal("CallingCardUI - 30 days left;", CloseBoxes(AddressOf MainForm.Main,
            Sub(frmMain)
                Dim atxtFields As TextBox() = frmMain.Controls.OfType(Of TextBox).ToArray
                For iCard As Integer = 0 To 1
                    ' Seven card fields are filled, New is clicked, the new card is selected and
                    ' the number dialled through it.
                    For iField As Integer = 0 To 6
                        atxtFields(iField).Text = asCards(iCard)(iField)
                    Next
                    frmMain.Menu.MenuItems(1).MenuItems(0).PerformClick()
                    frmMain.Controls.OfType(Of ListBox).Single.SelectedIndex = iCard
                    atxtFields(7).Text = "441234"
                    frmMain.Menu.MenuItems(0).PerformClick()
                Next
            End Sub))

        ' Work has an empty first pause and sequence 1, so access number, prefix 9 and number run
        ' together before two commas and the PIN.
        Assert.Equal({"0800111,,1234,00441234 CallingCardUI", "08002229441234,,9876 CallingCardUI"}, IO.File.ReadAllLines(sLog))
    End Sub

    <Fact>
    Public Sub ExpiredTrialWithoutKeyEndsBeforeTheWindowOpens()
        ExpireTrial()
        ' The key box titled with the app name is closed empty, the refusal box follows, and Main
        ' ends with no window.
        Assert.Equal("CallingCardUI;Invalid key;", CloseBoxes(AddressOf MainForm.Main))
    End Sub

End Class
