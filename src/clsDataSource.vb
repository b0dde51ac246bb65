''' <summary>
''' Keeps an in-memory image of device registers, plus four identity strings, and lets callers read
''' and write it as whole bytes, single bits, bit fields that cross byte boundaries, 16- and 32-bit
''' integers, strings and hex text. A position given as a Double is read as byte.bit, with the first
''' decimal digit as the bit number. DoubleToByteBit splits that position, and the typed accessors
''' pass their work to the two RegisterBytes overloads. Most setters raise OnValueChanged with the
''' instance as sender. The Double-indexed RegisterBytes setter raises it only when some byte
''' actually changed. The constructor sizes the buffer to 512 bytes, so indexed access works from
''' the start.
''' </summary>
Public Class clsDataSource
	''' <summary>
	''' Register image that every accessor below reads and writes. RegisterBuffer returns this same
	''' array, so writes through that reference change it without raising OnValueChanged.
	''' </summary>
	Dim m_bRegisters() As Byte
	Dim m_szDeviceName As String = "FL20"
	Dim m_szFirmwareIdentity As String = "PGM-TXXXX"
	Dim m_szFirmwareVersion As String = "V1.0R0"
	Dim m_szConnectTo As String = "COM1"

	Public Event OnValueChanged(ByRef oSender As Object)

	Public Sub New()
		' Starts with 512 zeroed registers.
		RegisterBufferSize = 512
	End Sub

	Public Property RegisterBufferSize() As Integer
		Get
			Dim nResult As Integer
			If m_bRegisters IsNot Nothing Then
				nResult = m_bRegisters.Length
			Else
				nResult = 0
			End If
			Return nResult
		End Get
		Set(ByVal value As Integer)
			' ReDim to value - 1 gives exactly value bytes, so 0 gives an empty array. Preserve
			' keeps existing bytes up to the new length and zero-fills any growth.
			If (m_bRegisters Is Nothing) Then
				ReDim m_bRegisters(value - 1)
			Else
				ReDim Preserve m_bRegisters(value - 1)
			End If
		End Set
	End Property

	Public Property RegisterBuffer() As Byte()
		Get
			Return m_bRegisters
		End Get
		Set(ByVal value As Byte())
			If (m_bRegisters Is Nothing) OrElse (value Is Nothing) Then
				Return
			End If
			' Copies only as many bytes as both arrays hold. The internal array is never replaced
			' or resized: longer input is truncated, and shorter input leaves the tail registers
			' unchanged. The event fires even when no byte differs.
			If value.Length > m_bRegisters.Length Then
				Array.Copy(value, m_bRegisters, m_bRegisters.Length)
			Else
				Array.Copy(value, m_bRegisters, value.Length)
			End If
			RaiseEvent OnValueChanged(Me)
		End Set
	End Property

	Public Property RegisterBufferHex() As String
		Get
			Dim oSb As New System.Text.StringBuilder
			Dim szResult As String = Nothing
			If m_bRegisters IsNot Nothing Then
				For nIndex As Integer = 0 To m_bRegisters.Length - 1
					' Adding 256 makes Hex return three digits, e.g. 10 gives "10A", so Right
					' keeps two with a leading zero: "0A".
					oSb.Append(Microsoft.VisualBasic.Right(Hex(256 + m_bRegisters(nIndex)), 2))
				Next
				szResult = oSb.ToString()
			End If
			Return szResult
		End Get
		Set(ByVal value As String)
			If value Is Nothing Then
				Return
			End If
			' Rounds up to whole bytes. With an odd length the last character is parsed alone, so
			' "ABC" gives AB then 0C.
			Dim nLength As Integer = (value.Length + 1) >> 1
			Dim bBuffer((nLength - 1)) As Byte
			Dim nIndex As Integer = 0
			For nPtr As Integer = 1 To value.Length Step 2
				bBuffer(nIndex) = CByte(Val("&H" + (Mid(value, nPtr, 2))))
				nIndex += 1
			Next
			' Goes through RegisterBuffer, so the same length limit and event apply.
			Me.RegisterBuffer = bBuffer
		End Set
	End Property

	Public Property DeviceName() As String
		Get
			Return m_szDeviceName
		End Get
		Set(ByVal value As String)
			m_szDeviceName = value
			RaiseEvent OnValueChanged(Me)
		End Set
	End Property

	Public Property FirmwareIdentity() As String
		Get
			Return m_szFirmwareIdentity
		End Get
		Set(ByVal value As String)
			m_szFirmwareIdentity = value
			RaiseEvent OnValueChanged(Me)
		End Set
	End Property

	Public Property FirmwareVersion() As String
		Get
			Return m_szFirmwareVersion
		End Get
		Set(ByVal value As String)
			m_szFirmwareVersion = value
			RaiseEvent OnValueChanged(Me)
		End Set
	End Property

	Public Property ConnectTo() As String
		Get
			Return m_szConnectTo
		End Get
		Set(ByVal value As String)
			m_szConnectTo = value
			RaiseEvent OnValueChanged(Me)
		End Set
	End Property

	''' <summary>
	''' The integer part becomes the byte and the first decimal digit the bit. The 0.09 absorbs
	''' binary rounding: 2.3 - 2 gives 0.2999..., which plus 0.09 times 10 truncates to 3. And 7
	''' keeps the bit in 0 to 7, so a digit of 8 or 9 wraps to bit 0 or 1.
	''' </summary>
	Private Sub DoubleToByteBit(ByRef dblValue As Double, ByRef iByte As Integer, ByRef iBit As Integer)
		Dim dblInt As Double
		dblInt = Int(dblValue)
		iByte = CInt(dblInt)
		If dblInt = dblValue Then
			iBit = 0
		Else
			iBit = CInt(Int((dblValue - dblInt + 0.09) * 10)) And 7
		End If
	End Sub

	''' <summary>
	''' Indexed by bit number: the first table sets one bit, and the second, its complement, clears
	''' it.
	''' </summary>
	Private m_bBitMasks() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}
	Private m_bNotBitMasks() As Byte = {254, 253, 251, 247, 239, 223, 191, 127}

#Region " Byte "
	''' <summary>
	''' Out-of-range indexes are swallowed. The getter returns 0, and the setter changes nothing and
	''' raises no event because the exception skips RaiseEvent.
	''' </summary>
	Default Public Property Register(ByVal Index As Integer) As Byte
		Get
			Dim nValue As Byte
			Try
				nValue = m_bRegisters(Index)
			Catch ex As Exception
			End Try
			Return nValue
		End Get
		Set(ByVal value As Byte)
			Try
				m_bRegisters(Index) = value
				RaiseEvent OnValueChanged(Me)
			Catch ex As Exception
			End Try
		End Set
	End Property

	''' <summary>
	''' Index 5.3 means bit 3 of byte 5. The getter returns 1 when the bit is set, otherwise 0,
	''' including on a bad index.
	''' </summary>
	Public Property RegisterBit(ByVal Index As Double) As Byte
		Get
			Dim nResult As Byte = 0
			Try
				Dim iBit, iByte As Integer
				DoubleToByteBit(Index, iByte, iBit)
				If (m_bRegisters(iByte) And m_bBitMasks(iBit)) Then nResult = 1
			Catch ex As Exception
			End Try
			Return nResult
		End Get
		Set(ByVal bValue As Byte)
			Try
				Dim iBit, iByte As Integer
				DoubleToByteBit(Index, iByte, iBit)
				' Only 1 sets the bit; any other value, such as 2, clears it.
				If bValue = 1 Then
					m_bRegisters(iByte) = m_bRegisters(iByte) Or m_bBitMasks(iBit)
				Else
					m_bRegisters(iByte) = m_bRegisters(iByte) And m_bNotBitMasks(iBit)
				End If
				RaiseEvent OnValueChanged(Me)
			Catch ex As Exception
			End Try
		End Set
	End Property

	Public Property RegisterBoolean(ByVal Index As Double) As Boolean
		Get
			Dim nResult As Boolean = False
			Try
				Dim iBit, iByte As Integer
				DoubleToByteBit(Index, iByte, iBit)
				If (m_bRegisters(iByte) And m_bBitMasks(iBit)) Then nResult = True
			Catch ex As Exception
			End Try
			Return nResult
		End Get
		Set(ByVal bValue As Boolean)
			Try
				Dim iBit, iByte As Integer
				DoubleToByteBit(Index, iByte, iBit)
				If bValue Then
					m_bRegisters(iByte) = m_bRegisters(iByte) Or m_bBitMasks(iBit)
				Else
					m_bRegisters(iByte) = m_bRegisters(iByte) And m_bNotBitMasks(iBit)
				End If
				RaiseEvent OnValueChanged(Me)
			Catch ex As Exception
			End Try
		End Set
	End Property

	Public Property RegisterBytes(ByVal Index As Integer, ByVal Count As Integer) As Byte()
		Get
			Dim vBytes() As Byte = Nothing
			' Count 0 gives an empty array. Array.Copy checks bounds before copying, so an
			' out-of-range span returns Count zero bytes.
			ReDim vBytes(Count - 1)
			Try
				Array.Copy(m_bRegisters, Index, vBytes, 0, Count)
			Catch ex As Exception
			End Try
			Return vBytes
		End Get
		Set(ByVal bValues() As Byte)
			Try
				' Short input is zero-padded to Count, so missing bytes are written as 0 rather
				' than left unchanged. ReDim replaces only the local reference, not the caller's
				' array.
				If bValues.Length < Count Then ReDim Preserve bValues(Count - 1)
				Array.Copy(bValues, 0, m_bRegisters, Index, Count)
				RaiseEvent OnValueChanged(Me)
			Catch ex As Exception
			End Try
		End Set
	End Property

	''' <summary>
	''' Index and Count both use byte.bit notation: Count 1.4 means one byte and four bits, 12 bits
	''' in all. Bits are packed into the result from bit 0 of its first byte upward.
	''' </summary>
	Public Property RegisterBytes(ByVal Index As Double, ByVal Count As Double) As Byte()
		Get
			Dim bMask_Slf As Byte
			Dim bMask_Rit As Byte
			Dim vResult() As Byte = Nothing
			Dim nPtr As Integer
			Dim iBitStart, iByteStart As Integer
			Dim iBitCount, iByteCount As Integer
			DoubleToByteBit(Index, iByteStart, iBitStart)
			DoubleToByteBit(Count, iByteCount, iBitCount)
			' With both positions byte-aligned this is a plain byte copy, and Count 0 returns
			' Nothing.
			If (iBitStart = 0) AndAlso (iBitCount = 0) Then
				If (iByteCount > 0) Then
					ReDim vResult(iByteCount - 1)
					Try
						Array.Copy(m_bRegisters, iByteStart, vResult, 0, iByteCount)
					Catch ex As Exception
					End Try
				End If
			Else
				If iBitCount = 0 Then
					' An extra result byte holds the leftover bits, so Count 1.4 gives two bytes.
					ReDim vResult(iByteCount - 1)
				Else
					ReDim vResult(iByteCount)
				End If
				' iBitMax is the number of bits left in the first register byte from iBitStart up,
				' e.g. 4 for start 2.4. iLenBits counts the bits still to copy. bMask_Slf covers
				' the low iBitStart bits and bMask_Rit the rest, e.g. 0F and F0 for bit 4.
				Dim iBitMax As Integer = 8 - iBitStart
				Dim iLenBits As Integer = (iByteCount << 3) + iBitCount
				bMask_Slf = CByte((1 << iBitStart) - 1)
				bMask_Rit = CByte(255 - bMask_Slf)
				Dim iByteIndex As Integer = iByteStart
				' When the start is on a byte boundary, whole bytes are copied and the last result
				' byte keeps only its low iLenBits bits. For Index 3.0 and Count 1.4, byte 3 is
				' copied and byte 4 is masked with 0F.
				If iBitStart = 0 Then
					For nPtr = 0 To vResult.Length - 1
						Try
							If iLenBits > 7 Then
								vResult(nPtr) = m_bRegisters(iByteIndex)
								iLenBits -= 8
								iByteIndex += 1
							ElseIf (iLenBits > 0) Then
								bMask_Slf = CByte((1 << iLenBits) - 1)
								vResult(nPtr) = m_bRegisters(iByteIndex) And bMask_Slf
							Else
								Exit For
							End If
						Catch ex2 As Exception
							' A register index past the end stops the loop, and result bytes not
							' yet filled stay 0.
							Exit For
						End Try
					Next
				Else
					' Each result byte takes the top iBitMax bits of one register byte, shifted
					' down, and the low iBitStart bits of the next, shifted up. With Index 2.4 and
					' Count 1.0, bits 4 to 7 of byte 2 become bits 0 to 3, and bits 0 to 3 of byte
					' 3 become bits 4 to 7.
					For nPtr = 0 To vResult.Length - 1
						Try
							If iLenBits < iBitMax Then
								' When fewer bits are wanted than remain in this register byte,
								' only those are masked, e.g. 3 bits from bit 4 use mask 70, and
								' the field ends here.
								bMask_Rit = CByte(((1 << iLenBits) - 1) << iBitStart)
								vResult(nPtr) = (m_bRegisters(iByteIndex) And bMask_Rit) >> (iBitStart And 7)
								iLenBits = 0
							Else
								vResult(nPtr) = m_bRegisters(iByteIndex) >> (iBitStart And 7)
								iLenBits -= iBitMax
							End If
							iByteIndex += 1
							If iLenBits > 0 Then
								' The next register byte supplies its low iBitStart bits, or only
								' iLenBits of them at the end of the field.
								If iLenBits < iBitStart Then
									bMask_Slf = CByte((1 << iLenBits) - 1)
									vResult(nPtr) = vResult(nPtr) Or ((m_bRegisters(iByteIndex) And bMask_Slf) << (iBitMax And 7))
									iLenBits = 0
								Else
									vResult(nPtr) = vResult(nPtr) Or (m_bRegisters(iByteIndex) << (iBitMax And 7))
									iLenBits -= iBitStart
								End If
							End If
						Catch ex3 As Exception
							Exit For
						End Try
					Next
				End If
			End If
			Return vResult
		End Get
		Set(ByVal bValues() As Byte)
			Dim bValueChanged As Boolean = False
			Dim bMask_Slf As Byte
			Dim bMask_Rit As Byte
			Dim bNewValue As Byte
			Dim nPtr As Integer
			Dim iBitStart, iByteStart As Integer
			Dim iBitCount, iByteCount As Integer
			DoubleToByteBit(Index, iByteStart, iBitStart)
			DoubleToByteBit(Count, iByteCount, iBitCount)
			If (iBitStart = 0) AndAlso (iBitCount = 0) Then
				If (iByteCount > 0) Then
					Try
						' A short input is zero-padded. The compare loop only decides whether to
						' raise the event; the copy happens either way.
						If bValues.Length < iByteCount Then ReDim Preserve bValues(iByteCount - 1)
						For nPtr = 0 To iByteCount - 1
							If bValues(nPtr) <> m_bRegisters(iByteStart + nPtr) Then
								bValueChanged = True
								Exit For
							End If
						Next
						Array.Copy(bValues, 0, m_bRegisters, iByteStart, iByteCount)
						If bValueChanged Then
							RaiseEvent OnValueChanged(Me)
						End If
					Catch ex As Exception
					End Try
				End If
			Else
				Dim iBitMax As Integer = 8 - iBitStart
				Dim iLenBits As Integer = (iByteCount << 3) + iBitCount
				bMask_Slf = CByte((1 << iBitStart) - 1)
				bMask_Rit = CByte(255 - bMask_Slf)
				Dim iByteIndex As Integer = iByteStart
				' When the start is on a byte boundary, whole value bytes replace register bytes.
				' The final partial byte replaces only its low iLenBits bits and keeps the others.
				If (iBitStart = 0) Then
					For nPtr = 0 To bValues.Length - 1
						Try
							If iLenBits > 7 Then
								If m_bRegisters(iByteIndex) <> bValues(nPtr) Then bValueChanged = True
								m_bRegisters(iByteIndex) = bValues(nPtr)
								iLenBits -= 8
								iByteIndex += 1
							ElseIf (iLenBits > 0) Then
								bMask_Slf = CByte((1 << iLenBits) - 1)
								bMask_Rit = CByte(255 - bMask_Slf)
								' iBitMax is 8 here and 8 And 7 is 0, so the value byte is not
								' shifted. With 4 leftover bits the mask is 0F.
								bNewValue = (m_bRegisters(iByteIndex) And bMask_Rit) Or ((bValues(nPtr) >> (iBitMax And 7)) And bMask_Slf)
								If m_bRegisters(iByteIndex) <> bNewValue Then bValueChanged = True
								m_bRegisters(iByteIndex) = bNewValue
								iLenBits = 0
							Else
								Exit For
							End If
						Catch ex2 As Exception
							Exit For
						End Try
					Next
				Else
					' This mirrors the getter. The low iBitMax bits of each value byte fill the
					' register byte from iBitStart upward, and its high bits go into the low bits of
					' the next register byte.
					For nPtr = 0 To bValues.Length - 1
						' Stops once iLenBits bits are written, so extra value bytes are ignored.
						If iLenBits <= 0 Then Exit For
						Try
							If iLenBits < iBitMax Then
								bMask_Rit = CByte(((1 << iLenBits) - 1) << iBitStart)
								' The masks changed here and in the short tail below are set only
								' in steps that also zero iLenBits. The masks set before the loop
								' therefore stay valid for every full step.
								bMask_Slf = CByte(255 - bMask_Rit)
								bNewValue = (m_bRegisters(iByteIndex) And bMask_Slf) Or ((bValues(nPtr) << (iBitStart And 7)) And bMask_Rit)
								If m_bRegisters(iByteIndex) <> bNewValue Then bValueChanged = True
								m_bRegisters(iByteIndex) = bNewValue
								iLenBits = 0
							Else
								' bMask_Slf keeps the register's bits below iBitStart. Shifting
								' left drops the value's top iBitStart bits, which the next-byte
								' step writes.
								bNewValue = (m_bRegisters(iByteIndex) And bMask_Slf) Or (bValues(nPtr) << (iBitStart And 7))
								If m_bRegisters(iByteIndex) <> bNewValue Then bValueChanged = True
								m_bRegisters(iByteIndex) = bNewValue
								iLenBits -= iBitMax
							End If
							iByteIndex += 1
							If iLenBits > 0 Then
								If iLenBits < iBitStart Then
									bMask_Slf = CByte((1 << iLenBits) - 1)
									bMask_Rit = CByte(255 - bMask_Slf)
									bNewValue = (m_bRegisters(iByteIndex) And bMask_Rit) Or ((bValues(nPtr) >> (iBitMax And 7)) And bMask_Slf)
									If m_bRegisters(iByteIndex) <> bNewValue Then bValueChanged = True
									m_bRegisters(iByteIndex) = bNewValue
									iLenBits = 0
								Else
									' bMask_Rit keeps the next register byte's bits from iBitStart
									' up, and the value's top iBitStart bits land in its low bits.
									bNewValue = (m_bRegisters(iByteIndex) And bMask_Rit) Or (bValues(nPtr) >> (iBitMax And 7))
									If m_bRegisters(iByteIndex) <> bNewValue Then bValueChanged = True
									m_bRegisters(iByteIndex) = bNewValue
									iLenBits -= iBitStart
								End If
							End If
						Catch ex3 As Exception
							Exit For
						End Try
					Next
				End If
				' Raised once, and only if some register byte took a new value.
				If bValueChanged Then RaiseEvent OnValueChanged(Me)
			End If
		End Set
	End Property
#End Region

#Region "   "
	Public Property RegisterByte(ByVal Index As Integer) As Byte
		Get
			Return Register(Index)
		End Get
		Set(ByVal value As Byte)
			Register(Index) = value
		End Set
	End Property
	''' <summary>
	''' Count 1 reads a whole byte. A fractional Count reads a narrower field: Index 2.0 with Count
	''' 0.4 gives the low 4 bits of byte 2. When RegisterBytes returns Nothing, the caught index
	''' error leaves 0.
	''' </summary>
	Public Property RegisterByte(ByVal Index As Double, ByVal Optional Count As Double = 1) As Byte
		Get
			Dim bResult() As Byte = RegisterBytes(Index, Count)
			Dim nResult As Byte
			Try
				nResult = bResult(0)
			Catch ex As Exception
			End Try
			Return nResult
		End Get
		Set(ByVal value As Byte)
			RegisterBytes(Index, Count) = New Byte() {value}
		End Set
	End Property
	''' <summary>
	''' Reads Count bytes and zero-pads them to two before conversion, so Count 1 yields that byte
	''' zero-extended. BitConverter uses the platform's byte order.
	''' </summary>
	Public Property RegisterUShort(ByVal Index As Integer, ByVal Optional Count As Integer = 2) As UShort
		Get
			Dim bResult() As Byte = RegisterBytes(Index, Count)
			Dim nResult As Integer
			Try
				If bResult.Length < 2 Then ReDim Preserve bResult(1)
				nResult = System.BitConverter.ToUInt16(bResult, 0)
			Catch ex As Exception
			End Try
			Return CUShort(nResult)
		End Get
		Set(ByVal nValue As UShort)
			' GetBytes gives two bytes. RegisterBytes writes Count of them, padding with zeros
			' when Count is larger.
			RegisterBytes(Index, Count) = System.BitConverter.GetBytes(nValue)
		End Set
	End Property
	''' <summary>
	''' In this overload Index and Count are byte.bit positions, so Count 1.4 reads 12 bits through
	''' the bit-level RegisterBytes.
	''' </summary>
	Public Property RegisterUShort(ByVal Index As Double, ByVal Optional Count As Double = 2) As UShort
		Get
			Dim bResult() As Byte = RegisterBytes(Index, Count)
			Dim nResult As Integer
			Try
				If bResult.Length < 2 Then ReDim Preserve bResult(1)
				nResult = System.BitConverter.ToUInt16(bResult, 0)
			Catch ex As Exception
			End Try
			Return CUShort(nResult)
		End Get
		Set(ByVal nValue As UShort)
			RegisterBytes(Index, Count) = System.BitConverter.GetBytes(nValue)
		End Set
	End Property

	''' <summary>
	''' Works like RegisterUShort with four bytes and a signed result. A short read is zero-padded,
	''' so Count 2 over FF FF gives 65535, not -1.
	''' </summary>
	Public Property RegisterInteger(ByVal Index As Integer, ByVal Optional Count As Integer = 4) As Integer
		Get
			Dim bResult() As Byte = RegisterBytes(Index, Count)
			Dim nResult As Integer
			Try
				If bResult.Length < 4 Then ReDim Preserve bResult(3)
				nResult = System.BitConverter.ToInt32(bResult, 0)
			Catch ex As Exception
			End Try
			Return nResult
		End Get
		Set(ByVal iValue As Integer)
			RegisterBytes(Index, Count) = System.BitConverter.GetBytes(iValue)
		End Set
	End Property
	Public Property RegisterInteger(ByVal Index As Double, ByVal Optional Count As Double = 4) As Integer
		Get
			Dim bResult() As Byte = RegisterBytes(Index, Count)
			Dim nResult As Integer
			Try
				If bResult.Length < 4 Then ReDim Preserve bResult(3)
				nResult = System.BitConverter.ToInt32(bResult, 0)
			Catch ex As Exception
			End Try
			Return nResult
		End Get
		Set(ByVal iValue As Integer)
			RegisterBytes(Index, Count) = System.BitConverter.GetBytes(iValue)
		End Set
	End Property

	''' <summary>
	''' With bIsNullString, the text ends at the first 0 or 255 byte, and an empty result is
	''' returned as Nothing. Text is decoded and encoded with Encoding.Default.
	''' </summary>
	Public Property RegisterString(ByVal Index As Integer, ByVal Count As Integer, ByVal Optional bIsNullString As Boolean = True) As String
		Get
			Dim vBytes() As Byte = Nothing
			Dim nPtr, nLength As Integer
			Dim szResult As String = Nothing
			Try
				ReDim vBytes(Count - 1)
				Array.Copy(m_bRegisters, Index, vBytes, 0, Count)
				nLength = vBytes.Length
				If bIsNullString Then
					For nPtr = 0 To Count - 1
						If (vBytes(nPtr) = 255) OrElse (vBytes(nPtr) = 0) Then
							nLength = nPtr
							Exit For
						End If
					Next
				End If

				If nLength > 0 Then
					szResult = System.Text.Encoding.Default.GetString(vBytes, 0, nLength)
				End If
			Catch ex As Exception
			End Try
			Return szResult
		End Get
		Set(ByVal value As String)
			Dim bBytes() As Byte = Nothing
			Dim nLength, nPtr As Integer
			Try
				bBytes = System.Text.Encoding.Default.GetBytes(value)
				nLength = bBytes.Length
				' Padding beyond the string is 255 when bIsNullString, otherwise 0. A string
				' longer than Count is cut to Count bytes, which may split a multi-byte character.
				If nLength < Count Then ReDim Preserve bBytes(Count - 1)
				If bIsNullString Then
					For nPtr = nLength To Count - 1
						bBytes(nPtr) = 255
					Next
				End If
				Array.Copy(bBytes, 0, m_bRegisters, Index, Count)
			Catch ex As Exception
			End Try
		End Set
	End Property
	''' <summary>
	''' Follows the same rules as the integer overload, but moves the bytes through the bit-level
	''' RegisterBytes, so Index and Count may be byte.bit values.
	''' </summary>
	Public Property RegisterString(ByVal Index As Double, ByVal Count As Double, ByVal Optional bIsNullString As Boolean = True) As String
		Get
			Dim vBytes() As Byte = Nothing
			Dim nPtr, nLength As Integer
			Dim szResult As String = Nothing
			Try
				vBytes = RegisterBytes(Index, Count)
				nLength = vBytes.Length
				If bIsNullString Then
					For nPtr = 0 To vBytes.Length - 1
						If (vBytes(nPtr) = 255) OrElse (vBytes(nPtr) = 0) Then
							nLength = nPtr
							Exit For
						End If
					Next
				End If

				If nLength > 0 Then
					szResult = System.Text.Encoding.Default.GetString(vBytes, 0, nLength)
				End If
			Catch ex As Exception
			End Try
			Return szResult
		End Get
		Set(ByVal value As String)
			Dim bBytes() As Byte = Nothing
			Dim nLength, nPtr As Integer
			Try
				bBytes = System.Text.Encoding.Default.GetBytes(value)
				nLength = bBytes.Length
				If nLength < Count Then ReDim Preserve bBytes(CInt(Count - 1))
				If bIsNullString Then
					For nPtr = nLength To CInt(Count - 1)
						bBytes(nPtr) = 255
					Next
				End If
				RegisterBytes(Index, Count) = bBytes
			Catch ex As Exception
			End Try
		End Set
	End Property
#End Region

End Class
