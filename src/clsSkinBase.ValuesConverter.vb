' Turns grid type-conversion calls into calls on a values source chosen per property.
' clsValuesSource is the base with do-nothing answers, False or Nothing, which the converter
' treats as a signal to use the standard TypeConverter behaviour. clsValuesConverter reads
' RegisterAttribute.SourceType from the edited property on each call, creates a fresh source of
' that type, and forwards the call to it. When it is called with a Nothing context, it uses the
' last context it stored instead.
Partial Public Class clsSkinBase

#Region "clsSkinBase.clsValuesSource"
    ''' <summary>
    ''' UI values source class
    ''' </summary>
    Public Class clsValuesSource

        ''' <summary>
        ''' Does this object support a list of values
        ''' </summary>
        ''' <returns>true: supported
        '''          false:not supported</returns>
        Public Overridable Function GetStandardValuesSupported(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As Boolean
            ' False makes clsValuesConverter report no list.
            Return False
        End Function

        ''' <summary>
        ''' Gets a collection of standard values for the data types this validates.
        ''' </summary>
        Public Overridable Function GetStandardValues(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            ' Nothing means no list to offer.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns whether this object can perform the conversion.
        ''' </summary>
        Public Overridable Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                                 ByRef oDestinationType As System.Type) As Boolean
            ' False makes the converters ask their base class instead.
            Return False
        End Function

        ''' <summary>
        ''' Converts the given object to another type
        ''' </summary>
        Public Overridable Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                              ByRef oCulture As System.Globalization.CultureInfo, _
                                              ByRef oValue As Object, _
                                              ByRef oDestinationType As System.Type) As Object

            ' Nothing tells the converters to fall back to their base ConvertTo.
            Return Nothing

        End Function

        ''' <summary>
        ''' Returns whether this converter can convert an object of the given type to the type of this converter.
        ''' </summary>
        Public Overridable Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                                   ByRef oSourceType As System.Type) As Boolean

            ' False makes the converters ask their base class instead.
            Return False

        End Function


        ''' <summary>
        ''' Converts the given object to the type of this converter, using the specified context and culture information.
        ''' </summary>
        Public Overridable Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                                ByRef oCulture As System.Globalization.CultureInfo, _
                                                ByRef oValue As Object) As Object
            ' Nothing tells the converters to fall back to their base ConvertFrom.
            Return Nothing

        End Function

    End Class
#End Region

#Region "clsSkinBase.clsValuesConverter"
    ''' <summary>
    ''' Values convter class
    ''' </summary>
    Public Class clsValuesConverter
        Inherits ComponentModel.TypeConverter

        ''' <summary>
        ''' The last context for which an attribute lookup ran, used by the overrides below when the
        ''' grid passes Nothing.
        ''' </summary>
        Private m_oContext As System.ComponentModel.ITypeDescriptorContext

        ''' <summary>
        ''' A Nothing context throws on the first access, and the catch returns Nothing. The context
        ''' is stored only after the attribute lookup runs.
        ''' </summary>
        Protected Function GetRegisterAttribute(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As clsSkinBase.RegisterAttribute

            Dim oRegisterAttribute As clsSkinBase.RegisterAttribute = Nothing

            Try
                oRegisterAttribute = CType(oContext.PropertyDescriptor.Attributes(GetType(clsSkinBase.RegisterAttribute)), clsSkinBase.RegisterAttribute)
                If (oContext Is Nothing = False) Then
                    m_oContext = oContext
                End If
            Catch ex As Exception

            End Try

            Return oRegisterAttribute

        End Function

        Protected Function GetValuesSource(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As clsSkinBase.clsValuesSource

            Dim oRegisterAttribute As clsSkinBase.RegisterAttribute
            Dim oValuesSource As clsSkinBase.clsValuesSource = Nothing

            Try
                oRegisterAttribute = CType(oContext.PropertyDescriptor.Attributes(GetType(clsSkinBase.RegisterAttribute)), clsSkinBase.RegisterAttribute)
                ' A new source is created on every call. A missing attribute or SourceType throws,
                ' and Nothing is returned.
                oValuesSource = CType(System.Activator.CreateInstance(oRegisterAttribute.SourceType), clsSkinBase.clsValuesSource)
                If (oContext Is Nothing = False) Then
                    m_oContext = oContext
                End If
            Catch ex As Exception

            End Try

            Return oValuesSource

        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal oContext As System.ComponentModel.ITypeDescriptorContext) As Boolean

            Dim bRet As Boolean = False

            Try
                If (oContext Is Nothing) Then
                    ' The stored context is used only to find the source. The source itself still
                    ' receives the Nothing context, unlike the conversion methods below, which
                    ' pass m_oContext.
                    bRet = GetValuesSource(m_oContext).GetStandardValuesSupported(oContext)
                Else
                    bRet = GetValuesSource(oContext).GetStandardValuesSupported(oContext)
                End If
            Catch ex As Exception

            End Try

            Return bRet

        End Function

        Public Overrides Function GetStandardValues(ByVal oContext As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection

            Dim oRet As System.ComponentModel.TypeConverter.StandardValuesCollection = Nothing
            Try
                If (oContext Is Nothing) Then
                    ' Same pattern: the source is found through the stored context, but the source
                    ' receives Nothing.
                    oRet = GetValuesSource(m_oContext).GetStandardValues(oContext)
                Else
                    oRet = GetValuesSource(oContext).GetStandardValues(oContext)
                End If
            Catch ex As Exception

            End Try

            Return oRet

        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal oContext As System.ComponentModel.ITypeDescriptorContext) As Boolean

            ' Defaults to True, meaning exclusive, when no attribute can be read.
            Dim bRet As Boolean = True

            Try
                If (oContext Is Nothing) Then
                    bRet = GetRegisterAttribute(m_oContext).ValuesExclusive
                Else
                    bRet = GetRegisterAttribute(oContext).ValuesExclusive
                End If
            Catch ex As Exception

            End Try

            Return bRet

        End Function


        Public Overrides Function CanConvertTo(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, ByVal oDestinationType As System.Type) As Boolean

            Dim bRet As Boolean = False

            Try
                If (oContext Is Nothing) Then
                    ' With no context, the stored context both finds the source and is passed to
                    ' it.
                    bRet = GetValuesSource(m_oContext).CanConvertTo(m_oContext, oDestinationType)
                Else
                    bRet = GetValuesSource(oContext).CanConvertTo(oContext, oDestinationType)
                End If
            Catch ex As Exception

            End Try

            If (bRet = False) Then
                ' Also reached when the source call throws, for example when no source could be
                ' created.
                bRet = MyBase.CanConvertTo(oContext, oDestinationType)
            End If

            Return bRet

        End Function

        Public Overrides Function ConvertTo(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, _
                                             ByVal oCulture As System.Globalization.CultureInfo, _
                                             ByVal oValue As Object, _
                                             ByVal oDestinationType As System.Type) As Object

            Dim oRetValue As Object = Nothing

            Try
                If (oContext Is Nothing) Then
                    ' A Nothing result, from a failure or a declining source, is converted by the
                    ' base TypeConverter.
                    oRetValue = GetValuesSource(m_oContext).ConvertTo(m_oContext, oCulture, oValue, oDestinationType)
                Else
                    oRetValue = GetValuesSource(oContext).ConvertTo(oContext, oCulture, oValue, oDestinationType)
                End If
            Catch ex As Exception

            End Try

            If (oRetValue Is Nothing) Then
                oRetValue = MyBase.ConvertTo(oContext, oCulture, oValue, oDestinationType)
            End If

            Return oRetValue

        End Function

        Public Overrides Function CanConvertFrom(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, ByVal oSourceType As System.Type) As Boolean

            Dim bRet As Boolean = False

            Try
                If (oContext Is Nothing) Then
                    ' Same fallback order as CanConvertTo: source first, then the base class.
                    bRet = GetValuesSource(m_oContext).CanConvertFrom(m_oContext, oSourceType)
                Else
                    bRet = GetValuesSource(oContext).CanConvertFrom(oContext, oSourceType)
                End If
            Catch ex As Exception

            End Try

            If (bRet = False) Then
                bRet = MyBase.CanConvertFrom(oContext, oSourceType)
            End If

            Return bRet

        End Function


        Public Overrides Function ConvertFrom(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, ByVal oCulture As System.Globalization.CultureInfo, ByVal oValue As Object) As Object

            Dim oRetValue As Object = Nothing

            Try
                If (oContext Is Nothing) Then
                    ' Same fallback order as ConvertTo: source first, then the base class.
                    oRetValue = GetValuesSource(m_oContext).ConvertFrom(m_oContext, oCulture, oValue)
                Else
                    oRetValue = GetValuesSource(oContext).ConvertFrom(oContext, oCulture, oValue)
                End If
            Catch ex As Exception

            End Try

            If (oRetValue Is Nothing) Then
                oRetValue = MyBase.ConvertFrom(oContext, oCulture, oValue)
            End If

            Return oRetValue

        End Function

    End Class
#End Region


End Class
