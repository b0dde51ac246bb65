' Main window of a reader configuration tool. It finds a device on a serial or HID-bridged port,
' reads the device's register block into m_oDataSource for the property grid, and writes changed
' bytes back. A scan calls CheckDevice for each port and serial setting; CheckDevice sends "V" and
' "D" commands and then calls SetSkin, which picks a skin class from the application INI. Reads
' use DumpToReadEx, which accepts a dump only when two dumps match. Writes diff a fresh dump
' against the edited buffer, send one "C" command per changed byte, then may refresh the USB300
' info in flash. m_iBusy blocks closing and m_bIsCancel stops loops that pump messages.
Imports System.IO.Ports
Imports System.Threading
Imports System.Math


Public Class frmMain
    ''' <summary>
    ''' Plain serial object without events; frmMain_Load registers it with m_oGNet, and all later
    ''' port traffic goes through m_oGNet.
    ''' </summary>
    Private m_oMSComm As New clsMSComm
    ''' <summary>
    ''' HID-bridged port. Its OnPort events share the m_oGNet_OnPort handler, and its GHIDIO gives
    ''' direct access to the USB300 info block used by WriteRegisters.
    ''' </summary>
    Private WithEvents m_oGHIDComm As New clsGHIDComm
    Private WithEvents m_oGNet As New clsGNet
    Private WithEvents m_oDataSource As New clsDataSource
    ''' <summary>
    ''' Debounce countdown in timer ticks. Each value change resets it to 3, so a burst of changes
    ''' causes one grid refresh after three quiet ticks.
    ''' </summary>
    Private m_iDataSourceChangedCounter As Integer = 0
    Private m_oINIFile As clsINIFile
    ''' <summary>
    ''' Set by Cancel, Exit and port removal. It is polled between steps of the scan and dump loops,
    ''' which call Application.DoEvents so the click can get through.
    ''' </summary>
    Private m_bIsCancel As Boolean = False
    Private m_oSkin As clsSkinBase
    Private m_szCaption As String
    ''' <summary>
    ''' Name fragments that a "D" reply must contain for a scan to accept the device. They are
    ''' filled from AutoScan.DeviceNames at load.
    ''' </summary>
    Private m_szFindDeviceNames() As String

    ''' <summary>
    ''' Each Original* value is captured at load so that frmMain_Disposed writes back only the keys
    ''' whose Last* value changed.
    ''' </summary>
    Private m_szOriginalLastFileName As String
    Private m_szLastFileName As String
    Private m_szOriginalCOMPort As String
    Private m_szLastCOMPort As String
    Private m_szOriginalSettings As String
    Private m_szLastSettings As String
    ''' <summary>
    ''' Serial settings tried in order for each port. Element 0 is always the last good setting; a
    ''' successful scan overwrites it, and CheckDevice skips later duplicates of it.
    ''' </summary>
    Private m_szSettings() As String
    ''' <summary>
    ''' Count of running operations. Each long handler raises it on entry and lowers it on exit, and
    ''' any nonzero value makes FormClosing refuse.
    ''' </summary>
    Private m_iBusy As Integer
    ''' <summary>
    ''' Guard against re-entry. DumpToRead pumps messages while it waits, so a second dump or a
    ''' SetRegister call could otherwise start in the middle of one.
    ''' </summary>
    Private m_bIsDumpingToRead As Boolean
    Private m_bIsManufacturer As Boolean

    ''' <summary>
    ''' Number of valid entries in the converter list. The array has one slot per comma item, but
    ''' blank or unconvertible items are skipped, so only the first Count slots are meaningful.
    ''' </summary>
    Private m_iUSB300LanguageConverterListCount As Integer
    Private m_bUSB300LanguageConverterList() As Byte
    Private m_bUSB300LanguageConverterDefault As Byte

    ''' <summary>
    ''' Milliseconds left before the status text clears, counted down by TimerStatusClear.
    ''' </summary>
    Private m_iStatusClearCount As Integer
    
    Private Sub m_oDataSource_OnValueChanged(ByRef oSender As Object) _
    Handles m_oDataSource.OnValueChanged
        ' Restarting at 3 on every change delays the refresh until three ticks pass with no new
        ' change.
        m_iDataSourceChangedCounter = 3
        With TimerValueChanged
            If Not (.Enabled) Then .Enabled = True
        End With
    End Sub

    Private Sub TimerValueChanged_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerValueChanged.Tick
        ' Refresh happens only on the tick that takes the counter from 1 to 0. The timer then
        ' stops itself until the next change.
        If (m_iDataSourceChangedCounter > 0) Then
            m_iDataSourceChangedCounter -= 1
            If (m_iDataSourceChangedCounter = 0) Then
                PropertyGrid1.Refresh()
                With TimerValueChanged
                    If (.Enabled) Then .Enabled = False
                End With
            End If
        End If
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        m_bIsCancel = True
        ' The flag stops the form's own loops, while GNetCancel is passed to the comm object for
        ' whatever command is pending there.
        m_oGNet.GNetCancel()
    End Sub

    Private Sub ButtonExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonExit.Click
        m_bIsCancel = True
        ' Close, unlike Dispose, goes through FormClosing, which refuses while m_iBusy is set.
        Me.Close()
    End Sub

    Private Sub frmMain_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        PropertyGrid1.Refresh()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
    Handles Me.FormClosing
        ' m_iBusy is an Integer tested as a Boolean, so any nonzero count blocks closing,
        ' including a count above 1 from nested handlers.
        If (m_iBusy) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With m_oGNet
            ' Both comm objects are registered before the port enumeration below, so the combo
            ' lists ports from each of them.
            .AddMSComm(m_oGHIDComm)
            .AddMSComm(m_oMSComm)

            Dim szArguments() As String
            Dim i As Integer
            
            szArguments = Environment.GetCommandLineArgs()
            ' Element 0 is the executable path, so the scan starts at 1. "/Manufacturer" found
            ' anywhere in an argument, ignoring case, selects the manufacturer variant of SKIN2C
            ' in SetSkin.
            For i = 1 To UBound(szArguments)
                If (InStr(szArguments(i), "/Manufacturer", CompareMethod.Text) > 0) Then
                    m_bIsManufacturer = True
                End If
            Next

            With My.Application.Info
                ' Settings live in an INI beside the executable, named after the assembly.
                m_oINIFile = New clsINIFile(.DirectoryPath & "\" & .AssemblyName & ".ini")
                With .Version
                    m_szCaption = Me.Text & " V" & .Major & "." & .Minor & "R" & .Revision
                    Me.Text = m_szCaption
                End With

                Dim szOption As String
                m_oINIFile.GetKeyValue("LastFileName", m_szLastFileName, .DirectoryPath & "\" & .Title & ".ini", "General")
                m_szOriginalLastFileName = m_szLastFileName
                m_oINIFile.GetKeyValue("LastCOMPort", m_szLastCOMPort, "Auto", "General")
                m_szOriginalCOMPort = m_szLastCOMPort
                m_oINIFile.GetKeyValue("LastSettings", m_szLastSettings, "9600,N,8,1", "General")
                m_szOriginalSettings = m_szLastSettings

                ' The last setting goes first in the list. For example, last "19200,N,8,1" gives
                ' 19200, 9600, 19200, 14400, 4800, 2400; CheckDevice skips the second 19200
                ' because it equals element 0.
                m_oINIFile.GetKeyValue("AutoScan.Settings", szOption, "9600,N,8,1;19200,N,8,1;14400,N,8,1;4800,N,8,1;2400,N,8,1", "General")
                If (Not (szOption Is Nothing)) Then
                    m_szSettings = Split(m_szLastSettings & ";" & szOption, ";")
                Else
                    m_szSettings = Split(m_szLastSettings & ";9600,N,8,1", ";")
                End If

                m_oINIFile.GetKeyValue("AutoScan.DeviceNames", szOption, "FL20;PCR330", "General")
                ' A missing key falls back to the same two names as the default argument.
                If (szOption Is Nothing) Then szOption = "FL20;PCR330"
                ' Separators are tried in the order "|", ";", ",". InStr returns a position, and
                ' any nonzero position counts as found. "FL20;PCR330" becomes two names, and a
                ' value with no separator becomes a single name.
                If (InStr(szOption, "|")) Then
                    m_szFindDeviceNames = Split(szOption, "|")
                ElseIf (InStr(szOption, ";")) Then
                    m_szFindDeviceNames = Split(szOption, ";")
                Else
                    m_szFindDeviceNames = Split(szOption, ",")
                End If
            End With

            Dim iIndex As Integer
            Dim iNewIndex As Integer

            Dim iCount As Integer
            Dim szCommPort As String
            Dim szDescription As String

            ' iNewIndex holds the first enumerated port whose name contains the last port text.
            ' With last port COM1, both COM1 and COM10 match, and the one enumerated first is
            ' selected.
            iNewIndex = -1
            With cboPorts
                .Items.Clear()
                iIndex = .Items.Add("Auto")
                iCount = m_oGNet.NumberOfCommPorts
                For i = 0 To iCount - 1
                    szCommPort = m_oGNet.EnumCommPort(i)
                    szDescription = m_oGNet.EnumCommPortEx(szCommPort)
                    If (iNewIndex = -1) AndAlso (InStr(szCommPort, m_szLastCOMPort, CompareMethod.Text) > 0) Then
                        iNewIndex = .Items.Add(szCommPort & " - " & szDescription)
                    Else
                        .Items.Add(szCommPort & " - " & szDescription)
                    End If
                Next i

                ' When no port matched, the "Auto" entry added first is selected.
                If (.SelectedIndex = -1) Then
                    If (iNewIndex = -1) Then
                        .SelectedIndex = iIndex
                    Else
                        .SelectedIndex = iNewIndex
                    End If
                End If
            End With

            StatusLabel.Text = Nothing
            ' Only Scan stays usable until a device is found. clsSkin1 is the starting skin, and
            ' SetSkin may replace it later.
            ButtonsEnable(False)
            m_oSkin = New clsSkin1(m_oDataSource)
        End With
    End Sub

    Private Sub frmMain_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        With My.Application.Info
            ' Only values that changed during the session are written back to the application INI.
            If (m_szOriginalLastFileName <> m_szLastFileName) Then
                m_oINIFile.SetKeyValue("LastFileName", m_szLastFileName, "General", 0)
            End If
            If (m_szOriginalCOMPort <> m_szLastCOMPort) Then
                m_oINIFile.SetKeyValue("LastCOMPort", m_szLastCOMPort, "General", 0)
            End If
            If (m_szOriginalSettings <> m_szLastSettings) Then
                m_oINIFile.SetKeyValue("LastSettings", m_szLastSettings, "General", 0)
            End If
        End With
    End Sub

    Private Sub TimerStatusClear_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerStatusClear.Tick
        ' Each tick subtracts the timer interval. With 1500 remaining and a 500 ms interval, the
        ' ticks leave 1000 and then 500, and the third tick clears the text.
        If (m_iStatusClearCount > TimerStatusClear.Interval) Then
            m_iStatusClearCount -= TimerStatusClear.Interval
        Else
            TimerStatusClear.Enabled = False
            StatusLabel.Text = Nothing
            m_iStatusClearCount = 0
        End If
    End Sub

    Private Sub ShowStatus(ByRef szStatus As String, ByVal tColor As Color, Optional ByVal iClearMsgTime As Integer = 0)
        With StatusLabel
            .Text = szStatus
            .ForeColor = tColor
        End With

        ' Any positive iClearMsgTime starts the same 1500 ms countdown. Zero leaves the message up
        ' and stops any clear that is pending.
        If (iClearMsgTime > 0) Then
            m_iStatusClearCount = 1500
            With TimerStatusClear
                If (.Enabled = False) Then .Enabled = True
            End With
        Else
            With TimerStatusClear
                If (.Enabled) Then .Enabled = False
            End With
        End If
    End Sub

    Private Sub ShowStatus(ByRef szStatus As String, Optional ByVal iClearMsgTime As Integer = 0)
        ShowStatus(szStatus, Color.Black, iClearMsgTime)
    End Sub

    Private Sub m_oGNet_OnPort(ByVal iAction As clsIMSComm.CommPortEventConstants, ByRef CommPort As String) _
            Handles m_oGNet.OnPort, m_oGHIDComm.OnPort
        ' Items are matched by prefix: InStr = 1 means the item text starts with the port name.
        Select Case iAction
            Case clsIMSComm.CommPortEventConstants.comEvPlugin
                Dim bFound As Boolean = False
                Dim i As Integer

                With cboPorts
                    For i = 0 To .Items.Count - 1
                        If InStr(.Items(i), CommPort, CompareMethod.Text) = 1 Then
                            bFound = True
                            Exit For
                        End If
                    Next i

                    ' A port already in the list is not added again. An arrival is shown only
                    ' while m_oGNet reports at least one port.
                    If Not (bFound) Then
                        If (m_oGNet.NumberOfCommPorts > 0) Then
                            .Items.Add(CommPort & " - " & m_oGNet.EnumCommPortEx(CommPort))
                            ShowStatus(CommPort & "(" & m_oGNet.EnumCommPortEx(CommPort) & ") is plug-in", Color.Blue, 2000)
                        End If
                    End If
                End With
            Case clsIMSComm.CommPortEventConstants.comEvRemove, clsIMSComm.CommPortEventConstants.comEvRemoveClosed
                Dim szMsg As String
                Dim i As Integer

                szMsg = CommPort
                With cboPorts
                    For i = 0 To .Items.Count - 1
                        If InStr(.Items(i), CommPort, CompareMethod.Text) = 1 Then
                            ' Builds the message from the list text. For example, "COM3 - USB
                            ' Serial" becomes "COM3(USB Serial)".
                            szMsg = Replace(.Items(i), " - ", "(") & ")"
                            .Items.Remove(.Items(i))
                            Exit For
                        End If
                    Next i

                    ' Removing the selected item leaves no selection, so "Auto" is selected again.
                    If (.SelectedIndex = -1) Then
                        For i = 0 To .Items.Count - 1
                            If InStr(.Items(i), "Auto", CompareMethod.Text) = 1 Then
                                .SelectedIndex = i
                                Exit For
                            End If
                        Next i
                    End If
                End With

                ' comEvRemove only reports the loss. comEvRemoveClosed also cancels any running
                ' loop, disables the device buttons and clears the grid, because the connection is
                ' gone.
                If (iAction = clsIMSComm.CommPortEventConstants.comEvRemove) Then
                    ShowStatus(szMsg & " is remove", Color.Red, 2000)
                Else
                    m_bIsCancel = True
                    ButtonsEnable(False)
                    PropertyGrid1.SelectedObject = Nothing
                    ShowStatus(szMsg & " is closed && remove", Color.Red, 2000)
                End If
        End Select
    End Sub

    Private Sub ButtonSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSave.Click
        Dim oFileDlg As New SaveFileDialog()
        ' oINIFile stays Nothing when the dialog is cancelled. In that case both flags stay False
        ' and no status is shown.
        Dim oINIFile As clsINIFile = Nothing
        Dim bOK As Boolean = False
        Dim bSelected As Boolean = False

        With oFileDlg
            .FileName = m_szLastFileName
            .Filter = "Info File (*.ini)|*.ini;*.inf;*.cfg"
            If (.ShowDialog = Windows.Forms.DialogResult.OK) Then
                bSelected = True
                ' The chosen path is remembered even if the write fails, and frmMain_Disposed
                ' saves it.
                m_szLastFileName = .FileName
                oINIFile = New clsINIFile(.FileName)
            End If
        End With

        If (Not (oINIFile Is Nothing)) Then
            With m_oDataSource
                oINIFile.SetKeyValue("Module", .FirmwareIdentity, "RFIDRegisters", 0)
                ' Writes the firmware identity, and the register buffer as hex, to the
                ' RFIDRegisters section. 512 / 16 is floating division in VB and passes 32.
                oINIFile.SetKeyValue("Registers", .RegisterBufferHex, "RFIDRegisters", 512 / 16)
                bOK = True
            End With
        End If

        If (bOK) Then
            ShowStatus("Save File OK", Color.Blue, 2000)
        ElseIf (bSelected) Then
            ShowStatus("Save File Fail", Color.Blue, 2000)
        End If
    End Sub

    Private Sub ButtonOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOpen.Click
        Dim oFileDlg As New OpenFileDialog()
        Dim oINIFile As clsINIFile = Nothing
        Dim szValue As String = Nothing
        Dim bOK As Boolean = False
        Dim bSelected As Boolean = False

        With oFileDlg
            .FileName = m_szLastFileName
            .Filter = "Info File (*.ini)|*.ini;*.inf;*.cfg"
            .ShowReadOnly = False
            .Multiselect = False
            If (.ShowDialog = Windows.Forms.DialogResult.OK) Then
                bSelected = True
                m_szLastFileName = .FileName
                oINIFile = New clsINIFile(.FileName)
            End If
        End With

        If (Not (oINIFile Is Nothing)) Then
            With m_oDataSource
                ' Only the Registers key is read; the Module identity in the file is not compared
                ' with the connected device. A Nothing default makes a missing key return False,
                ' which shows "Open File Fail".
                If (oINIFile.GetKeyValue("Registers", szValue, Nothing, "RFIDRegisters")) Then
                    .RegisterBufferHex = szValue
                    PropertyGrid1.Refresh()
                    bOK = True
                End If
            End With
        End If

        If (bOK) Then
            ShowStatus("Open File OK", Color.Blue, 2000)
        ElseIf (bSelected) Then
            ShowStatus("Open File Fail", Color.Blue, 2000)
        End If
    End Sub

    Private Sub ButtonsEnable(ByVal bEnable As Boolean)
        ' ButtonScan is left out because the handlers enable and disable it separately around
        ' their work.
        ButtonOpen.Enabled = bEnable
        ButtonSave.Enabled = bEnable
        ButtonRead.Enabled = bEnable
        ButtonWrite.Enabled = bEnable
        ButtonDefault.Enabled = bEnable
        ButtonTest.Enabled = bEnable
    End Sub

    Private Function StringToVersion(ByVal szValue As String) As Double
        ' Parses "V<major>.<minor>R<rev>" into major + minor/1000 + rev/1000000, and returns -1 if
        ' the pattern is not met. For example, "V1.23R4" gives 1 + 0.023 + 0.000004 = 1.023004.
        Dim dblValue As Double = -1
        Dim iIndex As Integer
        Dim iPosition As Integer
        Dim ex As Exception
        Try
            ' InStr returns 0 when there is no "V", so parsing then starts at character 1. This
            ' means "1.2R3" is also accepted.
            iIndex = InStr(szValue, "V", CompareMethod.Text) + 1
            iPosition = InStr(iIndex, szValue, ".")
            ' At least one character must come before the dot. If there is no dot at all, the
            ' result stays -1.
            If (iPosition > iIndex) Then
                dblValue = Val(Mid(szValue, iIndex, iPosition - iIndex))
                iIndex = iPosition + 1
                iPosition = InStr(iIndex, szValue, "R")
                ' A dot with no following "R" turns the partly built value back into -1.
                If (iPosition > iIndex) Then
                    dblValue += Val(Mid(szValue, iIndex, iPosition - iIndex)) / 1000
                    dblValue += Val(Mid(szValue, iPosition + 1)) / 1000000
                Else
                    dblValue = -1
                End If
            End If
        Catch ex
            dblValue = -1
        End Try

        StringToVersion = dblValue
    End Function

    ''' <summary>
    ''' Finds the skin name from the INI. It looks first in a section named after the firmware
    ''' identity, then in one named after the matched device name. The section may also list
    ''' versioned overrides: DeviceSkinCount N, then DeviceVersion1..N and DeviceSkin1..N.
    ''' </summary>
    Private Sub SetSkin(ByVal szDeviceName As String, ByVal szROMNumber As String, ByVal szDeviceVersion As String)
        Dim szValue As String = Nothing
        Dim szVersion As String
        Dim dblTargetVersion As Double
        Dim dblFindVersion As Double
        Dim dblVersion As Double
        Dim iCount As Integer
        Dim iNewCount As Integer
        Dim iIndex As Integer
        Dim ex As Exception

        Dim bFind As Boolean = m_oINIFile.GetKeyValue("DeviceSkin", szValue, "Skin1", szROMNumber)
        If (bFind) Then
            ' From here on the ROM-number section is used for the count, the versions and the
            ' USB300 converter list.
            szDeviceName = szROMNumber
        Else
            bFind = m_oINIFile.GetKeyValue("DeviceSkin", szValue, "Skin1", szDeviceName)
        End If
        If (bFind) Then

            dblTargetVersion = StringToVersion(szDeviceVersion)
            If (dblTargetVersion <> -1) Then
                szVersion = Nothing
                If (m_oINIFile.GetKeyValue("DeviceSkinCount", szVersion, "0", szDeviceName)) Then
                    iNewCount = 0
                    ' A non-numeric count leaves iNewCount at 0, so no versioned override is
                    ' looked at and the section's DeviceSkin value is used.
                    If (IsNumeric(szVersion)) Then
                        Try
                            iNewCount = CInt(Val(szVersion))
                        Catch ex
                        End Try
                    End If

                    dblFindVersion = -1
                    For iIndex = 1 To iNewCount
                        If (m_oINIFile.GetKeyValue("DeviceVersion" & iIndex, szVersion, "-1", szDeviceName)) Then
                            dblVersion = StringToVersion(szVersion)
                            If (dblVersion <> -1) Then
                                ' Picks the highest listed version that is not above the device's
                                ' version; on a tie, the later entry wins because of >=. For
                                ' example, a device at V1.5R0 (1.005) with entries V1.0R0, V1.3R0
                                ' and V1.10R0 gets the skin listed for V1.3R0.
                                If (dblVersion >= dblFindVersion) AndAlso (dblTargetVersion >= dblVersion) AndAlso
                                   (m_oINIFile.GetKeyValue("DeviceSkin" & iIndex, szVersion, szValue, szDeviceName)) Then
                                    szValue = szVersion
                                    dblFindVersion = dblVersion
                                End If
                            End If
                        End If
                    Next iIndex

                End If
            End If

            ' The match ignores case, and unknown names fall back to clsSkin1. A new skin object
            ' is created only when the type changes, so rescanning the same kind of device keeps
            ' the existing instance.
            szValue = UCase(szValue)
            Select Case szValue
                Case "SKIN3"
                    If Not (TypeOf (m_oSkin) Is clsSkin3) Then
                        m_oSkin = New clsSkin3(m_oDataSource)
                    End If
                Case "SKIN2A"
                    If Not (TypeOf (m_oSkin) Is clsSkin2A) Then
                        m_oSkin = New clsSkin2A(m_oDataSource)
                    End If
                Case "SKIN2B"
                    If Not (TypeOf (m_oSkin) Is clsSkin2B) Then
                        m_oSkin = New clsSkin2B(m_oDataSource)
                    End If
                Case "SKIN2C"
                    ' The /Manufacturer switch read at load decides between the two SKIN2C
                    ' classes.
                    If (m_bIsManufacturer) Then
                        If Not (TypeOf (m_oSkin) Is clsSkin2C_Manufacturer) Then
                            m_oSkin = New clsSkin2C_Manufacturer(m_oDataSource)
                        End If
                    Else
                        If Not (TypeOf (m_oSkin) Is clsSkin2C) Then
                            m_oSkin = New clsSkin2C(m_oDataSource)
                        End If
                    End If
                Case "SKIN2"
                    If Not (TypeOf (m_oSkin) Is clsSkin2) Then
                        m_oSkin = New clsSkin2(m_oDataSource)
                    End If
                Case "SKIN4C"
                    If Not (TypeOf (m_oSkin) Is clsSkin4C) Then
                        m_oSkin = New clsSkin4C(m_oDataSource)
                    End If
                Case "SKIN4B"
                    If Not (TypeOf (m_oSkin) Is clsSkin4B) Then
                        m_oSkin = New clsSkin4B(m_oDataSource)
                    End If
                Case "SKIN4"
                    If Not (TypeOf (m_oSkin) Is clsSkin4) Then
                        m_oSkin = New clsSkin4(m_oDataSource)
                    End If
                Case Else
                    If Not (TypeOf (m_oSkin) Is clsSkin1) Then
                        m_oSkin = New clsSkin1(m_oDataSource)
                    End If
            End Select

            ' The converter list is reloaded only when a skin section was found; otherwise the
            ' previous list remains.
            LoadUSB300ConverterList(szDeviceName)
        End If
    End Sub

    ''' <summary>
    ''' Fills the USB300 language converter list and its default byte. The device section is
    ''' searched first. For a name such as "FL20-ABC", the part before the first "-", here "FL20",
    ''' is searched next. The General section value, or "255,0,4,2,1,3", supplies the default.
    ''' </summary>
    Private Sub LoadUSB300ConverterList(ByVal szDevice As String)
        Dim iPosition As Integer
        Dim szDefaultOption As String = Nothing
        Dim szOption As String = Nothing
        Dim szValues() As String
        Dim iIndex As Integer

        m_oINIFile.GetKeyValue("USB300.Language.Convert", szDefaultOption, "255,0,4,2,1,3", "General")
        If (Not (m_oINIFile.GetKeyValue("USB300.Language.Convert", szOption, szDefaultOption, szDevice))) Then
            iPosition = InStr(szDevice, "-")
            If (iPosition > 0) Then
                m_oINIFile.GetKeyValue("USB300.Language.Convert", szOption, szDefaultOption, Strings.Left(szDevice, iPosition - 1))
            End If
        End If

        szValues = Split(szOption, ",")
        ReDim m_bUSB300LanguageConverterList(UBound(szValues))
        m_iUSB300LanguageConverterListCount = 0
        For iIndex = 0 To UBound(szValues)
            szValues(iIndex) = Trim(szValues(iIndex))
            If (Len(szValues(iIndex)) > 0) Then
                Try
                    ' The string is converted implicitly to Byte. Items that cannot convert, such
                    ' as "300" or "x", raise an exception and are skipped without advancing the
                    ' count. The default list gives six bytes: 255, 0, 4, 2, 1, 3.
                    m_bUSB300LanguageConverterList(m_iUSB300LanguageConverterListCount) = szValues(iIndex)
                    m_iUSB300LanguageConverterListCount += 1
                Catch ex As Exception

                End Try
            End If
        Next iIndex

        ' The default byte is looked up in the same order, device section first. A value that
        ' cannot convert to Byte becomes 255.
        m_oINIFile.GetKeyValue("USB300.Language.Convert.Default", szDefaultOption, "255", "General")
        m_oINIFile.GetKeyValue("USB300.Language.Convert.Default", szOption, szDefaultOption, szDevice)
        Try
            m_bUSB300LanguageConverterDefault = szOption
        Catch ex As Exception
            m_bUSB300LanguageConverterDefault = 255
        End Try
    End Sub

    ''' <summary>
    ''' Probes one port with each serial setting. Each open is tried up to six times, 50 ms apart. A
    ''' "V" reply must give an identity and a dotted version, and a "D" reply must contain an
    ''' accepted device name. On success the port is left open at the setting that worked. With a
    ''' range of 0 the method uses the whole progress bar; otherwise it advances from the current
    ''' value within that range.
    ''' </summary>
    Private Function CheckDevice(ByRef oGNet As clsGNet, ByRef szPort As String, Optional ByVal dblProgressRangeValue As Double = 0) As Boolean
        Dim bFind As Boolean
        Dim i As Integer
        Dim ii As Integer
        Dim iIndex As Integer
        Dim szRetValue As String
        Dim szDeviceName As String = "FL20"
        Dim iBaseProgress As Integer

        ' The starting value is kept so banded progress adds to it, and standalone mode can
        ' restore it at the end.
        iBaseProgress = ProgressBar.Value
        If (dblProgressRangeValue = 0) Then
            ProgressBar.Value = 0
        End If

        With oGNet
            For i = 0 To m_szSettings.Length - 1
                ' The port is closed before CommPort and Settings change, with a 50 ms pause
                ' before it is reopened.
                If (.PortOpen) Then
                    .PortOpen = False
                    Call Thread.Sleep(50)
                End If
                .CommPort = szPort
                ' Settings equal to element 0 are skipped after the first pass, so the last good
                ' setting is tried only once.
                If (i = 0) OrElse (m_szSettings(i) <> m_szSettings(0)) Then
                    .Settings = m_szSettings(i)
                    ShowStatus("Scanning " & szPort & " with " & .Settings)

                    If (dblProgressRangeValue = 0) Then
                        ' Each setting gets an equal slice of the bar. For example, with 6
                        ' settings, a maximum of 100 and i = 2, the bar shows 33, then 36.67 after
                        ' the open.
                        ProgressBar.Value = ProgressBar.Maximum * (i / m_szSettings.Length)
                    Else
                        ProgressBar.Value = iBaseProgress + (dblProgressRangeValue * (i / m_szSettings.Length))
                    End If

                    For ii = 1 To 6
                        .PortOpen = True
                        If (.PortOpen) Then Exit For
                        Call Thread.Sleep(50)
                    Next ii

                    If (.PortOpen) Then
                        If (dblProgressRangeValue = 0) Then
                            ProgressBar.Value = ProgressBar.Maximum * ((i + 0.2) / m_szSettings.Length)
                        Else
                            ProgressBar.Value = iBaseProgress + (dblProgressRangeValue * ((i + 0.2) / m_szSettings.Length))
                        End If
                        szRetValue = .SendGNetCMD("V", False, False)
                        ' Strips the "A" or "A," acknowledge prefix. For example,
                        ' "A,ID123,V1.02R3" gives identity "ID123" and version "V1.02R3". A
                        ' version must contain a dot to count.
                        If (Mid(szRetValue, 1, 1) = "A") Then
                            If (Mid(szRetValue, 2, 1) = ",") Then
                                szRetValue = Mid(szRetValue, 3)
                            Else
                                szRetValue = Mid(szRetValue, 2)
                            End If
                            iIndex = InStr(szRetValue, ",")
                            If (iIndex > 0) Then
                                m_oDataSource.FirmwareIdentity = Mid(szRetValue, 1, iIndex - 1)
                                m_oDataSource.FirmwareVersion = Mid(szRetValue, iIndex + 1)
                                If (InStr(m_oDataSource.FirmwareVersion, ".") <> 0) Then
                                    bFind = True
                                End If
                            End If
                        End If

                        If (bFind) Then
                            ' bFind is cleared here, so the version reply alone does not accept
                            ' the port. Only a matching device name below sets it again.
                            bFind = False
                            If (dblProgressRangeValue = 0) Then
                                ProgressBar.Value = ProgressBar.Maximum * ((i + 0.4) / m_szSettings.Length)
                            Else
                                ProgressBar.Value = iBaseProgress + (dblProgressRangeValue * ((i + 0.4) / m_szSettings.Length))
                            End If
                            ' Callers always pass m_oGNet, so this is the same port as oGNet.
                            szRetValue = m_oGNet.SendGNetCMD("D", False, False)
                            If (Mid(szRetValue, 1, 1) = "A") Then
                                If (Mid(szRetValue, 2, 1) = ",") Then
                                    szRetValue = Mid(szRetValue, 3)
                                Else
                                    szRetValue = Mid(szRetValue, 2)
                                End If
                                m_oDataSource.DeviceName = szRetValue

                                ' The hard-coded FL20/PCR330 check applies only when the list is
                                ' Nothing; in that case the full reply becomes the device name.
                                If (m_szFindDeviceNames Is Nothing) Then
                                    If InStr(szRetValue, "FL20") > 0 Then
                                        szDeviceName = szRetValue
                                        bFind = True
                                    ElseIf InStr(szRetValue, "PCR330") > 0 Then
                                        szDeviceName = szRetValue
                                        bFind = True
                                    End If
                                Else
                                    ' The first listed fragment found in the reply, ignoring case,
                                    ' becomes the device name given to SetSkin, not the full
                                    ' reply. For example, reply "PCR330-X" with list FL20;PCR330
                                    ' gives "PCR330".
                                    For iIndex = 0 To m_szFindDeviceNames.Length - 1
                                        If (InStr(szRetValue, m_szFindDeviceNames(iIndex), CompareMethod.Text) > 0) Then
                                            szDeviceName = m_szFindDeviceNames(iIndex)
                                            bFind = True
                                            Exit For
                                        End If
                                    Next iIndex
                                End If

                                If (bFind) Then
                                    SetSkin(szDeviceName, m_oDataSource.FirmwareIdentity, m_oDataSource.FirmwareVersion)
                                End If
                            End If
                        End If

                        If (bFind) Then Exit For
                    Else
                        ' A port that will not open is dropped at once, and its remaining settings
                        ' are not tried. The wait of about one second keeps the error visible
                        ' while the UI stays responsive.
                        ShowStatus("Can't open " & szPort, Color.Red, 2000)
                        For ii = 1 To 4
                            Call Thread.Sleep(250)
                            Application.DoEvents()
                        Next ii
                        Exit For
                    End If

                    If (dblProgressRangeValue = 0) Then
                        ProgressBar.Value = ProgressBar.Maximum * ((i + 0.6) / m_szSettings.Length)
                    Else
                        ProgressBar.Value = iBaseProgress + (dblProgressRangeValue * ((i + 0.6) / m_szSettings.Length))
                    End If
                    Application.DoEvents()
                    ' Cancel is checked only after a full setting attempt, so a command already
                    ' sent still runs to the end.
                    If (m_bIsCancel) Then
                        Exit For
                    End If
                End If
            Next i
        End With

        If (Not (bFind)) Then
            ' After a failed probe the port is closed, so a later scan starts from a closed port.
            oGNet.PortOpen = False
            Call Thread.Sleep(50)
        End If

        If (dblProgressRangeValue = 0) Then
            ' Only standalone mode resets the bar. In banded mode the caller manages it.
            ProgressBar.Value = iBaseProgress
        End If
        Return bFind
    End Function

    ''' <summary>
    ''' The Cancel button is placed over the Scan button while the scan runs. In Auto mode the last
    ''' used port is tried first, then every enumerated port except that one; otherwise only the
    ''' port chosen in the combo is probed.
    ''' </summary>
    Private Sub ButtonScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonScan.Click
        Dim dblData As Double
        Dim bFind As Boolean
        Dim i As Integer
        Dim szPort As String = Nothing
        Dim iCount As Integer
        Dim iTargetIndex As Integer

        ButtonsEnable(False)
        m_bIsCancel = False
        m_iBusy += 1

        With ButtonCancel
            .Location = ButtonScan.Location
            .Size = ButtonScan.Size
            .BringToFront()
            .Visible = True
            .Select()
        End With
        ButtonScan.Enabled = False

        With cboPorts
            ' InStr = 1 means the combo text starts with "Auto".
            If InStr(.Text, "Auto", CompareMethod.Text) = 1 Then
                With m_oGNet
                    iCount = .NumberOfCommPorts
                    If (iCount > 0) Then
                        ' Each port gets an equal band of the bar. With 4 ports and a maximum of
                        ' 100, CheckDevice advances within 25 points of each port's start.
                        dblData = ProgressBar.Maximum * (1 / iCount)
                    Else
                        dblData = 0
                    End If

                    For i = -1 To iCount - 1
                        If (i = -1) Then
                            ' Index -1 is the extra pass for the last used port. It is skipped
                            ' when no port was remembered or the remembered value is "Auto".
                            If (m_szLastCOMPort Is Nothing) OrElse (InStr(m_szLastCOMPort, "Auto", CompareMethod.Text) > 0) Then
                                Continue For
                            Else
                                szPort = m_szLastCOMPort
                                ' The last port is drawn in the first band.
                                iTargetIndex = 0
                            End If
                        Else
                            szPort = .EnumCommPort(i)
                            ' The port with the last-used name, whatever its case, is skipped
                            ' because it was already tried at i = -1.
                            If (StrComp(szPort, m_szLastCOMPort, CompareMethod.Text) = 0) Then
                                Continue For
                            Else
                                iTargetIndex = i
                            End If
                        End If

                        If (iCount > 0) Then ProgressBar.Value = ProgressBar.Maximum * (iTargetIndex / iCount)
                        bFind = CheckDevice(m_oGNet, szPort, dblData)
                        If (iCount > 0) Then ProgressBar.Value = ProgressBar.Maximum * ((iTargetIndex + 0.5) / iCount)

                        If (bFind) Or (m_bIsCancel) Then Exit For
                    Next i

                    ProgressBar.Value = 0
                End With

                If (bFind) Then
                    With cboPorts
                        For i = 0 To .Items.Count - 1
                            ' After an Auto scan, the combo is moved to the item containing the
                            ' found port.
                            If InStr(.Items(i), szPort, CompareMethod.Text) > 0 Then
                                .SelectedIndex = i
                                Exit For
                            End If
                        Next i
                    End With
                End If
            Else
                ' Keeps the port name before " - ". For example, "COM3 - USB Serial" becomes
                ' "COM3".
                szPort = .Text
                i = InStr(szPort, " - ")
                If (i > 0) Then szPort = Strings.Left(szPort, i - 1)
                If (szPort.Length > 0) Then
                    bFind = CheckDevice(m_oGNet, szPort)
                End If
            End If
        End With
        ButtonCancel.Visible = False

        If (bFind) Then
            With m_oGNet
                ' The working port and setting are remembered for the next session. Storing the
                ' setting in element 0 makes it the first one tried on the next scan.
                m_szLastCOMPort = .CommPort
                m_szLastSettings = .Settings
                m_szSettings(0) = m_szLastSettings
                If (m_oGHIDComm.IsMyCommPort(m_szLastCOMPort)) Then
                    ' A port owned by the HID object shows its HID version next to the port name.
                    m_oDataSource.ConnectTo = m_szLastCOMPort & "(" & m_oGHIDComm.GHIDIO.GetHIDVersion() & ")"
                Else
                    m_oDataSource.ConnectTo = m_szLastCOMPort
                End If
            End With

            ShowStatus("Device is found!", Color.Blue, 5000)
            ' A cancel that arrives after the device is found keeps the connection but skips the
            ' initial read.
            If (Not (m_bIsCancel)) Then
                ReadRegisters()
                PropertyGrid1.SelectedObject = m_oSkin
            End If

            ButtonsEnable(True)
            With ButtonRead
                If .Visible AndAlso .Enabled Then ButtonRead.Select()
            End With
        Else
            ButtonScan.Enabled = True
            With ButtonScan
                If .Visible AndAlso .Enabled Then .Select()
            End With
            PropertyGrid1.SelectedObject = Nothing
            ShowStatus("Device is not found!", Color.Red, 5000)
        End If
        ' Scan is re-enabled on both paths, and the busy count is released last.
        ButtonScan.Enabled = True
        m_iBusy -= 1
    End Sub

    ''' <summary>
    ''' Sends STX "Y" CR and collects the reply until one second passes with no new bytes. Progress
    ''' is scaled to 512 bytes. The reply is accepted only when its length is a nonzero multiple of
    ''' 256, so 256 or 512 pass and 300 fails. A re-entrant call returns False with bRegisters set
    ''' to Nothing.
    ''' </summary>
    Private Function DumpToRead(ByRef bRegisters() As Byte, Optional ByVal dblProgressRangeValue As Double = 0) As Boolean
        bRegisters = Nothing
        Dim bOK As Boolean
        Dim iInBufferLen As Integer
        Dim iCurrentInBufferLen As Integer
        Dim iCurrentInBufferLenOld As Integer
        Dim lngTickCount As Integer
        Dim iProgress As Integer
        Dim bFirst As Boolean

        If Not (m_bIsDumpingToRead) Then
            m_bIsDumpingToRead = True
            iProgress = ProgressBar.Value
            With m_oGNet
                iCurrentInBufferLenOld = 0
                .Output = Chr(&H2) & "Y" & vbCr

                lngTickCount = Environment.TickCount
                ' The one-second window restarts every time the buffer grows, so a long dump can
                ' take well over a second in total.
                While Abs(Environment.TickCount - lngTickCount) < 1000
                    Call Thread.Sleep(1)

                    Application.DoEvents()
                    iCurrentInBufferLen = .InBufferCount
                    If iCurrentInBufferLenOld <> iCurrentInBufferLen Then
                        lngTickCount = Environment.TickCount
                        iCurrentInBufferLenOld = iCurrentInBufferLen
                        If (iCurrentInBufferLen > 512) Then
                            ProgressBar.Value = iProgress + dblProgressRangeValue
                        Else
                            ProgressBar.Value = iProgress + (dblProgressRangeValue * (iCurrentInBufferLen / 512))
                        End If
                    End If

                    ' Cancel ends the wait early, but whatever is already buffered is still read
                    ' and checked below.
                    If (m_bIsCancel) Then Exit While
                End While

                If (iCurrentInBufferLen > 0) Then
                    ' The length check uses the bytes actually taken from Input, not the last
                    ' polled count.
                    bRegisters = .Input
                    iCurrentInBufferLen = bRegisters.Length
                    If (iCurrentInBufferLen >= 256) AndAlso ((iCurrentInBufferLen And 255) = 0) Then
                        bOK = True
                    End If
                End If
            End With

            ' The bar ends at the top of this dump's band whatever the outcome, so a second dump
            ' starts from there.
            ProgressBar.Value = iProgress + dblProgressRangeValue
            m_bIsDumpingToRead = False
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Makes up to two attempts. Each attempt takes two dumps, each using half the bar, and accepts
    ''' them only if they match byte for byte. Clearing m_bIsCancel at the start drops any cancel
    ''' from earlier work.
    ''' </summary>
    Private Function DumpToReadEx(ByRef bRegisters() As Byte) As Boolean
        Dim i As Integer
        Dim iCount As Integer
        Dim bOK As Boolean
        Dim bData() As Byte = Nothing
        Dim bCompare() As Byte = Nothing
        Dim dblProgressRangeValue As Double

        m_bIsCancel = False
        dblProgressRangeValue = ProgressBar.Maximum / 2
        For iCount = 1 To 2
            bOK = DumpToRead(bData, dblProgressRangeValue)
            If (bOK) Then
                bOK = DumpToRead(bCompare, dblProgressRangeValue)
            End If
            If (bOK) Then
                bOK = False
                If (bData.Length > 0) Then
                    bOK = True
                    Try
                        ' When the second dump is shorter, the index goes out of range and the
                        ' catch counts it as a mismatch. Extra bytes in a longer second dump are
                        ' not compared.
                        For i = 0 To bData.Length - 1
                            If bData(i) <> bCompare(i) Then
                                bOK = False
                                Exit For
                            End If
                        Next i
                    Catch ex As Exception
                        bOK = False
                    End Try
                End If
            End If

            ProgressBar.Value = 0
            If (bOK) OrElse (m_bIsCancel) Then Exit For
            Call Thread.Sleep(50)
            Application.DoEvents()
        Next iCount

        ' bRegisters is left untouched on failure.
        If bOK Then bRegisters = bData
        Return bOK
    End Function

    Private Sub ReadRegisters()
        Dim bData() As Byte = Nothing

        ShowStatus("Reading Registers")
        If DumpToReadEx(bData) Then
            ' Assigning the buffer updates the data source, and the grid is refreshed at once
            ' instead of waiting for the debounce timer.
            m_oDataSource.RegisterBuffer = bData
            PropertyGrid1.Refresh()
            ShowStatus("Read Registers OK!", Color.Blue, 5000)
        Else
            ShowStatus("Read Registers Fail!", Color.Red, 5000)
        End If
    End Sub

    Private Sub ButtonRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRead.Click
        Dim i As Integer
        Dim bData(2) As Byte

        ' Busy count and button lockout surround the read so the form cannot close and no other
        ' operation starts while the dump pumps messages.
        m_iBusy += 1
        ButtonsEnable(False)
        ButtonScan.Enabled = False
        With m_oGHIDComm.GHIDIO
            ' Reads three bytes at offset 0 of the USB300 info into bData before the serial dump.
            .USB300GetRegister(0, bData, 0, 3)
        End With
        For i = 0 To 2
        Next i

        ReadRegisters()
        ButtonScan.Enabled = True
        ButtonsEnable(True)
        m_iBusy -= 1
    End Sub

    ''' <summary>
    ''' Writes one register with a "C" command: "Crr,vv" for registers up to 255, "Crrrr,vv" above.
    ''' It makes up to three tries. "A" succeeds; "N" is retried once and then ends the loop; any
    ''' other reply is retried. It returns False without sending while a dump runs or the port is
    ''' closed.
    ''' </summary>
    Private Function SetRegister(ByVal iRegister As Integer, ByVal bData As Byte) As Boolean
        Dim szValue As String
        Dim szRetValue As String
        Dim bOK As Boolean = False
        Dim iIndex As Integer
        Dim szGNetCMD As String

        If (Not (m_bIsDumpingToRead)) AndAlso (m_oGNet.PortOpen) Then
            If (iRegister > 255) Then
                ' Adding 65536 keeps four hex digits. For example, register 300 gives Hex(65836) =
                ' "1012C", which becomes "012C".
                szGNetCMD = "C" & Strings.Right(Hex(65536 + iRegister), 4)
            Else
                ' Adding &H100 forces a leading zero. For example, register 5 gives "105", which
                ' becomes "05", and value 5 becomes ",05".
                szGNetCMD = "C" & Strings.Right(Hex(&H100 + iRegister), 2)
            End If
            szGNetCMD &= "," & Strings.Right(Hex(&H100 + bData), 2)
            For iIndex = 1 To 3
                szRetValue = m_oGNet.SendGNetCMD(szGNetCMD, False, True)
                szValue = Mid(szRetValue, 1, 1)
                If (szValue = "A") Then
                    bOK = True
                    Exit For
                ElseIf (szValue = "N") Then
                    bOK = False
                    If (iIndex > 1) Then Exit For
                End If
                Call Thread.Sleep(50)
                Application.DoEvents()
            Next iIndex
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Writes only the bytes that differ from what the device holds now. It reads the device with
    ''' up to two DumpToReadEx calls, compares up to the shorter length, and stops at the first
    ''' failed SetRegister. For HID-bridged ports it then updates the USB300 info block.
    ''' </summary>
    Private Sub WriteRegisters()
        Dim i As Integer
        Dim iCount As Integer
        Dim bOK As Boolean = False
        Dim bRegisters() As Byte = Nothing
        Dim bCompare() As Byte = Nothing
        Dim bUSB300OK As Boolean = True

        ' The edited buffer is taken once, so edits made during the write are not picked up.
        bRegisters = m_oDataSource.RegisterBuffer

        If (Not (bRegisters Is Nothing)) Then
            ShowStatus("Reading Registers")
            bOK = DumpToReadEx(bCompare)
            If (Not (bOK)) Then
                bOK = DumpToReadEx(bCompare)
            End If

            If (bOK) Then
                ShowStatus("Read Registers OK!", Color.Blue, 5000)
            Else
                ShowStatus("Read Registers Fail!", Color.Red, 5000)
            End If
        End If

        If (bOK) Then
            ShowStatus("Writing Registers")
            iCount = bRegisters.Length
            ' Only the overlapping length is written. Bytes past the end of the shorter buffer are
            ' ignored.
            If (iCount > bCompare.Length) Then iCount = bCompare.Length
            For i = 0 To iCount - 1
                ProgressBar.Value = ProgressBar.Maximum * (i / iCount)
                If bRegisters(i) <> bCompare(i) Then
                    bOK = SetRegister(i, bRegisters(i))
                    If (Not (bOK)) Then Exit For
                End If
                ProgressBar.Value = ProgressBar.Maximum * ((i + 0.5) / iCount)
            Next i

            If (bOK) AndAlso (m_oGHIDComm.IsMyCommPort(m_oGNet.CommPort)) Then
                Dim bGHIDInfo(6) As Byte
                Dim bGHIDInfoCheck(6) As Byte
                Dim bCheckOK As Boolean
                Dim bRegisterValue As Byte
                Dim lBaudRate As Integer
                Dim bLanguageValue As Byte
                Dim bLanguageBaseOffset As Byte

                ShowStatus("Writing Registers for " & m_oGNet.CommPort)
                ' The skin supplies the baud rate, and 9600 is used when it cannot.
                If Not (m_oSkin.GetBaudrateValue(lBaudRate)) Then lBaudRate = 9600

                ' The offset is the index of the first list entry equal to the language value.
                ' Failing that, it is the last entry equal to the default byte, and failing both
                ' it is 0. With the list 255,0,4,2,1,3 and default 255, language 2 gives offset 3,
                ' and language 7 gives 0.
                If m_oSkin.GetLanguageValue(bLanguageValue) Then
                    bLanguageBaseOffset = 0
                    For i = 0 To m_iUSB300LanguageConverterListCount - 1
                        If (m_bUSB300LanguageConverterList(i) = bLanguageValue) Then
                            bLanguageBaseOffset = i
                            Exit For
                        ElseIf (m_bUSB300LanguageConverterList(i) = m_bUSB300LanguageConverterDefault) Then
                            bLanguageBaseOffset = i
                        End If
                    Next i

                    ' Info layout: byte 0 is zero, byte 1 flags a keyboard, byte 2 is the language
                    ' offset, and bytes 3 to 6 hold the baud rate with the high byte first.
                    bGHIDInfo(0) = 0
                    ' bUSB300OK goes False when the USB300 step starts and turns True only once the
                    ' info is verified or written. That makes three outcomes: OK, register failure,
                    ' or "Fail(USB300)", which can only happen after every register write
                    ' succeeded. If the skin gives no language value, the step is skipped and
                    ' bUSB300OK stays True.
                    bUSB300OK = Not (bUSB300OK)
                    With m_oGHIDComm.GHIDIO
                        If (.USB300IsKeyboardExist) Then
                            bGHIDInfo(1) = 1
                        Else
                            bGHIDInfo(1) = 0
                        End If
                        bGHIDInfo(2) = bLanguageBaseOffset

                        For iCount = 0 To 3
                            ' The rate is stored from the low byte upward into indexes 6 to 3. For
                            ' example, 9600 = &H2580 gives 00 00 25 80.
                            bGHIDInfo(6 - iCount) = &HFF And lBaudRate
                            lBaudRate = lBaudRate >> 8
                        Next iCount

                        ' The info is read back in the same two chunks it is written in (3 bytes
                        ' at offset 0, then 4 at offset 3). Flash is erased and rewritten only
                        ' when the stored bytes differ, so an unchanged setup causes no erase. If
                        ' the HID port is not open, bUSB300OK stays False and the result reads as
                        ' a USB300 failure.
                        If .PortOpen Then
                            bCheckOK = .USB300GetRegister(0, bGHIDInfoCheck, 0, 3)
                            If (bCheckOK) Then
                                bCheckOK = .USB300GetRegister(3, bGHIDInfoCheck, 3, 4)
                            End If
                            If (bCheckOK) Then
                                For iCount = 0 To 6
                                    If (bGHIDInfo(iCount) <> bGHIDInfoCheck(iCount)) Then
                                        bCheckOK = False
                                        Exit For
                                    End If
                                Next iCount
                            End If
                            If (Not (bCheckOK)) Then
                                If (.USB300EraseFlash(0)) Then
                                    If (.USB300SetRegister(0, bGHIDInfo, 0, 3)) AndAlso
                                       (.USB300SetRegister(3, bGHIDInfo, 3, 4)) Then
                                        bUSB300OK = True
                                    End If
                                End If
                            Else
                                bUSB300OK = True
                            End If
                        End If
                    End With
                End If
            End If

            ' Three outcomes: everything OK; register writes failed (bUSB300OK is still True
            ' because the USB300 step never ran or succeeded); or only the USB300 step failed.
            If (bOK) AndAlso (bUSB300OK) Then
                ShowStatus("Write Registers OK", Color.Blue, 2000)
            ElseIf (bUSB300OK) Then
                ShowStatus("Write Registers Fail", Color.Red, 2000)
            Else
                ShowStatus("Write Registers Fail(USB300)", Color.Red, 2000)
            End If

            ' The bar is cleared only when the initial read succeeded. After a read failure it
            ' keeps its last value.
            ProgressBar.Value = 0
        End If

    End Sub

    Private Sub ButtonWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonWrite.Click
        ' Uses the same busy and lockout pattern as the other long handlers, so WriteRegisters
        ' runs with no other operation possible.
        m_iBusy += 1
        ButtonsEnable(False)
        ButtonScan.Enabled = False
        WriteRegisters()
        ButtonScan.Enabled = True
        ButtonsEnable(True)
        m_iBusy -= 1
    End Sub

    ''' <summary>
    ''' Loads factory registers from a .cfg file in the Default folder next to the executable. The
    ''' file is chosen by its Module key matching the firmware identity, or failing that the device
    ''' name. The registers are then written through WriteRegisters, which sends only the bytes that
    ''' differ.
    ''' </summary>
    Private Sub ButtonDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDefault.Click
        Dim oINIFile As clsINIFile = Nothing
        Dim bOK As Boolean = False
        Dim szValue As String = Nothing
        Dim dblVersion As Double
        m_iBusy += 1
        ButtonsEnable(False)
        ButtonScan.Enabled = False

        If (Len(m_oDataSource.FirmwareIdentity) > 0) Then
            ' SetFindVersion is called with zero and Nothing before each search, so the filter
            ' does not depend on earlier calls.
            clsINIFile.SetFindVersion(0, Nothing, Nothing)
            oINIFile = clsINIFile.FindINIFile(My.Application.Info.DirectoryPath & "\Default\", "Module", m_oDataSource.FirmwareIdentity, "RFIDRegisters", "cfg", ",")
            If (oINIFile Is Nothing) Then
                oINIFile = clsINIFile.FindINIFile(My.Application.Info.DirectoryPath & "\Default\", "Module", m_oDataSource.DeviceName, "RFIDRegisters", "cfg", ",")
            End If

            If (Not (oINIFile Is Nothing)) Then
                bOK = True
            End If
        End If

        If (bOK) Then
            bOK = oINIFile.GetKeyValue("Registers", szValue, Nothing, "RFIDRegisters")
            If (bOK) Then
                bOK = False
                ' The hex text must be longer than 512 characters and a multiple of 256 long. For
                ' example, 768 and 1024 pass, while 512 fails.
                If (szValue.Length > 512) AndAlso ((szValue.Length And 255) = 0) Then
                    bOK = True
                End If
            End If

            If (bOK) Then
                m_oDataSource.RegisterBufferHex = szValue
                PropertyGrid1.Refresh()
                WriteRegisters()
            Else
                ShowStatus("Read default file fail!", Color.Red, 2000)
            End If
        Else
            ShowStatus("Can't load default file!", Color.Red, 2000)
        End If

        ButtonScan.Enabled = True
        ButtonsEnable(True)
        m_iBusy -= 1
    End Sub

    ''' <summary>
    ''' Prepares and opens the test form. It reads the Wiegand length and magnetic start and end
    ''' sentinels from skin properties, falling back to defaults, and turns the sentinels into bit
    ''' strings. It saves RTS and the HID Break state, changes them for the test, and restores them
    ''' afterwards.
    ''' </summary>
    Private Sub ButtonTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTest.Click
        Dim bOK As Boolean = False
        Dim bRTSEnable As Boolean
        Dim bHIDBreak As Boolean
        Dim iLen As Integer = 26
        Dim iLowLen As Integer
        Dim iHighLen As Integer
        Dim szMagneticSS As String = "11010"
        Dim szMagneticES As String = "11111"
        Dim szPanChar As String = ";"
        Dim szEndChar As String = "?"
        Dim szCheckMethod As String = Nothing
        Dim szMagneticEncode As String = "ABA"
        Dim bPty As Byte
        Dim iCodeLen As Integer = 5

        Try
            If Not (m_oSkin Is Nothing) Then
                bOK = m_oSkin.IsRS232OutputDevice Or m_oSkin.IsKeyboardOutputDevice
                ' Val gives 0 for non-numeric text, so both missing and too-small values fall back
                ' to 26.
                iLen = Val(m_oSkin.Propertys("WiegandNumber"))
                If (iLen < 4) Then iLen = 26
                ' Val reads the leading digits and the last character is taken as the sentinel.
                ' For example, "11;" gives code 11 and character ";".
                szPanChar = Strings.Right(m_oSkin.Propertys("MagneticSS"), 1)
                iLowLen = Val(m_oSkin.Propertys("MagneticSS"))
                ' Code 0 means no usable number, so the code and its character reset together to
                ' 11 and ";".
                If (iLowLen = 0) Then
                    iLowLen = 11
                    szPanChar = ";"
                End If
                szEndChar = Strings.Right(m_oSkin.Propertys("MagneticES"), 1)
                iHighLen = Val(m_oSkin.Propertys("MagneticES"))
                If (iHighLen = 0) Then
                    iHighLen = 15
                    szEndChar = "?"
                End If
                szMagneticEncode = m_oSkin.Propertys("MagneticEncode")
                If (szMagneticEncode IsNot Nothing) AndAlso (szMagneticEncode.Length = 0) Then szMagneticEncode = "ABA"
                ' "7-BIT" and "JIS II" are recognised ignoring case. Anything else, including
                ' Nothing, uses 5-bit codes with bPty 1.
                Select Case UCase(szMagneticEncode)
                    Case "7-BIT"
                        iCodeLen = 7
                        bPty = 1
                    Case "JIS II"
                        iCodeLen = 8
                        bPty = 0
                    Case Else
                        iCodeLen = 5
                        bPty = 1
                End Select
                ' Sets bit iCodeLen-1 of the code, for example adding 16 for 5-bit codes.
                If GetPty(iLowLen, bPty) = 1 Then iLowLen = iLowLen Or 2 ^ (iCodeLen - 1)
                If GetPty(iHighLen, bPty) = 1 Then iHighLen = iHighLen Or 2 ^ (iCodeLen - 1)
                ' Right-padded with zeros and cut to exactly iCodeLen characters.
                szMagneticSS = Strings.Left(ToBitStrRev(iLowLen) & "00000000", iCodeLen)
                szMagneticES = Strings.Left(ToBitStrRev(iHighLen) & "00000000", iCodeLen)
                szCheckMethod = m_oSkin.Propertys("CheckMethod")
            End If
        Catch

        End Try

        ' This is only a notice. The test form still opens afterwards.
        If Not (bOK) Then
            MsgBox("Test function only works on RS232 interface!", MsgBoxStyle.Information, Me.Text)
        End If

        ' The input buffer is cleared and the shared sentinel strings are set before the form
        ' opens, so the test sees only fresh data.
        m_oGNet.InBufferCount = 0
        modAutoID.szMagneticSS = szMagneticSS
        modAutoID.szMagneticES = szMagneticES
        With m_oGNet
            ' RTS is turned off for the test and restored from the saved value after the form
            ' closes.
            bRTSEnable = .RTSEnable
            .RTSEnable = False
        End With

        With m_oGHIDComm
            If (.PortOpen) Then
                ' Break is saved and set only while the HID port is open, and restored under the
                ' same condition.
                bHIDBreak = .Break
                .Break = True
            End If
        End With

        ' Using disposes the modal form once it closes.
        Using oForm As New frmTest(m_oGNet, iLen, szPanChar, szEndChar, szCheckMethod)
            oForm.ShowDialog()
        End Using

        With m_oGHIDComm
            If (.PortOpen) Then
                .Break = bHIDBreak
            End If
        End With
        m_oGNet.RTSEnable = bRTSEnable
    End Sub

End Class
