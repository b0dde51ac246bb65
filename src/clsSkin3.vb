''' <summary>
''' Describes one device's settings for a property grid, centred on an output-interface choice
''' stored as one byte in register 211 and shown as a name picked from a fixed list. Two nested
''' sources each build a shared list once, on first request, and return that same instance to every
''' later caller. One maps interface codes to names. The other maps 0 to "(Disable)" and 1–254 to
''' ASCII labels. The indexed Propertys accessor reads and writes named properties through
''' m_oMyProperties and turns any failure into Nothing or a silent no-op. IsRS232OutputDevice
''' decides by comparing the displayed name.
''' </summary>
Public Class clsSkin3
	Inherits clsSkinBase

	''' <summary>
	''' Code 255 is both the RS232 list entry and the register default, so an unset register reads
	''' as "RS232(UART)".
	''' </summary>
	Private Const RS232_OUTPUT_INTERFACE As Integer = 255

	Public Enum iParityConstants
		None = 0
		Odd = 1
		Even = 2
		Space = 3
		Mark = 4
	End Enum

	Public Enum iEnableDisableConstants
		Disable = 0
		Enable = 1
	End Enum

	Public Enum iOutputHexDecConstants
		Dec = 0
		Hex = 1
	End Enum

	Private Class clsOutputInterfaceSource
		Inherits clsSkinBase.clsEnumStringsSource

		Private Shared m_oEnumStrings As clsSkinBase.clsEnumStrings

		Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsSkinBase.clsEnumStrings) As Boolean
			Dim bReturn As Boolean = False
			If m_oEnumStrings Is Nothing Then
				m_oEnumStrings = New clsSkinBase.clsEnumStrings
				With m_oEnumStrings
					.AddItem(0, "Wiegand")
					.AddItem(1, "Magnetic")
					.AddItem(2, "RX Line Select")
					' This text must stay identical to the string tested in IsRS232OutputDevice,
					' or that check stops matching.
					.AddItem(RS232_OUTPUT_INTERFACE, "RS232(UART)")
				End With
			End If
			If m_oEnumStrings IsNot Nothing Then
				oEnumStrings = m_oEnumStrings
				bReturn = True
			End If
			Return bReturn
		End Function
	End Class

	Private Class clsASCIITableSource
		Inherits clsSkinBase.clsEnumStringsSource

		Private Shared m_oEnumStrings As clsSkinBase.clsEnumStrings

		Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsSkinBase.clsEnumStrings) As Boolean
			Dim bReturn As Boolean = False
			If m_oEnumStrings Is Nothing Then
				m_oEnumStrings = New clsSkinBase.clsEnumStrings
				With m_oEnumStrings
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
					' Codes 33 to 126 show the character itself, for example 65 becomes "065 - A".
					Dim iIndex As Integer
					For iIndex = 33 To 126
						.AddItem(iIndex, Format(iIndex, "000 - ") & Chr(iIndex))
					Next
					' Codes 127 to 254 show two hex digits instead, for example 200 gives Hex(456)
					' = "1C8", trimmed to "C8", so the label is "200 - &HC8"; 255 gets no entry.
					For iIndex = 127 To 254
						.AddItem(iIndex, Format(iIndex, "000 - &H") & Right(Hex(256 + iIndex), 2))
					Next
				End With
			End If
			If m_oEnumStrings IsNot Nothing Then
				oEnumStrings = m_oEnumStrings
				bReturn = True
			End If
			Return bReturn
		End Function
	End Class

	Public Sub New(ByRef oDataSource As clsDataSource)
		MyBase.New(oDataSource)
	End Sub

	Public Overrides Function IsRS232OutputDevice() As Boolean
		Dim bReturn As Boolean = False
		' The comparison is on the display name, not the byte code, so changing the list text
		' changes this result.
		If OutputInterface = "RS232(UART)" Then
			bReturn = True
		End If
		Return bReturn
	End Function

	<System.ComponentModel.Browsable(False)> _
	Public Overrides Property Propertys(ByVal szPropertyName As String) As Object
		Get
			Dim oReturn As Object = Nothing
			Try
				' An unknown name or a failing getter yields Nothing instead of an exception.
				oReturn = m_oMyProperties(szPropertyName).GetValue(Me)
			Catch ex As System.Exception
				'Ignore Exceptions, return nothing
			End Try
			Return oReturn
		End Get
		Set(ByVal value)
			Try
				' If the name is unknown or the value is rejected, the property keeps its old
				' value and no error reaches the caller.
				m_oMyProperties(szPropertyName).SetValue(Me, value)
			Catch ex As System.Exception
				'Ignore exceptions ignore the set fails
			End Try
		End Set
	End Property

	<System.ComponentModel.TypeConverter(GetType(clsSkinBase.clsValuesConverter))> _
	<System.ComponentModel.DisplayName("Output Interface")> _
	<clsSkinBase.RegisterAttribute(Register:=211, RegisterCount:=1, DefaultValue:=RS232_OUTPUT_INTERFACE, SourceType:=GetType(clsSkin3.clsOutputInterfaceSource))> _
	<System.ComponentModel.Description("Must RESTART the device after setting the output interface.")> _
	<System.ComponentModel.Category("General")> _
	Public Property OutputInterface() As String
		Get
			' The property name is passed as a string literal, so renaming the property also means
			' updating this literal and the one in the setter.
			Return Me.RegisterByteByString("OutputInterface")
		End Get
		Set(ByVal value As String)
			Try
				' A value the helper cannot accept is dropped, leaving the register unchanged.
				Me.RegisterByteByString("OutputInterface") = value
			Catch ex As System.Exception
				'Ignore all exceptions, Don't set the property
			End Try
		End Set
	End Property

End Class
