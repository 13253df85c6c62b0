''' <summary>
''' Lists the stored calling cards, shows the picked one in text fields, and dials a number through
''' it. The field initializers lay out the eight caption and text box rows through AddField, then
''' the constructor adds the card list and the soft-key menu and fills the list. Picking a card
''' copies its row from mAppData into the first seven fields, while New, Save, Delete and Clear All
''' change mAppData and rebind the list with LoadCards. Call turns the fields into one dial string
''' for PhoneMakeCall, and Main checks the licence before the form is built.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' One store shared by every handler; the keys held by the list are passed back to it.
    ''' </summary>
    Dim mAppData As New ApplicationData
    Dim lstCards As New ListBox
    ''' <summary>
    ''' AddField runs as each field is built, so rows 0 to 7 stack downward and the text boxes join
    ''' Controls in this order, which the tests use to find them by position.
    ''' </summary>
    Dim txtName As TextBox = AddField("Name", 0)
    Dim txtAccessNo As TextBox = AddField("Access no.", 1)
    Dim txtPin As TextBox = AddField("PIN", 2)
    Dim txtPause1 As TextBox = AddField("Pause 1", 3)
    Dim txtPause2 As TextBox = AddField("Pause 2", 4)
    Dim txtPrefix As TextBox = AddField("Prefix", 5)
    Dim txtDialSeq As TextBox = AddField("Dial seq.", 6)
    ''' <summary>
    ''' Not a card column: ReadCard skips it and picking a card leaves it alone, so a typed number
    ''' stays for the next call.
    ''' </summary>
    Dim txtNumber As TextBox = AddField("Number", 7)

    Public Sub New()
        Dim mnuMenu As New MenuItem("Menu")

        '* phone screen with the card list on top
        Me.Text = AppName
        Me.ClientSize = New Drawing.Size(240, 268)
        lstCards.SetBounds(0, 0, 240, 60)
        lstCards.DisplayMember = "name"
        ' SelectedValue is the key column, the value that GetRow, Edit and Delete take.
        lstCards.ValueMember = "key"
        AddHandler lstCards.SelectedIndexChanged, AddressOf lstCards_SelectedIndexChanged
        Me.Controls.Add(lstCards)

        '* soft keys: Call on the left, Menu on the right
        Me.Menu = New MainMenu
        ' Call is MenuItems(0) and the submenu is MenuItems(1) with New first; the tests click by
        ' these positions.
        Me.Menu.MenuItems.Add("Call", AddressOf mnuCall_Click)
        Me.Menu.MenuItems.Add(mnuMenu)
        mnuMenu.MenuItems.Add("New", AddressOf mnuNew_Click)
        mnuMenu.MenuItems.Add("Save", AddressOf mnuSave_Click)
        mnuMenu.MenuItems.Add("Delete", AddressOf mnuDelete_Click)
        mnuMenu.MenuItems.Add("Clear All", AddressOf mnuClearAll_Click)
        mnuMenu.MenuItems.Add("Register", AddressOf mnuRegister_Click)
        mnuMenu.MenuItems.Add("Exit", AddressOf mnuExit_Click)
        LoadCards()
    End Sub

    Private Function AddField(ByVal sCaption As String, ByVal iRow As Integer) As TextBox
        Dim lblField As New Label
        Dim txtField As New TextBox

        '* one row a field: caption on the left, text box on the right
        lblField.Text = sCaption
        ' Rows are 22 pixels apart: row 7 puts the Number box at 62 + 154 = 216, ending at 236
        ' inside the 268-pixel client area.
        lblField.SetBounds(2, 64 + iRow * 22, 78, 20)
        txtField.SetBounds(80, 62 + iRow * 22, 158, 20)
        AddHandler txtField.GotFocus, AddressOf txtField_GotFocus
        Me.Controls.Add(lblField)
        Me.Controls.Add(txtField)
        Return txtField
    End Function

    <STAThread()>
    Public Shared Sub Main()
        ' ValidateKey answers "Valid", trial days left such as "30", or another word such as
        ' "Expired"; only the last asks for a key, and Main returns if RegisterKey refuses it.
        Dim sResult As String = ValidateKey()
        Dim frmMain As MainForm

        '* expired or not valid: ask for the key, and end without one
        If sResult <> "Valid" AndAlso Not IsNumeric(sResult) AndAlso Not RegisterKey(InputBox("Please enter your license key:", AppName)) Then Return

        '* trial: show the days left
        frmMain = New MainForm
        If IsNumeric(sResult) Then frmMain.Text = AppName & " - " & sResult & " days left"
        Application.Run(frmMain)
    End Sub

    Private Sub LoadCards()
        lstCards.DataSource = mAppData.GetAll.Tables("CallingCard")
    End Sub

    Private Sub lstCards_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim drCard As DataRow
        Dim iIndex As Integer
        ' The two arrays pair by index, column 0 with text box 0 and so on.
        Dim asColumns As String() = {"name", "accessnumber", "pin", "pause1", "pause2", "prefix", "dialsequence"}
        Dim atxtFields As TextBox() = {txtName, txtAccessNo, txtPin, txtPause1, txtPause2, txtPrefix, txtDialSeq}

        If lstCards.SelectedValue Is Nothing Then Return
        drCard = mAppData.GetRow(lstCards.SelectedValue)
        For iIndex = 0 To asColumns.Length - 1
            atxtFields(iIndex).Text = drCard(asColumns(iIndex)).ToString
        Next
    End Sub

    Private Sub txtField_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        If sender Is txtName Then SetTextMode() Else SetNumberMode()
    End Sub

    Private Function ReadCard() As PhoneCard
        Dim stCard As PhoneCard

        '* the card in the fields, pauses and dial sequence as digits
        stCard.CardName = txtName.Text
        stCard.AccessNumber = txtAccessNo.Text
        stCard.Pin = txtPin.Text
        ' Val reads leading digits and gives 0 for empty text, so a blank pause adds no commas.
        stCard.Pause1 = Val(txtPause1.Text)
        stCard.Pause2 = Val(txtPause2.Text)
        stCard.Prefix = txtPrefix.Text
        stCard.DialSequence = Val(txtDialSeq.Text)
        Return stCard
    End Function

    Private Sub mnuCall_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim stCard As PhoneCard = ReadCard()
        Dim stCallInfo As New PhoneMakeCallInfo
        Dim sDestAddress As String

        '* access number, pauses, then PIN before or after the number
        sDestAddress = stCard.AccessNumber & New String(","c, stCard.Pause1)
        ' With the Home card from the tests (0800111, pauses 2 and 1, PIN 1234, prefix 00,
        ' sequence 0) and number 441234 this gives 0800111,,1234,00441234; any sequence other than
        ' 0 moves the PIN after the number.
        If stCard.DialSequence = 0 Then
            sDestAddress &= stCard.Pin & New String(","c, stCard.Pause2) & stCard.Prefix & txtNumber.Text
        Else
            sDestAddress &= stCard.Prefix & txtNumber.Text & New String(","c, stCard.Pause2) & stCard.Pin
        End If

        stCallInfo.cbSize = Marshal.SizeOf(stCallInfo)
        stCallInfo.dwFlags = PMCF_DEFAULT
        ' The struct carries raw pointers, so both strings are copied to unmanaged memory and
        ' freed only after PhoneMakeCall returns.
        stCallInfo.pszDestAddress = Marshal.StringToHGlobalUni(sDestAddress)
        stCallInfo.pszAppName = Marshal.StringToHGlobalUni(AppName)
        PhoneMakeCall(stCallInfo)
        Marshal.FreeHGlobal(stCallInfo.pszDestAddress)
        Marshal.FreeHGlobal(stCallInfo.pszAppName)
    End Sub

    Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim stCard As PhoneCard = ReadCard()

        ' Adds a new record even when a card is selected; Save overwrites the selected one
        ' instead.
        mAppData.Add(stCard.CardName, stCard.AccessNumber, stCard.Pin, stCard.Pause1, stCard.Pause2, stCard.Prefix, stCard.DialSequence)
        LoadCards()
    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim stCard As PhoneCard = ReadCard()

        mAppData.Edit(lstCards.SelectedValue, stCard.CardName, stCard.AccessNumber, stCard.Pin, stCard.Pause1, stCard.Pause2, stCard.Prefix, stCard.DialSequence)
        LoadCards()
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ShowMessage("Delete this card?", True) = DialogResult.Yes Then
            mAppData.Delete(lstCards.SelectedValue)
            LoadCards()
        End If
    End Sub

    Private Sub mnuClearAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ShowMessage("Delete all cards?", True) = DialogResult.Yes Then
            mAppData.ClearAll()
            LoadCards()
        End If
    End Sub

    Private Sub mnuRegister_Click(ByVal sender As Object, ByVal e As EventArgs)
        RegisterKey(InputBox("Please enter your license key:", AppName))
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

End Class
