' Exposes one reader model's settings as properties for a property grid. Each property is tied by
' a RegisterAttribute to a register address, count and default, and is read or written through
' base-class helpers keyed by the property's own name as a string. List-valued settings pair a
' TypeConverter with a nested source class that builds one shared table of byte values and display
' texts on first use. Five nested filter classes each group four numeric registers. The outer
' properties hand out fresh instances loaded from the skin's data source; on assignment they
' attach that data source and call Update to write the cached values back.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.ComponentModel.Design

Public Class clsSkin2
    Inherits clsSkinBase

    ''' <summary>
    ''' Byte stored in the OutputCardType register for the Disable choice; any other stored byte
    ''' reads back as Enable.
    ''' </summary>
    Private Const RS232_OUTPUT_INTERFACE = 255

    ''' <summary>
    ''' Declaration order gives Disable = 0 and Enable = 1, but OutputCardType stores register bytes
    ''' 255 and 0 for them, not these ordinals.
    ''' </summary>
    Public Enum iEnableDisableConstants
        Disable
        Enable
    End Enum

    ''' <summary>
    ''' Ordinals follow declaration order, from None = 0 through Mark = 4, so reordering the members
    ''' changes every stored or compared value.
    ''' </summary>
    Public Enum iParityConstants
        None
        Odd
        Even
        Space
        Mark
    End Enum

    ''' <summary>
    ''' Dec = 0 and Hex = 1; OutputUARTFormat converts the value from RegisterBit straight to this
    ''' enum, so reordering these members changes what a stored bit reads as.
    ''' </summary>
    Public Enum iOutputHexDecConstants
        Dec
        Hex
    End Enum

    ''' <summary>
    ''' Passes the data source on to clsSkinBase; the filter properties at the end of the class
    ''' later pass m_oDataSource on to their nested instances.
    ''' </summary>
    Public Sub New(ByRef oDataSource As clsDataSource)
        MyBase.New(oDataSource)
    End Sub

    ''' <summary>
    ''' Name-based access to this class's properties: szPropertyName is looked up in
    ''' m_oMyProperties, and the match's GetValue or SetValue runs against this instance.
    ''' Browsable(False) keeps the indexer out of the property grid. In both directions any
    ''' exception from the lookup or the call is caught, so the caller gets no error report.
    ''' </summary>
    <Browsable(False)> _
    Default Public Overrides Property Propertys(ByVal szPropertyName As String) As Object
        Get
            Try
                Return m_oMyProperties(szPropertyName).GetValue(Me)
            Catch ex As Exception

            End Try

            ' Reached only when the lookup or GetValue throws, so callers must treat Nothing as
            ' "could not read" rather than as a stored value.
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Try
                m_oMyProperties(szPropertyName).SetValue(Me, value)
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Single register with default byte 255. clsLanguageSource maps 0–4 to named languages and 255
    ''' to "USA", so an untouched register shows "USA". The grid shows and accepts the display text,
    ''' and RegisterByteByString converts between that text and the byte.
    ''' </summary>
    <Description("Language"), TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsValuesConverter)), Category("General"), Browsable(True), RegisterAttribute(Register:=210, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsSkin2.clsLanguageSource))> _
    Public Property Language() As String
        Get
            Return RegisterByteByString("Language")
        End Get
        Set(ByVal Value As String)
            ' Any exception from the text-to-byte conversion is swallowed here, so a rejected
            ' entry is not reported to the caller.
            Try
                RegisterByteByString("Language") = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hands out the raw byte rather than the display text, e.g. 255 for "USA"; it returns True on
    ''' every call because no check runs here.
    ''' </summary>
    Public Overrides Function GetLanguageValue(ByRef bValue As Byte) As Boolean
        bValue = RegisterByte("Language")
        Return True
    End Function

    ''' <summary>
    ''' Default 255 lands on "Buzzer On" in clsBuzzerOnOffSource; 0 is "Buzzer Off", and no other
    ''' byte has a display text.
    ''' </summary>
    <Category("General"), RegisterAttribute(Register:=128, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsSkin2.clsBuzzerOnOffSource))> _
    <TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsValuesConverter)), Description("Buzzer")> _
    Public Property Buzzer() As String
        Get
            Return RegisterByteByString("Buzzer")
        End Get
        Set(ByVal Value As String)
            Try
                RegisterByteByString("Buzzer") = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Boolean view of a byte register: 0 reads as True, and every other byte, including the
    ''' default 255, reads as False.
    ''' </summary>
    <Description("Number in keypad"), Category("General"), RegisterAttribute(Register:=136, RegisterCount:=1, DefaultValue:=255, TrueValue:=False)> _
    Public Property NumberInKeypad() As Boolean
        Get
            Return RegisterByte("NumberInKeypad") = 0
        End Get
        Set(ByVal Value As Boolean)
            ' Writes exactly 0 for True and 255 for False, so a register holding some other byte
            ' becomes one of these two after any assignment.
            If Value = True Then
                RegisterByte("NumberInKeypad") = 0
            Else
                RegisterByte("NumberInKeypad") = 255
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default 255 shows as "9600 bps". The other entries use codes 4, 5, 7 and 8, so the stored
    ''' byte is a code into clsBaudrateSource, not a speed.
    ''' </summary>
    <RegisterAttribute(Register:=209, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsSkin2.clsBaudrateSource))> _
    <TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsValuesConverter)), Description("Baudrate"), Category("General")> _
    Public Property Baudrate() As String
        Get
            Return RegisterByteByString("Baudrate")
        End Get
        Set(ByVal Value As String)
            Try
                RegisterByteByString("Baudrate") = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Derives the numeric speed from the display text by converting the part before the first
    ''' space to Integer. E.g. "9600 bps" has its space at position 5, Left keeps "9600", and
    ''' iBaudrate becomes 9600. Text without a space is converted whole. If any step throws,
    ''' iBaudrate is reset to 0 (Nothing for an Integer) and False is returned.
    ''' </summary>
    Public Overrides Function GetBaudrateValue(ByRef iBaudrate As Integer) As Boolean
        Try
            Dim szBaudrate As String
            Dim iSpacePos As Integer

            szBaudrate = RegisterByteByString("Baudrate")
            ' InStr is 1-based and returns 0 when the text has no space, which skips the trim
            ' below.
            iSpacePos = InStr(szBaudrate, " ")
            If iSpacePos > 0 Then
                szBaudrate = Left(szBaudrate, iSpacePos - 1)
            End If
            ' Implicit String-to-Integer conversion; text that is not a number throws here and is
            ' handled by the Catch.
            iBaudrate = szBaudrate
            Return True
        Catch ex As Exception
            iBaudrate = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Together with IsKeyboardOutputDevice, reports this model as keyboard output only, so callers
    ''' that branch on these two queries take the keyboard path.
    ''' </summary>
    Public Overrides Function IsRS232OutputDevice() As Boolean
        Return False
    End Function

    Public Overrides Function IsKeyboardOutputDevice() As Boolean
        'Send by Keyboard
        Return True
    End Function

    ''' <summary>
    ''' Default 255 reads as "CR+LF"; codes 0, 1 and 2 are CR, LF and TAB in clsDelimiterSource.
    ''' </summary>
    <TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsValuesConverter)), Category("HIDIO"), RegisterAttribute(Register:=208, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsSkin2.clsDelimiterSource)), Description("Delimiter")> _
    Public Property Delimiter() As String
        Get
            Return RegisterByteByString("Delimiter")
        End Get
        Set(ByVal Value As String)
            Try
                RegisterByteByString("Delimiter") = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Enable/Disable over one byte: Disable stores 255 and Enable stores 0. Because the getter
    ''' treats any byte other than 255 as Enable, a register holding, say, 7 also shows Enable.
    ''' </summary>
    <RegisterAttribute(Register:=212, RegisterCount:=1, DefaultValue:=255)> _
    <DisplayName("Output Card Type"), Description("Output Card Type"), Category("HIDIO")> _
    Public Property OutputCardType() As iEnableDisableConstants
        Get
            If RegisterByte("OutputCardType") = RS232_OUTPUT_INTERFACE Then
                Return iEnableDisableConstants.Disable
            Else
                Return iEnableDisableConstants.Enable
            End If
        End Get
        Set(ByVal Value As iEnableDisableConstants)
            Try
                If Value = iEnableDisableConstants.Disable Then
                    RegisterByte("OutputCardType") = RS232_OUTPUT_INTERFACE
                Else
                    RegisterByte("OutputCardType") = 0
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' The getter converts the value RegisterBit returns into iOutputHexDecConstants, 0 as Dec and
    ''' 1 as Hex, and the setter passes the enum straight back as the bit value.
    ''' </summary>
    <RegisterAttribute(Register:=213, RegisterCount:=0.1, DefaultValue:=255)> _
    <DisplayName("Output Format"), Description("Output Format"), Category("HIDIO")> _
    Public Property OutputUARTFormat() As iOutputHexDecConstants
        Get
            Return RegisterBit("OutputUARTFormat")
        End Get
        Set(ByVal Value As iOutputHexDecConstants)
            Try
                RegisterBit("OutputUARTFormat") = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Three 16-register string blocks sit back to back: Prefix at 160–175, Postfix at 176–191 and
    ''' OnRemove at 192–207, with Delimiter at 208 straight after. Growing any RegisterCount would
    ''' therefore overlap the next setting. These setters have no Try, so an exception from
    ''' RegisterString reaches the caller.
    ''' </summary>
    <Description("Package Prefix"), Category("HIDIO"), RegisterAttribute(Register:=160, RegisterCount:=16, DefaultValue:=Nothing)> _
    <DisplayName("Package Prefix")> _
    Public Property Prefix() As String
        Get
            Return RegisterString("Prefix")
        End Get
        Set(ByVal Value As String)
            RegisterString("Prefix") = Value
        End Set
    End Property

    <RegisterAttribute(Register:=176, RegisterCount:=16, DefaultValue:=Nothing)> _
    <DisplayName("Package Postfix"), Category("HIDIO"), Description("Package Postfix")> _
    Public Property Postfix() As String
        Get
            Return RegisterString("Postfix")
        End Get
        Set(ByVal Value As String)
            RegisterString("Postfix") = Value
        End Set
    End Property

    ''' <summary>
    ''' Same string handling as Prefix and Postfix, in the last block at registers 192–207.
    ''' </summary>
    <DisplayName("Package OnRemove"), RegisterAttribute(Register:=192, RegisterCount:=16, DefaultValue:=Nothing)> _
    <Category("HIDIO"), Description("Package OnRemove")> _
    Public Property OnRemove() As String
        Get
            Return RegisterString("OnRemove")
        End Get
        Set(ByVal Value As String)
            RegisterString("OnRemove") = Value
        End Set
    End Property

    ''' <summary>
    ''' Frame start byte with default 2, which clsASCIITableSource shows as "002 - STX"; FrameEnd
    ''' below defaults to 3, shown as "003 - ETX". Byte 0 shows as "(Disable)", and the table has no
    ''' entry for 255.
    ''' </summary>
    <Description("Frame Start"), DisplayName("Frame Start"), Category("HIDIO"), TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsValuesConverter)), RegisterAttribute(Register:=130, RegisterCount:=1, DefaultValue:=2, SourceType:=GetType(clsSkin2.clsASCIITableSource))> _
    Public Property FrameStart() As String
        Get
            Return RegisterByteByString("FrameStart")
        End Get
        Set(ByVal Value As String)
            Try
                RegisterByteByString("FrameStart") = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Register 131 directly follows FrameStart's 130 and shares the same ASCII value table.
    ''' </summary>
    <RegisterAttribute(Register:=131, RegisterCount:=1, DefaultValue:=3, SourceType:=GetType(clsSkin2.clsASCIITableSource))> _
    <Description("Frame End"), Category("HIDIO"), TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsValuesConverter)), DisplayName("Frame End")> _
    Public Property FrameEnd() As String
        Get
            Return RegisterByteByString("FrameEnd")
        End Get
        Set(ByVal Value As String)
            Try
                RegisterByteByString("FrameEnd") = Value
            Catch ex As Exception

            End Try
        End Set
    End Property


    ''' <summary>
    ''' Occupies registers 112–127, ending just before Buzzer at 128. The getter turns the stored
    ''' bytes into text through modHotKey, and the setter turns text into bytes followed by byte
    ''' 255. The two editor attributes open frmHotKeyUIEditor from the grid instead of plain text
    ''' entry.
    ''' </summary>
    <RegisterAttribute(Register:=112, RegisterCount:=16, DefaultValue:=Nothing), Description("Hot Key output a string(Maximum length is 16 byte) or a combo key"), DisplayName("Hot Key"), Category("HIDIO")> _
    <SkinUITypeEditorAttribute(GetType(frmHotKeyUIEditor)), Editor(GetType(clsSkinBase.clsSkinUITypeEditor), GetType(UITypeEditor))> _
    Public Property HotKey() As String
        Get
            Dim bData() As Byte
            Dim bIsByte As Boolean

            bIsByte = False
            ' The whole register block is read as bytes and rendered by modHotKey.HotKeyToString,
            ' with bIsByte passed as False.
            bData = RegisterBytes("HotKey")
            Return modHotKey.HotKeyToString(bData, bIsByte)
        End Get
        Set(ByVal Value As String)
            Dim bData() As Byte

            ' An empty but non-Nothing string clears the hot key by writing the single byte 255.
            ' Nothing itself does not take this branch and is handed to StringToHotKey.
            If Not Value Is Nothing AndAlso Value = "" Then
                ReDim bData(0)
                bData(0) = 255
                RegisterBytes("HotKey") = bData
            Else
                ' A conversion result of, say, 3 bytes is grown to 4, with byte 255 in the last
                ' slot, before it is written. If StringToHotKey returns Nothing, nothing is
                ' written and the register keeps its content.
                bData = modHotKey.StringToHotKey(Value)

                If Not bData Is Nothing Then
                    ReDim Preserve bData(UBound(bData) + 1)
                    bData(UBound(bData)) = 255

                    RegisterBytes("HotKey") = bData
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Value list for FrameStart and FrameEnd: 0 is "(Disable)", 1–31 use control-character names,
    ''' 32 is "(SP)", 33–126 show the printable character, and 127–254 show the code in hex.
    ''' </summary>
    Private Class clsASCIITableSource
        Inherits clsEnumStringsSource

        ''' <summary>
        ''' Shared across all instances, so the 255-entry table is built once per process and every
        ''' caller receives the same clsEnumStrings object.
        ''' </summary>
        Private Shared m_oEnumStrings As clsEnumStrings

        Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsEnumStrings) As Boolean
            Dim iIndex As Integer

            ' The table is built only on the first request; later calls go straight to handing out
            ' the cached list.
            If m_oEnumStrings Is Nothing Then
                Dim oStrings As New clsEnumStrings

                With oStrings
                    .AddItem(0, "(Disable)")
                    .AddItem(1, "001 - SOH")
                    .AddItem(2, "002 - STX")
                    .AddItem(3, "003 - ETX")
                    .AddItem(4, "004 - EOT")
                    .AddItem(5, "005 - ENQ")
                    .AddItem(6, "006 - ACK")
                    .AddItem(7, "007 - BEL")
                    .AddItem(8, "008 - BS")
                    .AddItem(9, "009 - TAB")
                    .AddItem(10, "010 - LF")
                    .AddItem(11, "011 - VT")
                    .AddItem(12, "012 - FF")
                    .AddItem(13, "013 - CR")
                    .AddItem(14, "014 - SO")
                    .AddItem(15, "015 - SI")
                    .AddItem(16, "016 - DLE")
                    .AddItem(17, "017 - DC1")
                    .AddItem(18, "018 - DC2")
                    .AddItem(19, "019 - DC3")
                    .AddItem(20, "020 - DC4")
                    .AddItem(21, "021 - NAK")
                    .AddItem(22, "022 - SYN")
                    .AddItem(23, "023 - ETB")
                    .AddItem(24, "024 - CAN")
                    .AddItem(25, "025 - EM")
                    .AddItem(26, "026 - SUB")
                    .AddItem(27, "027 - ESC")
                    .AddItem(28, "028 - FS")
                    .AddItem(29, "029 - GS")
                    .AddItem(30, "030 - RS")
                    .AddItem(31, "031 - US")
                    .AddItem(32, "032 - (SP)")

                    ' Printable range: Format$ pads the code to three digits before the character,
                    ' so 65 becomes "065 - A".
                    For iIndex = 33 To 126
                        .AddItem(iIndex, Format$(iIndex, "000 - ") & Chr(iIndex))
                    Next
                    ' Codes 127–254 show their value in hex instead of a character. For 200,
                    ' Hex$(456) is "1C8" and Right$ keeps "C8", giving "200 - &HC8". Adding 256
                    ' guarantees at least three hex digits, so the last two are always a full
                    ' pair.
                    For iIndex = 127 To 254
                        .AddItem(iIndex, Format$(iIndex, "000 - &H") & Right$(Hex$(256 + iIndex), 2))
                    Next
                End With
                ' The shared field is assigned only after the list is complete, so it never holds
                ' a half-filled table.
                m_oEnumStrings = oStrings
            End If

            ' oEnumStrings is ByRef and receives the shared list; True tells the caller that a
            ' list is available.
            If Not m_oEnumStrings Is Nothing Then
                oEnumStrings = m_oEnumStrings

                Return True
            End If

            Return False
        End Function

    End Class


    ''' <summary>
    ''' Language codes: 0–4 are named countries and 255, the register default, is "USA"; codes 5–254
    ''' have no display text.
    ''' </summary>
    Private Class clsLanguageSource
        Inherits clsEnumStringsSource

        Private Shared m_oEnumStrings As clsEnumStrings

        Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsEnumStrings) As Boolean
            If m_oEnumStrings Is Nothing Then
                Dim oStrings As New clsEnumStrings

                With oStrings
                    .AddItem(0, "Japan")
                    .AddItem(1, "France")
                    .AddItem(2, "Germany")
                    .AddItem(3, "English(United Kingdom)")
                    .AddItem(4, "Spanish")
                    .AddItem(255, "USA")
                End With
                m_oEnumStrings = oStrings
            End If

            If Not m_oEnumStrings Is Nothing Then
                oEnumStrings = m_oEnumStrings

                Return True
            End If

            Return False
        End Function

    End Class

    ''' <summary>
    ''' Only two bytes have text here: 255 "Buzzer On", which is the register default, and 0 "Buzzer
    ''' Off".
    ''' </summary>
    Public Class clsBuzzerOnOffSource
        Inherits clsEnumStringsSource

        Private Shared m_oEnumStrings As clsEnumStrings

        Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsEnumStrings) As Boolean
            If m_oEnumStrings Is Nothing Then
                Dim oStrings As New clsEnumStrings

                With oStrings
                    .AddItem(255, "Buzzer On")
                    .AddItem(0, "Buzzer Off")
                End With
                m_oEnumStrings = oStrings
            End If

            If Not m_oEnumStrings Is Nothing Then
                oEnumStrings = m_oEnumStrings

                Return True
            End If

            Return False
        End Function

    End Class
 
    ''' <summary>
    ''' Codes are added as 4, 5, 255, 7, 8, so the default 255 (9600 bps) sits between 4800 and
    ''' 14400. GetBaudrateValue relies on every text here starting with the number followed by a
    ''' space.
    ''' </summary>
    Private Class clsBaudrateSource
        Inherits clsEnumStringsSource

        Private Shared m_oEnumStrings As clsEnumStrings

        Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsEnumStrings) As Boolean
            If m_oEnumStrings Is Nothing Then
                Dim oStrings As New clsEnumStrings

                With oStrings
                    .AddItem(4, "2400 bps")
                    .AddItem(5, "4800 bps")
                    .AddItem(255, "9600 bps")
                    .AddItem(7, "14400 bps")
                    .AddItem(8, "19200 bps")
                End With
                m_oEnumStrings = oStrings
            End If

            If Not m_oEnumStrings Is Nothing Then
                oEnumStrings = m_oEnumStrings

                Return True
            End If

            Return False
        End Function

    End Class

    ''' <summary>
    ''' Four delimiter codes: 0 CR, 1 LF, 2 TAB and the default 255 CR+LF.
    ''' </summary>
    Private Class clsDelimiterSource
        Inherits clsEnumStringsSource

        Private Shared m_oEnumStrings As clsEnumStrings

        Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsEnumStrings) As Boolean
            If m_oEnumStrings Is Nothing Then
                Dim oStrings As New clsEnumStrings

                With oStrings
                    .AddItem(0, "CR")
                    .AddItem(1, "LF")
                    .AddItem(2, "TAB")
                    .AddItem(255, "CR+LF")
                End With
                m_oEnumStrings = oStrings
            End If

            If Not m_oEnumStrings Is Nothing Then
                oEnumStrings = m_oEnumStrings
                Return True
            End If

            Return False
        End Function

    End Class

#Region "ID Filter"
    ''' <summary>
    ''' Groups the four Mifare 1K filter registers: the DEC pair at 144–145 and the HEX pair at
    ''' 224–225. Private fields cache the values, so an instance also works without a data source,
    ''' as when ConvertFrom creates one. With a data source, getters refresh the cache from storage
    ''' and setters write through.
    ''' </summary>
    <TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsMultiplePropertyConverter)), RegisterAttribute(SourceType:=GetType(clsSkin2.clsMifare1KIDFilterOptions)), Description("Mifare 1K ID Filter")> _
    Public Class clsMifare1KIDFilterOptions
        Inherits clsMultipleProperty

        Private m_iDEC_Start As Integer
        Private m_iDEC_Length As Integer
        Private m_iHEX_Start As Integer
        Private m_iHEX_Length As Integer
        ''' <summary>
        ''' Holds the instance last formatted by ConvertTo, which ConvertFrom reuses as the object
        ''' to fill; it stays Nothing until one of those two methods runs.
        ''' </summary>
        Private m_oIDFilter As clsMifare1KIDFilterOptions

        ''' <summary>
        ''' Leaves all four fields at 0 with no data source, so reads return the fields and writes
        ''' stay in memory until Update runs after SetDataSource.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' After MyBase.New(oDataSource), each getter call below loads its register into the
        ''' matching field whenever IsHasDataSource is true.
        ''' </summary>
        Public Sub New(ByRef oDataSource As clsDataSource)
            MyBase.New(oDataSource)

            m_iDEC_Start = DECStart
            m_iDEC_Length = DECLength
            m_iHEX_Start = HEXStart
            m_iHEX_Length = HEXLength
        End Sub

        ''' <summary>
        ''' Pushes the cached fields back through the setters in DECStart, DECLength, HEXStart,
        ''' HEXLength order; with no data source the setters only reassign the fields.
        ''' </summary>
        Public Sub Update()
            DECStart = m_iDEC_Start
            DECLength = m_iDEC_Length
            HEXStart = m_iHEX_Start
            HEXLength = m_iHEX_Length

        End Sub

        ''' <summary>
        ''' Attribute range is 1–10 with default 1, but the setter does not enforce it. CByte
        ''' rejects only values outside 0–255, with an OverflowException raised after the field has
        ''' already taken the new value.
        ''' </summary>
        <Description("Mifare 1K DEC Start (Value Range: 1~10)"), DisplayName("1. DEC Start"), RegisterAttribute(Register:=144, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=10), Category("ID Filter")> _
        Public Property DECStart() As Integer
            Get
                ' The cache is refreshed on every read, so a value written to storage by another
                ' instance shows up here.
                If IsHasDataSource() Then
                    m_iDEC_Start = Propertys("DECStart")
                End If
                Return m_iDEC_Start
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Start = Value
                If IsHasDataSource() Then
                    Propertys("DECStart") = CByte(m_iDEC_Start)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Default 10 equals the top of its 1–10 range; the HEX pair below also defaults its length
        ''' to its own maximum.
        ''' </summary>
        <RegisterAttribute(Register:=145, RegisterCount:=1, DefaultValue:=10, MinValue:=1, MaxValue:=10), Description("Mifare 1K DEC Length (Value Range: 1~10)"), DisplayName("2. DEC Length"), Category("ID Filter")> _
        Public Property DECLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Length = Propertys("DECLength")
                End If
                Return m_iDEC_Length
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Length = Value
                If IsHasDataSource() Then
                    Propertys("DECLength") = CByte(m_iDEC_Length)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The HEX pair lives at 224–225, apart from the DEC pair at 144–145; its range is 1–8 with
        ''' default start 1 and default length 8.
        ''' </summary>
        <RegisterAttribute(Register:=224, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=8), Description("Mifare 1K HEX Start (Value Range: 1~8)"), DisplayName("3. HEX Start"), Category("ID Filter")> _
        Public Property HEXStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Start = Propertys("HEXStart")
                End If
                Return m_iHEX_Start
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Start = Value
                If IsHasDataSource() Then
                    Propertys("HEXStart") = CByte(m_iHEX_Start)
                End If
            End Set
        End Property

        <RegisterAttribute(Register:=225, RegisterCount:=1, DefaultValue:=8, MinValue:=1, MaxValue:=8), Description("Mifare 1K HEX Length (Value Range: 1~8)"), DisplayName("4. HEX Length"), Category("ID Filter")> _
        Public Property HEXLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Length = Propertys("HEXLength")
                End If
                Return m_iHEX_Length
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Length = Value
                If IsHasDataSource() Then
                    Propertys("HEXLength") = CByte(m_iHEX_Length)
                End If
            End Set
        End Property


        ''' <summary>
        ''' Reports every destination type as supported, though ConvertTo returns text only for
        ''' String and Nothing otherwise.
        ''' </summary>
        Public Overrides Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oDestinationType As System.Type) As Boolean
            Return True
        End Function


        ''' <summary>
        ''' Formats the four values as one comma-separated line, e.g. the defaults read back as "1,
        ''' 10, 1, 8". The object is kept in m_oIDFilter so that a following ConvertFrom edits this
        ''' same instance. Each value comes through its getter and so is refreshed from storage when
        ''' the instance has a data source.
        ''' </summary>
        Public Overrides Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object, ByRef oDestinationType As System.Type) As Object
            If oDestinationType Is GetType(String) Then
                If TypeOf oValue Is clsMifare1KIDFilterOptions Then
                    m_oIDFilter = oValue

                    Return String.Format("{0}, {1}, {2}, {3}", m_oIDFilter.DECStart, m_oIDFilter.DECLength, m_oIDFilter.HEXStart, m_oIDFilter.HEXLength)
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Accepts any source type, but ConvertFrom acts only on strings and returns Nothing for
        ''' everything else.
        ''' </summary>
        Public Overrides Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oSourceType As System.Type) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Parses edited grid text back into a filter, but only for String input when the context's
        ''' category is "ID Filter"; oContext and its PropertyDescriptor must be set for that check.
        ''' Items are split on commas, and the first four set DECStart, DECLength, HEXStart and
        ''' HEXLength in order. E.g. "3, x, 2" sets DECStart 3 and HEXStart 2 and leaves the other
        ''' two unchanged.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object) As Object
            If TypeOf oValue Is String Then
                If oContext.PropertyDescriptor.Category = "ID Filter" Then
                    Dim iIndex As Integer
                    ' Items keep their surrounding spaces, which IsNumeric and Val both accept, so
                    ' "1, 10" parses the same as "1,10".
                    Dim oItems() As String = Split(oValue & "", ",")

                    ' With no earlier ConvertTo, a new detached instance is filled and its setters
                    ' change only fields. If m_oIDFilter came from ConvertTo and carries a data
                    ' source, each assignment below writes straight to storage.
                    If m_oIDFilter Is Nothing Then
                        m_oIDFilter = New clsMifare1KIDFilterOptions
                    End If

                    With m_oIDFilter
                        For iIndex = 0 To UBound(oItems)
                            If IsNumeric(oItems(iIndex)) Then
                                ' Items after the fourth match no Case and are ignored, and items
                                ' that are not numbers are skipped, so their properties keep the
                                ' old value.
                                Select Case iIndex
                                    Case 0
                                        ' Val returns a Double that is converted to Integer on
                                        ' assignment with banker's rounding, so "2.6" becomes 3
                                        ' and "2.5" becomes 2.
                                        .DECStart = Val(oItems(iIndex))
                                    Case 1
                                        .DECLength = Val(oItems(iIndex))
                                    Case 2
                                        .HEXStart = Val(oItems(iIndex))
                                    Case 3
                                        .HEXLength = Val(oItems(iIndex))
                                End Select
                            End If
                        Next iIndex
                    End With

                    Return m_oIDFilter
                End If
            End If

            Return Nothing
        End Function

    End Class


    ''' <summary>
    ''' Same layout as the Mifare 1K filter, using registers 146–147 for the DEC pair and 226–227
    ''' for the HEX pair, with the same ranges of 1–10 and 1–8.
    ''' </summary>
    <TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsMultiplePropertyConverter)), RegisterAttribute(SourceType:=GetType(clsSkin2.clsMifare4KIDFilterOptions)), Description("Mifare 4K ID Filter")> _
    Public Class clsMifare4KIDFilterOptions
        Inherits clsMultipleProperty

        Private m_iDEC_Start As Integer
        Private m_iDEC_Length As Integer
        Private m_iHEX_Start As Integer
        Private m_iHEX_Length As Integer
        Private m_oIDFilter As clsMifare4KIDFilterOptions

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads the four registers 146, 147, 226 and 227 into the cached fields through the
        ''' getters once the data source is passed to the base.
        ''' </summary>
        Public Sub New(ByRef oDataSource As clsDataSource)
            MyBase.New(oDataSource)

            m_iDEC_Start = DECStart
            m_iDEC_Length = DECLength
            m_iHEX_Start = HEXStart
            m_iHEX_Length = HEXLength
        End Sub

        ''' <summary>
        ''' Same write-back order as the other filters; the outer Mifare4KFilter setter calls this
        ''' after attaching the skin's data source.
        ''' </summary>
        Public Sub Update()
            DECStart = m_iDEC_Start
            DECLength = m_iDEC_Length
            HEXStart = m_iHEX_Start
            HEXLength = m_iHEX_Length

        End Sub

        ''' <summary>
        ''' Range 1–10, default 1; only CByte's 0–255 limit applies when writing, and the field
        ''' changes before that conversion runs.
        ''' </summary>
        <Description("Mifare 4K DEC Start (Value Range: 1~10)"), DisplayName("1. DEC Start"), RegisterAttribute(Register:=146, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=10), Category("ID Filter")> _
        Public Property DECStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Start = Propertys("DECStart")
                End If
                Return m_iDEC_Start
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Start = Value
                If IsHasDataSource() Then
                    Propertys("DECStart") = CByte(m_iDEC_Start)
                End If
            End Set
        End Property

        <Description("Mifare 4K DEC Length (Value Range: 1~10)"), DisplayName("2. DEC Length"), RegisterAttribute(Register:=147, RegisterCount:=1, DefaultValue:=10, MinValue:=1, MaxValue:=10), Category("ID Filter")> _
        Public Property DECLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Length = Propertys("DECLength")
                End If
                Return m_iDEC_Length
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Length = Value
                If IsHasDataSource() Then
                    Propertys("DECLength") = CByte(m_iDEC_Length)
                End If
            End Set
        End Property

        ''' <summary>
        ''' HEX start for 4K, range 1–8 at register 226; the HEX length at 227 defaults to 8.
        ''' </summary>
        <Description("Mifare 4K HEX Start (Value Range: 1~8)"), DisplayName("3. HEX Start"), RegisterAttribute(Register:=226, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=8), Category("ID Filter")> _
        Public Property HEXStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Start = Propertys("HEXStart")
                End If
                Return m_iHEX_Start
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Start = Value
                If IsHasDataSource() Then
                    Propertys("HEXStart") = CByte(m_iHEX_Start)
                End If
            End Set
        End Property

        <Description("Mifare 4K HEX Length (Value Range: 1~8)"), DisplayName("4. HEX Length"), RegisterAttribute(Register:=227, RegisterCount:=1, DefaultValue:=8, MinValue:=1, MaxValue:=8), Category("ID Filter")> _
        Public Property HEXLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Length = Propertys("HEXLength")
                End If
                Return m_iHEX_Length
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Length = Value
                If IsHasDataSource() Then
                    Propertys("HEXLength") = CByte(m_iHEX_Length)
                End If
            End Set
        End Property


        Public Overrides Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oDestinationType As System.Type) As Boolean
            Return True
        End Function


        ''' <summary>
        ''' Same formatting as the 1K filter; the defaults read "1, 10, 1, 8".
        ''' </summary>
        Public Overrides Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object, ByRef oDestinationType As System.Type) As Object
            If oDestinationType Is GetType(String) Then
                If TypeOf oValue Is clsMifare4KIDFilterOptions Then
                    m_oIDFilter = oValue

                    Return String.Format("{0}, {1}, {2}, {3}", m_oIDFilter.DECStart, m_oIDFilter.DECLength, m_oIDFilter.HEXStart, m_oIDFilter.HEXLength)
                End If
            End If

            Return Nothing
        End Function

        Public Overrides Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oSourceType As System.Type) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Same parsing as the 1K filter: comma-separated items, numeric ones only, at most four
        ''' used in DEC start, DEC length, HEX start, HEX length order.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object) As Object
            If TypeOf oValue Is String Then
                If oContext.PropertyDescriptor.Category = "ID Filter" Then
                    Dim iIndex As Integer
                    Dim oItems() As String = Split(oValue & "", ",")

                    If m_oIDFilter Is Nothing Then
                        m_oIDFilter = New clsMifare4KIDFilterOptions
                    End If

                    With m_oIDFilter
                        For iIndex = 0 To UBound(oItems)
                            If IsNumeric(oItems(iIndex)) Then
                                Select Case iIndex
                                    Case 0
                                        .DECStart = Val(oItems(iIndex))
                                    Case 1
                                        .DECLength = Val(oItems(iIndex))
                                    Case 2
                                        .HEXStart = Val(oItems(iIndex))
                                    Case 3
                                        .HEXLength = Val(oItems(iIndex))
                                End Select
                            End If
                        Next iIndex
                    End With

                    Return m_oIDFilter
                End If
            End If

            Return Nothing
        End Function
    End Class


    ''' <summary>
    ''' Mifare Ultra Light filter: DEC pair at registers 148–149 with range 1–18, HEX pair at
    ''' 228–229 with range 1–14. Each length defaults to its maximum and each start to 1.
    ''' </summary>
    <Description("Mifare Ultra Light ID Filter"), TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsMultiplePropertyConverter)), RegisterAttribute(SourceType:=GetType(clsSkin2.clsMifareUltraLightIDFilterOptions))> _
    Public Class clsMifareUltraLightIDFilterOptions
        Inherits clsMultipleProperty

        Private m_iDEC_Start As Integer
        Private m_iDEC_Length As Integer
        Private m_iHEX_Start As Integer
        Private m_iHEX_Length As Integer
        Private m_oIDFilter As clsMifareUltraLightIDFilterOptions

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads registers 148, 149, 228 and 229 into the cache through the getters, as the other
        ''' filter classes do.
        ''' </summary>
        Public Sub New(ByRef oDataSource As clsDataSource)
            MyBase.New(oDataSource)

            m_iDEC_Start = DECStart
            m_iDEC_Length = DECLength
            m_iHEX_Start = HEXStart
            m_iHEX_Length = HEXLength
        End Sub

        Public Sub Update()
            DECStart = m_iDEC_Start
            DECLength = m_iDEC_Length
            HEXStart = m_iHEX_Start
            HEXLength = m_iHEX_Length

        End Sub

        ''' <summary>
        ''' Range 1–18; a value such as 300 passes the setter's field assignment but then fails in
        ''' CByte with an OverflowException.
        ''' </summary>
        <RegisterAttribute(Register:=148, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=18), Description("Mifare Ultra Light DEC Start (Value Range: 1~18)"), DisplayName("1. DEC Start"), Category("ID Filter")> _
        Public Property DECStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Start = Propertys("DECStart")
                End If
                Return m_iDEC_Start
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Start = Value
                If IsHasDataSource() Then
                    Propertys("DECStart") = CByte(m_iDEC_Start)
                End If
            End Set
        End Property

        <RegisterAttribute(Register:=149, RegisterCount:=1, DefaultValue:=18, MinValue:=1, MaxValue:=18), Description("Mifare Ultra Light DEC Length (Value Range: 1~18)"), DisplayName("2. DEC Length"), Category("ID Filter")> _
        Public Property DECLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Length = Propertys("DECLength")
                End If
                Return m_iDEC_Length
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Length = Value
                If IsHasDataSource() Then
                    Propertys("DECLength") = CByte(m_iDEC_Length)
                End If
            End Set
        End Property

        ''' <summary>
        ''' HEX values for this card type allow up to 14, fewer than the DEC maximum of 18.
        ''' </summary>
        <Description("Mifare Ultra Light HEX Start (Value Range: 1~14)"), DisplayName("3. HEX Start"), RegisterAttribute(Register:=228, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=14), Category("ID Filter")> _
        Public Property HEXStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Start = Propertys("HEXStart")
                End If
                Return m_iHEX_Start
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Start = Value
                If IsHasDataSource() Then
                    Propertys("HEXStart") = CByte(m_iHEX_Start)
                End If
            End Set
        End Property

        <RegisterAttribute(Register:=229, RegisterCount:=1, DefaultValue:=14, MinValue:=1, MaxValue:=14), Description("Mifare Ultra Light HEX Length (Value Range: 1~14)"), DisplayName("4. HEX Length"), Category("ID Filter")> _
        Public Property HEXLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Length = Propertys("HEXLength")
                End If
                Return m_iHEX_Length
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Length = Value
                If IsHasDataSource() Then
                    Propertys("HEXLength") = CByte(m_iHEX_Length)
                End If
            End Set
        End Property


        Public Overrides Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oDestinationType As System.Type) As Boolean
            Return True
        End Function


        ''' <summary>
        ''' With the defaults, this returns "1, 18, 1, 14".
        ''' </summary>
        Public Overrides Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object, ByRef oDestinationType As System.Type) As Object
            If oDestinationType Is GetType(String) Then
                If TypeOf oValue Is clsMifareUltraLightIDFilterOptions Then
                    m_oIDFilter = oValue

                    Return String.Format("{0}, {1}, {2}, {3}", m_oIDFilter.DECStart, m_oIDFilter.DECLength, m_oIDFilter.HEXStart, m_oIDFilter.HEXLength)
                End If
            End If

            Return Nothing
        End Function

        Public Overrides Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oSourceType As System.Type) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' A partial entry such as "5" changes only DECStart; the other three keep the values
        ''' already in m_oIDFilter.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object) As Object
            If TypeOf oValue Is String Then
                If oContext.PropertyDescriptor.Category = "ID Filter" Then
                    Dim iIndex As Integer
                    Dim oItems() As String = Split(oValue & "", ",")

                    If m_oIDFilter Is Nothing Then
                        m_oIDFilter = New clsMifareUltraLightIDFilterOptions
                    End If

                    With m_oIDFilter
                        For iIndex = 0 To UBound(oItems)
                            If IsNumeric(oItems(iIndex)) Then
                                Select Case iIndex
                                    Case 0
                                        .DECStart = Val(oItems(iIndex))
                                    Case 1
                                        .DECLength = Val(oItems(iIndex))
                                    Case 2
                                        .HEXStart = Val(oItems(iIndex))
                                    Case 3
                                        .HEXLength = Val(oItems(iIndex))
                                End Select
                            End If
                        Next iIndex
                    End With

                    Return m_oIDFilter
                End If
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' EM 125K filter: DEC pair at registers 152–153 with range 1–14, HEX pair at 232–233 with
    ''' range 1–10. Each start defaults to 1 and each length to its maximum.
    ''' </summary>
    <Description("EM 125K ID Filter"), TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsMultiplePropertyConverter)), RegisterAttribute(SourceType:=GetType(clsSkin2.clsEM125KIDFilterOptions))> _
       Public Class clsEM125KIDFilterOptions
        Inherits clsMultipleProperty

        Private m_iDEC_Start As Integer
        Private m_iDEC_Length As Integer
        Private m_iHEX_Start As Integer
        Private m_iHEX_Length As Integer
        Private m_oIDFilter As clsEM125KIDFilterOptions

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Fills the cache from registers 152, 153, 232 and 233 through the getters.
        ''' </summary>
        Public Sub New(ByRef oDataSource As clsDataSource)
            MyBase.New(oDataSource)

            m_iDEC_Start = DECStart
            m_iDEC_Length = DECLength
            m_iHEX_Start = HEXStart
            m_iHEX_Length = HEXLength
        End Sub

        Public Sub Update()
            DECStart = m_iDEC_Start
            DECLength = m_iDEC_Length
            HEXStart = m_iHEX_Start
            HEXLength = m_iHEX_Length

        End Sub

        ''' <summary>
        ''' Range 1–14 with default 1; the setter writes the value as one Byte through the Propertys
        ''' indexer.
        ''' </summary>
        <Description("EM 125K DEC Start (Value Range: 1~14)"), DisplayName("1. DEC Start"), RegisterAttribute(Register:=152, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=14), Category("ID Filter")> _
        Public Property DECStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Start = Propertys("DECStart")
                End If
                Return m_iDEC_Start
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Start = Value
                If IsHasDataSource() Then
                    Propertys("DECStart") = CByte(m_iDEC_Start)
                End If
            End Set
        End Property

        <Description("EM 125K DEC Length (Value Range: 1~14)"), DisplayName("2. DEC Length"), RegisterAttribute(Register:=153, RegisterCount:=1, DefaultValue:=14, MinValue:=1, MaxValue:=14), Category("ID Filter")> _
        Public Property DECLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Length = Propertys("DECLength")
                End If
                Return m_iDEC_Length
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Length = Value
                If IsHasDataSource() Then
                    Propertys("DECLength") = CByte(m_iDEC_Length)
                End If
            End Set
        End Property

        ''' <summary>
        ''' HEX start for EM 125K, range 1–10, at register 232; its length partner at 233 defaults
        ''' to 10.
        ''' </summary>
        <Description("EM 125K HEX Start (Value Range: 1~10)"), DisplayName("3. HEX Start"), RegisterAttribute(Register:=232, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=10), Category("ID Filter")> _
        Public Property HEXStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Start = Propertys("HEXStart")
                End If
                Return m_iHEX_Start
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Start = Value
                If IsHasDataSource() Then
                    Propertys("HEXStart") = CByte(m_iHEX_Start)
                End If
            End Set
        End Property

        <Description("EM 125K HEX Length (Value Range: 1~10)"), DisplayName("4. HEX Length"), RegisterAttribute(Register:=233, RegisterCount:=1, DefaultValue:=10, MinValue:=1, MaxValue:=10), Category("ID Filter")> _
        Public Property HEXLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Length = Propertys("HEXLength")
                End If
                Return m_iHEX_Length
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Length = Value
                If IsHasDataSource() Then
                    Propertys("HEXLength") = CByte(m_iHEX_Length)
                End If
            End Set
        End Property


        Public Overrides Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oDestinationType As System.Type) As Boolean
            Return True
        End Function


        ''' <summary>
        ''' With the defaults, this returns "1, 14, 1, 10".
        ''' </summary>
        Public Overrides Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object, ByRef oDestinationType As System.Type) As Object
            If oDestinationType Is GetType(String) Then
                If TypeOf oValue Is clsEM125KIDFilterOptions Then
                    m_oIDFilter = oValue

                    Return String.Format("{0}, {1}, {2}, {3}", m_oIDFilter.DECStart, m_oIDFilter.DECLength, m_oIDFilter.HEXStart, m_oIDFilter.HEXLength)
                End If
            End If

            Return Nothing
        End Function

        Public Overrides Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oSourceType As System.Type) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Same parsing rules as the other filter converters; e.g. "2,12,,8" sets DECStart 2,
        ''' DECLength 12 and HEXLength 8, and the empty third item leaves HEXStart unchanged.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object) As Object
            If TypeOf oValue Is String Then
                If oContext.PropertyDescriptor.Category = "ID Filter" Then
                    Dim iIndex As Integer
                    Dim oItems() As String = Split(oValue & "", ",")

                    If m_oIDFilter Is Nothing Then
                        m_oIDFilter = New clsEM125KIDFilterOptions
                    End If

                    With m_oIDFilter
                        For iIndex = 0 To UBound(oItems)
                            If IsNumeric(oItems(iIndex)) Then
                                Select Case iIndex
                                    Case 0
                                        .DECStart = Val(oItems(iIndex))
                                    Case 1
                                        .DECLength = Val(oItems(iIndex))
                                    Case 2
                                        .HEXStart = Val(oItems(iIndex))
                                    Case 3
                                        .HEXLength = Val(oItems(iIndex))
                                End Select
                            End If
                        Next iIndex
                    End With

                    Return m_oIDFilter
                End If
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Felica filter: DEC pair at registers 154–155 with range 1–20, HEX pair at 234–235 with range
    ''' 1–16. Starts default to 1 and lengths to their maximum.
    ''' </summary>
    <Description("Felica ID Filter"), TypeConverter(GetType(RFIDConfigure.clsSkinBase.clsMultiplePropertyConverter)), RegisterAttribute(SourceType:=GetType(clsSkin2.clsFelicaIDFilterOptions))> _
       Public Class clsFelicaIDFilterOptions
        Inherits clsMultipleProperty

        Private m_iDEC_Start As Integer
        Private m_iDEC_Length As Integer
        Private m_iHEX_Start As Integer
        Private m_iHEX_Length As Integer
        Private m_oIDFilter As clsFelicaIDFilterOptions

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Fills the cache from registers 154, 155, 234 and 235 through the getters.
        ''' </summary>
        Public Sub New(ByRef oDataSource As clsDataSource)
            MyBase.New(oDataSource)

            m_iDEC_Start = DECStart
            m_iDEC_Length = DECLength
            m_iHEX_Start = HEXStart
            m_iHEX_Length = HEXLength
        End Sub

        Public Sub Update()
            DECStart = m_iDEC_Start
            DECLength = m_iDEC_Length
            HEXStart = m_iHEX_Start
            HEXLength = m_iHEX_Length

        End Sub


        ''' <summary>
        ''' Range 1–20 with default 1; like the other filters, the setter does not clamp to this
        ''' range.
        ''' </summary>
        <Description("Felica DEC Start (Value Range: 1~20)"), DisplayName("1. DEC Start"), RegisterAttribute(Register:=154, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=20), Category("ID Filter")> _
        Public Property DECStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Start = Propertys("DECStart")
                End If
                Return m_iDEC_Start
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Start = Value
                If IsHasDataSource() Then
                    Propertys("DECStart") = CByte(m_iDEC_Start)
                End If
            End Set
        End Property

        <RegisterAttribute(Register:=155, RegisterCount:=1, DefaultValue:=20, MinValue:=1, MaxValue:=20), Description("Felica DEC Length (Value Range: 1~20)"), DisplayName("2. DEC Length"), Category("ID Filter")> _
        Public Property DECLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iDEC_Length = Propertys("DECLength")
                End If
                Return m_iDEC_Length
            End Get
            Set(ByVal Value As Integer)
                m_iDEC_Length = Value
                If IsHasDataSource() Then
                    Propertys("DECLength") = CByte(m_iDEC_Length)
                End If
            End Set
        End Property

        ''' <summary>
        ''' HEX start for Felica, range 1–16, at register 234; HEX length at 235 defaults to 16.
        ''' </summary>
        <Description("Felica HEX Start (Value Range: 1~16)"), DisplayName("3. HEX Start"), RegisterAttribute(Register:=234, RegisterCount:=1, DefaultValue:=1, MinValue:=1, MaxValue:=16), Category("ID Filter")> _
        Public Property HEXStart() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Start = Propertys("HEXStart")
                End If
                Return m_iHEX_Start
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Start = Value
                If IsHasDataSource() Then
                    Propertys("HEXStart") = CByte(m_iHEX_Start)
                End If
            End Set
        End Property

        <Description("Felica HEX Length (Value Range: 1~16)"), DisplayName("4. HEX Length"), RegisterAttribute(Register:=235, RegisterCount:=1, DefaultValue:=16, MinValue:=1, MaxValue:=16), Category("ID Filter")> _
        Public Property HEXLength() As Integer
            Get
                If IsHasDataSource() Then
                    m_iHEX_Length = Propertys("HEXLength")
                End If
                Return m_iHEX_Length
            End Get
            Set(ByVal Value As Integer)
                m_iHEX_Length = Value
                If IsHasDataSource() Then
                    Propertys("HEXLength") = CByte(m_iHEX_Length)
                End If
            End Set
        End Property


        Public Overrides Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oDestinationType As System.Type) As Boolean
            Return True
        End Function


        ''' <summary>
        ''' With the defaults, this returns "1, 20, 1, 16".
        ''' </summary>
        Public Overrides Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object, ByRef oDestinationType As System.Type) As Object
            If oDestinationType Is GetType(String) Then
                If TypeOf oValue Is clsFelicaIDFilterOptions Then
                    m_oIDFilter = oValue

                    Return String.Format("{0}, {1}, {2}, {3}", m_oIDFilter.DECStart, m_oIDFilter.DECLength, m_oIDFilter.HEXStart, m_oIDFilter.HEXLength)
                End If
            End If

            Return Nothing
        End Function

        Public Overrides Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oSourceType As System.Type) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Same parsing rules as the other filter converters; with no earlier ConvertTo, a new
        ''' detached clsFelicaIDFilterOptions is filled and returned.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object) As Object
            If TypeOf oValue Is String Then
                If oContext.PropertyDescriptor.Category = "ID Filter" Then
                    Dim iIndex As Integer
                    Dim oItems() As String = Split(oValue & "", ",")

                    If m_oIDFilter Is Nothing Then
                        m_oIDFilter = New clsFelicaIDFilterOptions
                    End If

                    With m_oIDFilter
                        For iIndex = 0 To UBound(oItems)
                            If IsNumeric(oItems(iIndex)) Then
                                Select Case iIndex
                                    Case 0
                                        .DECStart = Val(oItems(iIndex))
                                    Case 1
                                        .DECLength = Val(oItems(iIndex))
                                    Case 2
                                        .HEXStart = Val(oItems(iIndex))
                                    Case 3
                                        .HEXLength = Val(oItems(iIndex))
                                End Select
                            End If
                        Next iIndex
                    End With

                    Return m_oIDFilter
                End If
            End If

            Return Nothing
        End Function
    End Class
#End Region

    ''' <summary>
    ''' The getter builds a new instance on each read, loading its four registers from
    ''' m_oDataSource, so the grid always shows stored values. The setter first attaches this skin's
    ''' data source to the incoming object, so that Update writes the object's cached fields into
    ''' this skin's registers. Value must not be Nothing.
    ''' </summary>
    <DisplayName("Mifare 1K"), Description("Mifare 1K ID Filters"), Category("ID Filter")> _
    Property Mifare1KFilter() As clsMifare1KIDFilterOptions
        Get
            Return New clsMifare1KIDFilterOptions(m_oDataSource)
        End Get
        Set(ByVal Value As clsMifare1KIDFilterOptions)
            Value.SetDataSource(m_oDataSource)
            Value.Update()
        End Set
    End Property

    ''' <summary>
    ''' Same read-fresh, attach-then-Update pattern as Mifare1KFilter, over registers 146–147 and
    ''' 226–227.
    ''' </summary>
    <DisplayName("Mifare 4K"), Description("Mifare 4K ID Filters"), Category("ID Filter")> _
    Property Mifare4KFilter() As clsMifare4KIDFilterOptions
        Get
            Return New clsMifare4KIDFilterOptions(m_oDataSource)
        End Get
        Set(ByVal Value As clsMifare4KIDFilterOptions)
            Value.SetDataSource(m_oDataSource)
            Value.Update()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for Mifare Ultra Light, over registers 148–149 and 228–229.
    ''' </summary>
    <DisplayName("Mifare Ultra Light"), Description("Mifare Ultra Light ID Filters"), Category("ID Filter")> _
    Property MifareUltraLightFilter() As clsMifareUltraLightIDFilterOptions
        Get
            Return New clsMifareUltraLightIDFilterOptions(m_oDataSource)
        End Get
        Set(ByVal Value As clsMifareUltraLightIDFilterOptions)
            Value.SetDataSource(m_oDataSource)
            Value.Update()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for EM 125K, over registers 152–153 and 232–233.
    ''' </summary>
    <DisplayName("EM 125K"), Description("EM 125K ID Filters"), Category("ID Filter")> _
    Property EM125KFilter() As clsEM125KIDFilterOptions
        Get
            Return New clsEM125KIDFilterOptions(m_oDataSource)
        End Get
        Set(ByVal Value As clsEM125KIDFilterOptions)
            Value.SetDataSource(m_oDataSource)
            Value.Update()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for Felica, over registers 154–155 and 234–235; values parsed by ConvertFrom
    ''' reach storage through this setter's Update call.
    ''' </summary>
    <DisplayName("Felica"), Description("Felica ID Filters"), Category("ID Filter")> _
    Property FelicaFilter() As clsFelicaIDFilterOptions
        Get
            Return New clsFelicaIDFilterOptions(m_oDataSource)
        End Get
        Set(ByVal Value As clsFelicaIDFilterOptions)
            Value.SetDataSource(m_oDataSource)
            Value.Update()
        End Set
    End Property
End Class
