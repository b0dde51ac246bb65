' Ties grid properties to registers: clsMultipleProperty finds the RegisterAttribute on one of its
' own properties by name and reads or writes through the shared clsSkinBase RegisterByte,
' RegisterBit and RegisterBoolean against its data source. clsMultiplePropertyConverter is an
' expandable-object converter that reads RegisterAttribute.SourceType from the edited property,
' creates a values source of that type, and forwards standard-value and conversion calls to it.
' Whenever the source fails or answers False or Nothing, the base ExpandableObjectConverter gives
' the answer instead. The converter remembers the last context it saw so calls without one can
' still find the attribute.
Partial Public Class clsSkinBase

#Region "clsSkinBase.clsValueSource"

#Region "clsSkinBase.clsMultipleProperty"
    Public Class clsMultipleProperty
        Inherits clsValuesSource

        ''' <summary>
        ''' Stays Nothing after the parameterless constructor until SetDataSource is called.
        ''' IsHasDataSource reports which case applies.
        ''' </summary>
        Private m_oDataSource As clsDataSource = Nothing
        ''' <summary>
        ''' Descriptors of this object's own properties, taken when the instance is constructed and
        ''' used for lookups by property name.
        ''' </summary>
        Private m_oMyProperties As System.ComponentModel.PropertyDescriptorCollection = _
            System.ComponentModel.TypeDescriptor.GetProperties(Me)

        Sub New()

        End Sub

        Sub New(ByRef oDataSource As clsDataSource)
            Me.m_oDataSource = oDataSource
        End Sub

        Public Function IsHasDataSource() As Boolean

            Return (m_oDataSource Is Nothing = False)

        End Function

        Public Sub SetDataSource(ByRef oDataSource As clsDataSource)

            m_oDataSource = oDataSource

        End Sub


        ''' <summary>
        ''' An unknown name makes the collection indexer return Nothing, and the resulting exception
        ''' is caught, so both an unknown name and a missing attribute return Nothing.
        ''' </summary>
        Protected Function GetRegisterAttribute(ByVal szPropertyName As String) As RegisterAttribute

            Dim oRegisterAttribute As RegisterAttribute = Nothing

            Try
                oRegisterAttribute = CType(m_oMyProperties(szPropertyName).Attributes(GetType(RegisterAttribute)), RegisterAttribute)
            Catch ex As Exception

            End Try

            Return oRegisterAttribute

        End Function


#Region "跟据属性名称生成对应函数，实现直接对寄存器的访问"

#Region "几种对寄存器的访问"

#Region "Byte"

        ''' <summary>
        ''' 跟据属性名称生成单个Byte字节对应函数
        ''' </summary>
        Protected Property RegisterByte(ByVal szPropertyName As String) As Byte
            Get
                ' The attribute, which may be Nothing, is looked up again on every access and
                ' passed with the data source to the shared accessor.
                Return clsSkinBase.RegisterByte(GetRegisterAttribute(szPropertyName), _
                                           m_oDataSource)
            End Get
            Set(ByVal Value As Byte)
                clsSkinBase.RegisterByte(GetRegisterAttribute(szPropertyName), _
                                    m_oDataSource) = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' The register byte behind a property of this group, by the property's name.
        ''' </summary>
        Protected Property Propertys(ByVal szPropertyName As String) As Byte
            Get
                Return RegisterByte(szPropertyName)
            End Get
            Set(ByVal Value As Byte)
                RegisterByte(szPropertyName) = Value
            End Set
        End Property

#Region "Bit"
        Protected Property RegisterBit(ByVal szPropertyName As String) As Byte
            Get
                ' Typed as Byte, so a bit value travels as a byte rather than a Boolean.
                Return clsSkinBase.RegisterBit(GetRegisterAttribute(szPropertyName), _
                                          m_oDataSource)
            End Get
            Set(ByVal bValue As Byte)
                clsSkinBase.RegisterBit(GetRegisterAttribute(szPropertyName), _
                                   m_oDataSource) = bValue
            End Set
        End Property

#End Region

#Region "Boolean"
        Protected Property RegisterBoolean(ByVal szPropertyName As String) As Boolean
            Get
                ' Same lookup as RegisterByte, but the shared accessor exchanges a Boolean.
                Return clsSkinBase.RegisterBoolean(GetRegisterAttribute(szPropertyName), _
                                  m_oDataSource)
            End Get
            Set(ByVal bValue As Boolean)
                clsSkinBase.RegisterBoolean(GetRegisterAttribute(szPropertyName), _
                           m_oDataSource) = bValue
            End Set
        End Property
#End Region

#End Region

#End Region

    End Class

#End Region

#Region "clsSkinBase.clsMultiplePropertyConverter"
    Public Class clsMultiplePropertyConverter
        Inherits ComponentModel.ExpandableObjectConverter

        ''' <summary>
        ''' The last non-Nothing context, kept so calls that pass Nothing can still reach the
        ''' property's attributes.
        ''' </summary>
        Private m_oContext As System.ComponentModel.ITypeDescriptorContext = Nothing
        ''' <summary>
        ''' When set, GetValuesSource returns it instead of creating a new source.
        ''' </summary>
        Private m_oValueSource As clsValuesSource = Nothing

        ''' <summary>
        ''' Reads the attribute from the passed context and remembers that context, or falls back to
        ''' the stored one. Any exception is swallowed and gives Nothing.
        ''' </summary>
        Protected Function GetRegisterAttribute(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As RegisterAttribute

            Dim oRegisterAttribute As RegisterAttribute = Nothing

            Try

                If (oContext Is Nothing = False) Then
                    oRegisterAttribute = CType(oContext.PropertyDescriptor.Attributes(GetType(RegisterAttribute)), RegisterAttribute)
                    If (oContext Is Nothing = False) Then
                        m_oContext = oContext
                    End If
                ElseIf m_oContext Is Nothing = False Then
                    oRegisterAttribute = CType(m_oContext.PropertyDescriptor.Attributes(GetType(RegisterAttribute)), RegisterAttribute)
                End If

            Catch ex As Exception

            End Try

            Return oRegisterAttribute

        End Function

        Protected Function GetValuesSource(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As clsValuesSource

            Dim oRegisterAttribute As RegisterAttribute = Nothing
            Dim oValuesSource As clsValuesSource = Nothing

            Try
                If (m_oValueSource Is Nothing) Then
                    If (oContext Is Nothing = False) Then
                        oRegisterAttribute = CType(oContext.PropertyDescriptor.Attributes(GetType(RegisterAttribute)), RegisterAttribute)
                        If (oContext Is Nothing = False) Then
                            m_oContext = oContext
                        End If
                    ElseIf m_oContext Is Nothing = False Then
                        oRegisterAttribute = CType(m_oContext.PropertyDescriptor.Attributes(GetType(RegisterAttribute)), RegisterAttribute)
                    End If
                    ' A new source is created on every call, so nothing carries between calls
                    ' through it. A missing attribute or SourceType throws here, and the catch
                    ' below turns that into Nothing.
                    oValuesSource = CType(System.Activator.CreateInstance(oRegisterAttribute.SourceType), clsValuesSource)
                Else
                    oValuesSource = m_oValueSource
                End If

            Catch ex As Exception

            End Try

            Return oValuesSource

        End Function


        Public Overrides Function GetStandardValuesSupported(ByVal oContext As System.ComponentModel.ITypeDescriptorContext) As Boolean

            Dim bRet As Boolean = False

            Try
                ' A Nothing source throws inside the Try, so any failure reports False.
                bRet = GetValuesSource(oContext).GetStandardValuesSupported(oContext)
            Catch ex As Exception

            End Try

            Return bRet

        End Function

        Public Overrides Function GetStandardValues(ByVal oContext As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection

            Dim oRet As System.ComponentModel.TypeConverter.StandardValuesCollection = Nothing
            Try
                oRet = GetValuesSource(oContext).GetStandardValues(oContext)
            Catch ex As Exception

            End Try

            Return oRet


        End Function


        Public Overrides Function GetStandardValuesExclusive(ByVal oContext As System.ComponentModel.ITypeDescriptorContext) As Boolean

            Dim bRet As Boolean = True

            Try
                ' Defaults to True, meaning exclusive, when no attribute can be read.
                bRet = GetRegisterAttribute(oContext).ValuesExclusive
            Catch ex As Exception

            End Try

            Return bRet

        End Function


        Public Overrides Function CanConvertTo(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, ByVal oDestinationType As System.Type) As Boolean

            Dim bRet As Boolean = False

            Try
                ' The source is asked first. The base converter is asked only when the source says
                ' False or the call fails.
                bRet = GetValuesSource(oContext).CanConvertTo(oContext, oDestinationType)
            Catch ex As Exception

            End Try

            If (bRet = False) Then
                bRet = MyBase.CanConvertTo(oContext, oDestinationType)
            End If

            Return bRet

        End Function


        Public Overrides Function ConvertTo(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, ByVal oCulture As System.Globalization.CultureInfo, ByVal oValue As Object, ByVal oDestinationType As System.Type) As Object

            Dim oRetValue As Object = Nothing

            Try
                ' A Nothing result, from a failing source or one that declines, hands the
                ' conversion to ExpandableObjectConverter.
                oRetValue = GetValuesSource(oContext).ConvertTo(oContext, oCulture, oValue, oDestinationType)
            Catch ex As Exception

            End Try

            If oRetValue Is Nothing Then
                oRetValue = MyBase.ConvertTo(oContext, oCulture, oValue, oDestinationType)
            End If

            Return oRetValue


        End Function

        Public Overrides Function CanConvertFrom(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, ByVal oSourceType As System.Type) As Boolean

            Dim bRet As Boolean = False

            Try
                ' Same fallback order as CanConvertTo.
                bRet = GetValuesSource(oContext).CanConvertFrom(oContext, oSourceType)
            Catch ex As Exception

            End Try

            If (bRet = False) Then
                bRet = MyBase.CanConvertFrom(oContext, oSourceType)
            End If

            Return bRet

        End Function


        Public Overrides Function ConvertFrom(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, _
                                               ByVal oCulture As System.Globalization.CultureInfo, _
                                               ByVal oValue As Object) As Object

            Dim oRetValue As Object = Nothing

            Try
                ' Same fallback as ConvertTo: a Nothing result goes to the base converter.
                oRetValue = GetValuesSource(oContext).ConvertFrom(oContext, oCulture, oValue)
            Catch ex As Exception

            End Try

            If oRetValue Is Nothing Then
                oRetValue = MyBase.ConvertFrom(oContext, oCulture, oValue)
            End If

            Return oRetValue


        End Function
    End Class
#End Region

#End Region

End Class
