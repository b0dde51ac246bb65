Imports System.ComponentModel.TypeConverter

Partial Public Class clsSkinBase

#Region "Property get/set"

#Region "Register property with byte"

#Region "Register property with byte by property name"
    ''' <summary>
    ''' Instance wrapper that resolves the register attribute for szPropertyName with
    ''' GetRegisterAttribute and hands it to the shared RegisterByte accessor along with this skin's
    ''' m_oDataSource. Reads and writes therefore get that accessor's range check and its silent
    ''' handling of failures.
    ''' </summary>
    Protected Property RegisterByte(ByVal szPropertyName As String) As Byte
        Get
            ' Looks up the attribute by property name on every access.
            Return RegisterByte(GetRegisterAttribute(szPropertyName), _
                                m_oDataSource)
        End Get
        Set(ByVal Value As Byte)
            ' The write resolves the attribute again rather than reusing the one the getter found,
            ' so it goes through the shared setter's Min/Max check before anything reaches the
            ' data source.
            RegisterByte(GetRegisterAttribute(szPropertyName), _
                         m_oDataSource) = Value
        End Set
    End Property
#End Region

#Region "Byte convert enum strings property"

#Region "Register property with string values by property name"
    ''' <summary>
    ''' Instance wrapper for the name-based text view of a byte register. Both directions go through
    ''' the shared RegisterByteByString, which reads or writes the underlying byte through
    ''' RegisterByte.
    ''' </summary>
    Protected Property RegisterByteByString(ByVal szPropertyName As String) As String
        Get
            ' The value returned is list text, not the number, so callers compare it against list
            ' names rather than parsing it.
            Return RegisterByteByString(GetRegisterAttribute(szPropertyName), _
                                        m_oDataSource)
        End Get
        Set(ByVal szValue As String)
            RegisterByteByString(GetRegisterAttribute(szPropertyName), _
                                 m_oDataSource) = szValue
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Maps the register byte to its list name. Without a list, the attribute's DefaultValue is
    ''' returned as the text.
    ''' </summary>
    Protected Shared Property RegisterByteByString(ByVal oAttribute As RegisterAttribute, _
                                                   ByVal oDataSource As clsDataSource) As String
        Get

            ' Holds the register byte widened to Integer, the type passed to ValueToEnumString.
            Dim iValue As Integer

            Dim oEnumStrings As clsEnumStrings = Nothing
            Dim oEnumStringsSource As clsEnumStringsSource = Nothing
            Dim oSourceOption As IEnumMultipleSourceOptions = Nothing
            Dim szValue As String = oAttribute.DefaultValue

            ' The list lookup is used only when both checks report True: an enum strings source
            ' exists for the attribute, and that source has a current list. If either returns
            ' False, szValue stays at its initial value.
            If (GetEnumStringsSource(oAttribute, oEnumStringsSource) = True) Then

                If (oEnumStringsSource.GetCurEnumStrings(oEnumStrings) = True) Then

                    ' The byte comes from the shared RegisterByte getter, so an out-of-range
                    ' stored byte is first swapped for DefaultValue. For example, with Max 3 a
                    ' stored 7 is looked up as DefaultValue, not as 7.
                    iValue = RegisterByte(oAttribute, oDataSource)

                    ' When a SourceOption type is set, its CurDefaultValue replaces the
                    ' attribute's DefaultValue as the fallback.
                    If (GetEnumSourceOption(oAttribute, oSourceOption) = True) Then
                        szValue = oEnumStrings.ValueToEnumString(iValue, oSourceOption.CurDefaultValue)
                    Else
                        szValue = oEnumStrings.ValueToEnumString(iValue, oAttribute.DefaultValue)
                    End If


                End If

            End If

            Return szValue

        End Get
        Set(ByVal szValue As String)

            Dim bValue As Byte

            Dim oEnumStrings As clsEnumStrings = Nothing
            Dim oEnumStringsSource As clsEnumStringsSource = Nothing
            Dim oSourceOption As IEnumMultipleSourceOptions = Nothing
            ' DefaultValue is converted implicitly to Byte, so it must be convertible to a value
            ' from 0 to 255.
            bValue = oAttribute.DefaultValue

            ' These are the same two nested checks as the getter. If either fails, bValue keeps
            ' the DefaultValue set above.
            If (GetEnumStringsSource(oAttribute, oEnumStringsSource) = True) Then

                If (oEnumStringsSource.GetCurEnumStrings(oEnumStrings) = True) Then

                    If (GetEnumSourceOption(oAttribute, oSourceOption) = True) Then
                        ' The Integer list value is narrowed to Byte, so list values must lie
                        ' between 0 and 255.
                        bValue = oEnumStrings.EnumStringToValue(szValue, oSourceOption.CurDefaultValue)
                    Else
                        ' Passing DefaultValue here means a name that is not in the list still
                        ' produces a byte to write.
                        bValue = oEnumStrings.EnumStringToValue(szValue, oAttribute.DefaultValue)
                    End If

                End If

            End If

            ' Always writes, so text that matches no name writes the default value.
            RegisterByte(oAttribute, oDataSource) = bValue

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Shared byte accessor. 0 in MinValue or MaxValue means that bound is unset. Out-of-range
    ''' values are replaced by DefaultValue, not clamped. For example, with Min 1 and Max 10, 11
    ''' becomes DefaultValue and 5 stays. Any failure reads 0.
    ''' </summary>
    Protected Shared Property RegisterByte(ByVal oAttribute As RegisterAttribute, _
                                           ByVal oDataSource As clsDataSource) As Byte
        Get

            ' Starts at 0. If the data source call throws before assigning, 0 is returned.
            Dim bValue As Byte

            Try

                With oAttribute

                    ' Reads the byte value spanning RegisterCount registers starting at Register.
                    bValue = oDataSource.RegisterByte(.Register, .RegisterCount)

                    ' MaxValue is tested only when the MinValue test passes, and each bound is
                    ' skipped when it is 0. With Min 0 and Max 0 every byte passes unchanged, and
                    ' with Min 4 and Max 0 only bytes below 4 are replaced.
                    If (.MinValue <> 0 AndAlso _
                        bValue < .MinValue) Then
                        bValue = .DefaultValue
                    ElseIf (.MaxValue <> 0 AndAlso _
                            bValue > .MaxValue) Then
                        bValue = .DefaultValue
                    End If

                End With

            Catch ex As Exception

            End Try

            ' When the data source read itself throws, this returns the local's initial 0 with no
            ' signal to the caller.
            Return bValue

        End Get
        Set(ByVal bValue As Byte)

            ' A failure anywhere in the range check or the write is swallowed. The caller cannot
            ' tell that the register kept its old value.
            Try

                With oAttribute

                    ' The same check as on read, so an invalid value is never written and the
                    ' default is written instead.
                    If (.MinValue <> 0 AndAlso _
                        bValue < .MinValue) Then
                        bValue = .DefaultValue
                    ElseIf (.MaxValue <> 0 AndAlso _
                            bValue > .MaxValue) Then
                        bValue = .DefaultValue
                    End If

                    ' Writes to the same Register and RegisterCount span the getter reads, so a
                    ' value set here reads back the same unless the stored data changes.
                    oDataSource.RegisterByte(.Register, .RegisterCount) = bValue

                End With

            Catch ex As Exception

            End Try

        End Set
    End Property

#End Region

#Region "Register property with bit"

#Region "Register Bit property by property name"

    ''' <summary>
    ''' Instance wrapper that resolves the attribute by name and forwards to the shared RegisterBit
    ''' accessor with m_oDataSource.
    ''' </summary>
    Protected Property RegisterBit(ByVal szPropertyName As String) As Byte
        Get
            Return RegisterBit(GetRegisterAttribute(szPropertyName), _
                               m_oDataSource)
        End Get
        Set(ByVal bValue As Byte)
            RegisterBit(GetRegisterAttribute(szPropertyName), _
                        m_oDataSource) = bValue
        End Set
    End Property

#End Region

    ''' <summary>
    ''' No range check. A read failure returns 0 and a write failure is ignored.
    ''' </summary>
    Protected Shared Property RegisterBit(ByVal oAttribute As RegisterAttribute, _
                                          ByVal oDataSource As clsDataSource) As Byte
        Get

            Dim bValue As Byte

            Try

                With oAttribute
                    ' Only Register is used here. RegisterCount, MinValue, MaxValue and
                    ' DefaultValue play no part in bit access.
                    bValue = oDataSource.RegisterBit(.Register)
                End With

            Catch ex As Exception

            End Try

            Return bValue

        End Get
        Set(ByVal bValue As Byte)

            Try

                With oAttribute
                    ' The Byte is passed through unchanged. What the data source does with values
                    ' other than 0 or 1 is up to clsDataSource.
                    oDataSource.RegisterBit(.Register) = bValue
                End With

            Catch ex As Exception

            End Try

        End Set
    End Property
#End Region

#Region "Register property with Boolean"

#Region "register property with boolean value by property name"
    ''' <summary>
    ''' Instance wrapper that resolves the attribute by name and forwards to the shared
    ''' RegisterBoolean accessor with m_oDataSource.
    ''' </summary>
    Protected Property RegisterBoolean(ByVal szPropertyName As String) As Boolean
        Get
            Return RegisterBoolean(GetRegisterAttribute(szPropertyName), _
                                   m_oDataSource)
        End Get
        Set(ByVal bValue As Boolean)
            RegisterBoolean(GetRegisterAttribute(szPropertyName), _
                            m_oDataSource) = bValue
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Boolean view of a register with optional inversion. For example, with TrueValue False a
    ''' stored True reads as False, and setting True stores False. Any exception is swallowed: a
    ''' failed read returns False and a failed write leaves the register unchanged.
    ''' </summary>
    Protected Shared Property RegisterBoolean(ByVal oAttribute As RegisterAttribute, _
                                              ByVal oDataSource As clsDataSource) As Boolean
        Get

            ' Starts False, so a read that throws before assignment reports False.
            Dim bRet As Boolean

            Try

                With oAttribute

                    bRet = oDataSource.RegisterBoolean(.Register)
                    ' TrueValue False inverts in both directions, so a value that is set reads
                    ' back unchanged.
                    If (.TrueValue = False) Then
                        bRet = Not bRet
                    End If

                End With

            Catch ex As Exception

            End Try

            Return bRet

        End Get
        Set(ByVal bValue As Boolean)

            Try

                With oAttribute
                    If (.TrueValue = False) Then
                        bValue = Not bValue
                    End If
                    oDataSource.RegisterBoolean(.Register) = bValue
                End With

            Catch ex As Exception

            End Try

        End Set
    End Property
#End Region

#Region "Register property with bytes array"
    ''' <summary>
    ''' Instance wrapper that resolves the attribute by name and forwards to the shared
    ''' RegisterBytes accessor with m_oDataSource.
    ''' </summary>
    Protected Property RegisterBytes(ByVal szPropertyName As String) As Byte()
        Get
            Return RegisterBytes(GetRegisterAttribute(szPropertyName), _
                                 m_oDataSource)
        End Get
        Set(ByVal bValues() As Byte)
            RegisterBytes(GetRegisterAttribute(szPropertyName), _
                          m_oDataSource) = bValues
        End Set
    End Property

    ''' <summary>
    ''' No exception handling here, so failures reach the caller, unlike the byte, bit and boolean
    ''' accessors.
    ''' </summary>
    Protected Shared Property RegisterBytes(ByVal oAttribute As RegisterAttribute, _
                                            ByVal oDataSource As clsDataSource) As Byte()
        Get

            With oAttribute
                ' Returns whatever array the data source produces for RegisterCount registers
                ' starting at Register. No Min/Max or DefaultValue handling applies to arrays.
                Return oDataSource.RegisterBytes(.Register, .RegisterCount)
            End With

        End Get
        Set(ByVal bValues() As Byte)

            With oAttribute
                ' The array goes to the data source as given. Any check of its length against
                ' RegisterCount is left to clsDataSource.
                oDataSource.RegisterBytes(.Register, .RegisterCount) = bValues
            End With

        End Set
    End Property
#End Region

#Region "Register property with string"

#Region "Register property with string by property name"
    ''' <summary>
    ''' Instance wrapper that resolves the attribute by name and forwards to the shared
    ''' RegisterString accessor with m_oDataSource.
    ''' </summary>
    Protected Property RegisterString(ByVal szPropertyName As String) As String
        Get
            Return RegisterString(GetRegisterAttribute(szPropertyName), _
                                  m_oDataSource)
        End Get
        Set(ByVal szValue As String)
            RegisterString(GetRegisterAttribute(szPropertyName), _
                           m_oDataSource) = szValue
        End Set
    End Property
#End Region

    ''' <summary>
    ''' No exception handling, so failures reach the caller.
    ''' </summary>
    Protected Shared Property RegisterString(ByVal oAttribute As RegisterAttribute, _
                                             ByVal oDataSource As clsDataSource) As String
        Get

            With oAttribute
                ' Reads text spanning RegisterCount registers from Register. The third argument is
                ' passed as True in both directions, so reads and writes use the same mode.
                Return oDataSource.RegisterString(.Register, _
                                                  .RegisterCount, _
                                                  True)
            End With

        End Get
        Set(ByVal szValue As String)

            With oAttribute
                oDataSource.RegisterString(.Register, _
                                           .RegisterCount, _
                                           True) = szValue
            End With

        End Set
    End Property

#End Region

#End Region

#Region "Some method need overrides in derived class"

    ''' <summary>
    ''' Base defaults. Derived skins override these for their device.
    ''' </summary>
    Public Overridable Function IsRS232OutputDevice() As Boolean
        ' Without an override, a skin reports that it is not an RS232 output device.
        Return False
    End Function

    ''' <summary>
    ''' False means iBaudrate holds no value.
    ''' </summary>
    Public Overridable Function GetBaudrateValue(ByRef iBaudrate As Integer) As Boolean
        ' The output is set to 0 even though False tells the caller to ignore it.
        iBaudrate = 0
        Return False
    End Function

    Public Overridable Function IsKeyboardOutputDevice() As Boolean
        ' Without an override, a skin reports that it is not a keyboard output device.
        Return False
    End Function

    ''' <summary>
    ''' False means bValue holds no value.
    ''' </summary>
    Public Overridable Function GetLanguageValue(ByRef bValue As Byte) As Boolean
        ' The output is still assigned before returning False. Callers should check the return
        ' value rather than the byte.
        bValue = 255
        Return False
    End Function

    ''' <summary>
    ''' Base get returns Nothing and base set ignores the value.
    ''' </summary>
    Public Overridable Property Propertys(ByVal szPropertyName As String) As Object
        Get
            ' Name-based lookup that returns Nothing for every name unless a derived skin
            ' overrides it. Setting a value has no effect in the base class.
            Return Nothing
        End Get
        Set(ByVal oValue As Object)
        End Set
    End Property


    ''' <summary>
    ''' The Category, Description and DisplayName attributes group these read-only values under
    ''' "Device Information" in a property grid. Each value is passed through from m_oDataSource.
    ''' </summary>
    <ComponentModel.Category("Device Information"), _
   ComponentModel.Description("Device name"), _
   ComponentModel.DisplayName("Device name")> _
   Public ReadOnly Property DeviceName() As String
        Get
            Return m_oDataSource.DeviceName
        End Get
    End Property

    <ComponentModel.Description("Firmware Identity Number"), _
 ComponentModel.Category("Device Information"), _
    ComponentModel.DisplayName("Firmware Identity Number")> _
 Public ReadOnly Property FirmwareIdentity() As String
        Get
            ' Passed through from the data source with no caching, so it reflects the data
            ' source's current value on every read.
            Return m_oDataSource.FirmwareIdentity
        End Get
    End Property

    <ComponentModel.Category("Device Information"), _
    ComponentModel.Description("Firmware version"), _
   ComponentModel.DisplayName("Firmware Version")> _
   Public ReadOnly Property FirmwareVersion() As String
        Get
            ' Like the other device information properties, this is read-only here and has no
            ' setter.
            Return m_oDataSource.FirmwareVersion
        End Get
    End Property

    <ComponentModel.DisplayName("Connect To"), _
    ComponentModel.Category("Device Information"), _
    ComponentModel.Description("What is device connect to?")> _
    Public ReadOnly Property ConnectTo() As String
        Get
            ' Passed through from m_oDataSource.ConnectTo. Formatting the connection text is left
            ' to the data source.
            Return m_oDataSource.ConnectTo
        End Get
    End Property
#End Region

End Class
