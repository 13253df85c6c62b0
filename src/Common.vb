Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Provides shared helpers for a Windows CE app: assembly-derived settings, keyboard input-mode
''' switching, a reversible string encoding, a registry-backed trial and licence check, launching
''' files through ShellExecuteEx, and native declarations for placing phone calls. Licensing works
''' in order: ValidateKey reads the encoded "Options" value under RegSettingsPath, storing an
''' encoded start date on first run, and RegisterKey overwrites that value with an accepted key.
''' Both rely on Decrypt reversing Encrypt, so the two encoders must change together.
''' </summary>
Module Common

#Region "Variable & Type Declaration"

    Public AppName As String = Reflection.Assembly.GetExecutingAssembly.GetName.Name
    Public AppMajorVer As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major
    Public AppMinorVer As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor
    ''' <summary>
    ''' CodeBase is the assembly's location, so this is the directory the running executable was
    ''' loaded from.
    ''' </summary>
    Public AppPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
    Public SupportEmail As String = "support@shareware.example"
    ''' <summary>
    ''' The key path embeds AppName, so renaming the assembly points ValidateKey at a fresh key and
    ''' restarts the trial.
    ''' </summary>
    Public RegSettingsPath As String = "Software\WeltaDor\" & AppName & "\Settings"
    ''' <summary>
    ''' A stored or entered value counts as a licence only when Decrypt of it equals this exact
    ''' text.
    ''' </summary>
    Public Const CLicenseKey As String = "card"
    ''' <summary>
    ''' Trial length in days; ValidateKey also treats any result above this as expired.
    ''' </summary>
    Public Const CTrialPeriod As Integer = 30

    Public PMCF_DEFAULT As Integer = 1
    Public PMCF_PROMPTBEFORECALLING As Integer = 2
    ''' <summary>
    ''' Input-mode message and modes sent to the focused control by SetTextMode and SetNumberMode.
    ''' </summary>
    Const EM_SETINPUTMODE As Integer = &HDE
    Const EIM_NUMBERS As Integer = &H2
    Const EIM_TEXT As Integer = &H3
    Public MCF_PROMPTBEFORECALLING As Integer = &H2

    Public Const SEE_MASK_INVOKEIDLIST As Integer = &HC
    Public Const SEE_MASK_FLAG_NO_UI As Integer = &H400

    Private Declare Function SendMessage Lib "coredll.dll" _
          Alias "SendMessage" _
          (ByVal hWnd As Integer, _
        ByVal wMsg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As Integer) As Integer

    Private Declare Function GetFocus Lib "coredll.dll" _
  Alias "GetFocus" () As Integer

#End Region

#Region "Public Function"

    ''' <summary>
    ''' Switches whichever control currently has focus, so call it after that control receives
    ''' focus; returns the SendMessage result, or -1 after showing a message if the native call
    ''' throws.
    ''' </summary>
    Public Function SetTextMode() As Integer
        Try
            Return SendMessage(GetFocus(), EM_SETINPUTMODE, 0, EIM_TEXT)
        Catch ex As Exception
            MessageBox.Show("Could not set text mode!")
            Return -1
        End Try

    End Function
    Public Function SetNumberMode() As Integer
        Try
            Return SendMessage(GetFocus(), EM_SETINPUTMODE, 0, EIM_NUMBERS)
        Catch ex As Exception
            MessageBox.Show("Could not set number mode!")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Each character becomes three hex digits: a random digit r (0-9) is added to the character
    ''' code, padded to three digits, and r is appended as a fourth decimal digit. Example: "A" (65)
    ''' with r=3 gives "068"&amp;"3" = 683, hex "2AB". Output differs on every call for the same
    ''' input.
    ''' </summary>
    Public Function Encrypt(ByVal sGivenStr As String) As String
        Dim lIndex As Integer, r As Integer
        Dim sOutStr As String
        Dim sTmpStr As String = ""

        Try
            ' An empty input skips the loop and returns "".
            For lIndex = 1 To Len(sGivenStr)
                r = Int(Rnd() * 10)
                sOutStr = Format$(Asc(Mid(sGivenStr, lIndex, 1)) + r, "000") & r
                sTmpStr = sTmpStr & Hex(CInt(sOutStr))
            Next
        Catch ex As Exception
        End Try
        Encrypt = sTmpStr
    End Function
    ''' <summary>
    ''' Reverses Encrypt by reading three hex digits at a time, so it only pairs up when every
    ''' encoded character produced exactly three digits, that is when 10*(code+r)+r lies between 256
    ''' and 4095. Any conversion error stops decoding and returns whatever was decoded so far.
    ''' </summary>
    Public Function Decrypt(ByVal sGivenStr As String) As String
        Dim lIndex As Integer, lStep As Integer
        Dim shex, shex2, r As Integer
        Dim sTmpStr As String = ""
        Dim sTmpHexStr As String = ""
        lStep = 3

        Try
            For lIndex = 1 To Len(sGivenStr) Step lStep
                sTmpHexStr = Mid$(sGivenStr, lIndex, lStep)
                If sTmpHexStr <> "" Then
                    shex = CType("&H" & sTmpHexStr, Integer)
                    ' For "2AB": 683 gives r=3 from the last digit, then 68-3 = 65, which is "A".
                    shex2 = CType(Microsoft.VisualBasic.Right(shex.ToString, 1), Integer)
                    r = CType(Microsoft.VisualBasic.Left(shex.ToString, (Len(shex.ToString)) - 1), Integer) - shex2
                    ' Results above 255 are dropped rather than turned into characters.
                    If r <= 255 Then
                        sTmpStr = sTmpStr & Chr(r)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Decrypt = sTmpStr
    End Function

    ''' <summary>
    ''' Declared without a return type, so callers get an Object holding a Boolean.
    ''' </summary>
    Public Function RegisterKey(ByVal sKey As String)
        Dim hKey As Integer
        Dim ret As Boolean = False
        Dim vTmpValue As Object
        If sKey.Trim = "" Then
            MessageBox.Show("Please enter a valid key!", "Invalid key", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        Else
            ' Only keys whose decoded text equals CLicenseKey are written; anything else just
            ' shows the warning.
            If Decrypt(sKey) = CLicenseKey Then
                Try
                    hKey = RegistryOpenKey(RegSettingsPath)
                    vTmpValue = RegistrySetValue(hKey, "Options", sKey)
                    If CType(vTmpValue, Boolean) = True Then
                        MessageBox.Show("Congratulations! Registration is successful. Thank you for your support and enjoy this application! Please save this key, you will need it if you reinstall the application!", "Registered", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    End If

                Catch ex As Exception
                    MessageBox.Show("Sorry for the inconvenience! There is an error when registering the license key! Please report this to developer at " & SupportEmail & "!" & vbNewLine & ex.Message, "Error")
                Finally
                    vTmpValue = RegistryCloseKey(hKey)
                End Try
                ' Set whenever the key matched, whether or not the registry write raised an error.
                ret = True
            Else
                MessageBox.Show("Please enter a valid key!", "Invalid key", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the trial days left as text, "Valid" for a licence, "Expired", "NotValid" for an
    ''' unrecognised stored value, or "" if a registry error occurred.
    ''' </summary>
    Public Function ValidateKey() As String

        Dim hKey As Integer
        Dim ret As Boolean
        Dim sTmpValue As String = ""
        Dim res As String = ""
        sTmpValue = ""
        Try
            hKey = RegistryOpenKey(RegSettingsPath)
            sTmpValue = RegistryGetValue(hKey, "Options")
            If sTmpValue = "" Then
                ' First run: the current date is stored encoded, which starts the trial, and the
                ' full period is reported.
                ret = RegistrySetValue(hKey, "Options", Encrypt(FormatDateTime(Date.Now.Date, DateFormat.ShortDate)))
                Dim i As New Integer
                i = CTrialPeriod
                res = i.ToString
            Else
                Dim tmpResult As Object
                Dim lDaysLeft As Long
                tmpResult = Decrypt(sTmpValue)
                If tmpResult = CLicenseKey Then
                    res = "Valid"
                ElseIf IsDate(tmpResult) Then
                    ' Example: a trial started 10 days ago gives 30 - 10 = 20 days left.
                    lDaysLeft = CTrialPeriod - DateDiff(DateInterval.Day, CType(tmpResult, Date), Now.Date)
                    ' A stored date later than today makes the difference negative, so the days
                    ' left exceed the period and the result is "Expired".
                    If lDaysLeft <= 0 Or lDaysLeft > CTrialPeriod Then
                        res = "Expired"
                    Else
                        res = lDaysLeft.ToString
                    End If
                Else
                    res = "NotValid"
                End If

            End If

        Catch ex As Exception
            MessageBox.Show("Sorry for the inconvenience! There is an error when validating the license key! Please report this to developer at " & SupportEmail & "!" & vbNewLine & ex.Message, "Error")
        Finally
            ret = RegistryCloseKey(hKey)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Opens a file or program through the shell by passing its path as a native UTF-16 string.
    ''' </summary>
    Public Sub ExecuteApp(ByVal sAppPath As String)

        ' Two bytes per UTF-16 character plus two for the terminator; LMEM_ZEROINIT leaves those
        ' last two bytes zero because only bytes-2 are copied.
        Dim bytes As Integer = sAppPath.Length * 2 + 2
        ' Allocate Memory 
        Dim ptr As IntPtr = LocalAlloc(LMEM_ZEROINIT, bytes)
        Dim stExecInfo As New SHELLEXECUTEINFO
        Try
            ' Initialize unmanaged memory to hold the array. 
            Marshal.Copy(System.Text.Encoding.Unicode.GetBytes(sAppPath), 0, ptr, bytes - 2)
            ' 60 is fifteen 4-byte fields, matching this structure on 32-bit Windows CE.
            stExecInfo.cbSize = 60
            stExecInfo.dwHotKey = 0
            stExecInfo.fMask = 0
            stExecInfo.hIcon = IntPtr.Zero
            stExecInfo.hInstApp = IntPtr.Zero
            stExecInfo.hProcess = IntPtr.Zero
            stExecInfo.lpClass = IntPtr.Zero
            stExecInfo.lpDirectory = IntPtr.Zero
            stExecInfo.lpIDList = IntPtr.Zero
            stExecInfo.lpParameters = IntPtr.Zero
            stExecInfo.lpVerb = IntPtr.Zero
            stExecInfo.nShow = 0
            stExecInfo.lpFile = ptr
            ShellExecuteEx(stExecInfo)
            LocalFree(ptr)
        Catch exc As Exception
            MessageBox.Show(exc.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A Yes/No prompt uses the question icon and an OK prompt the warning icon, both captioned
    ''' with AppName.
    ''' </summary>
    Public Function ShowMessage(ByVal sMessage As String, ByVal bDisplayYesNo As Boolean) As DialogResult
        If bDisplayYesNo Then
            Return MessageBox.Show(sMessage, AppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        Else
            Return MessageBox.Show(sMessage, AppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Function

    ''' <summary>
    ''' Field order and sizes must match the native SHELLEXECUTEINFO, because ShellExecuteEx reads
    ''' it by layout.
    ''' </summary>
    Public Structure SHELLEXECUTEINFO
        Dim cbSize As UInt32
        Dim fMask As UInt32
        Dim hwnd As IntPtr
        Dim lpVerb As IntPtr
        Dim lpFile As IntPtr
        Dim lpParameters As IntPtr
        Dim lpDirectory As IntPtr
        Dim nShow As Integer
        Dim hInstApp As IntPtr
        Dim lpIDList As IntPtr
        Dim lpClass As IntPtr
        Dim hkeyClass As IntPtr
        Dim dwHotKey As UInt32
        Dim hIcon As IntPtr
        Dim hProcess As IntPtr
    End Structure

    Declare Function LocalAlloc Lib "coredll.dll" (ByVal flags As Integer, ByVal size As Integer) As IntPtr

    Declare Sub LocalFree Lib "coredll.dll" (ByVal ptr As IntPtr)
    Public Const LMEM_ZEROINIT As Integer = &H40

    ''' <summary>
    ''' String fields are native pointers, so callers must fill them with unmanaged memory the way
    ''' ExecuteApp does for lpFile.
    ''' </summary>
    Public Structure PhoneMakeCallInfo
        Dim cbSize As Integer   ' Size that this structure occupies
        Dim dwFlags As Integer   ' Flags used to process the call
        Dim pszDestAddress As IntPtr  ' Pointer to the destination address that is to be called
        Dim pszAppName As IntPtr   ' Pointer to the name of this application
        Dim pszCalledParty As IntPtr   ' Optional name of the person/business that is being called
        Dim pszComment As IntPtr   ' Optional comment
    End Structure

    <DllImport("phone.dll", EntryPoint:="PhoneMakeCall")> _
    Public Function PhoneMakeCall(ByRef ppmci As PhoneMakeCallInfo) As IntPtr
    End Function

    Declare Function ShellExecuteEx Lib "coredll.dll" (ByRef pExecInfo As SHELLEXECUTEINFO) As Integer

    Public Structure PhoneCard
        Dim CardName As String
        Dim AccessNumber As String
        Dim Pin As String
        Dim Pause1 As Integer
        Dim Pause2 As Integer
        Dim Prefix As String
        Dim DialSequence As Integer
    End Structure

#End Region

End Module
