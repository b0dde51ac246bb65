Partial Public Class clsSkinBase
    ''' <summary>
    ''' Describes how a property maps to device registers and how the grid limits, lists and edits
    ''' it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All)> _
Public Class RegisterAttribute
        Inherits Attribute

        ''' <summary>
        ''' All fields are stored exactly as given. Neither the constructor nor the setters check or
        ''' convert any of them.
        ''' </summary>
        Private m_dblRegister As Double
        Private m_dblRegisterCount As Double
        Private m_oDefaultValue As Object
        Private m_bTrueValue As Boolean
        Private m_iMinValue As Integer
        Private m_iMaxValue As Integer
        Private m_iMaxTextLength As Integer
        ''' <summary>
        ''' TEXT_NONE is 0, so an attribute that omits TextFormat gets it.
        ''' </summary>
        Private m_iTextFormat As iTextFormatConstants
        Private m_oSourceType As Type
        Private m_oSourceOption As Type
        Private m_bIsValuesExclusive As Boolean

        ''' <summary>
        ''' The values run from 0 to 4. Only the name of each constant shows how the text is meant
        ''' to be formatted.
        ''' </summary>
        Public Enum iTextFormatConstants
            TEXT_NONE = 0
            TEXT_DEC = 1
            TEXT_HEX = 2
            TEXT_ASCII = 3
            TEXT_DBCS = 4
        End Enum


        ''' <summary>
        ''' Defaults are RegisterCount 1, no range limit (0/0), no inversion (TrueValue True) and an
        ''' exclusive list. RegisterCount is taken as Integer but stored and exposed as Double.
        ''' </summary>
        Sub New(Optional ByVal Register As Double = 0, _
                Optional ByVal RegisterCount As Integer = 1, _
                Optional ByVal DefaultValue As Object = Nothing, _
                Optional ByVal MinValue As Integer = 0, _
                Optional ByVal MaxValue As Integer = 0, _
                Optional ByVal MaxTextLength As Integer = 0, _
                Optional ByVal TextFormat As iTextFormatConstants = iTextFormatConstants.TEXT_NONE, _
                Optional ByVal TrueValue As Boolean = True, _
                Optional ByVal SourceType As Type = Nothing, _
                Optional ByVal SourceOption As Type = Nothing, _
                Optional ByVal ValuesExclusive As Boolean = True)

            m_dblRegister = Register
            ' The Integer argument widens to Double, so RegisterCount:=2 reads back as 2.0. The
            ' property setter, unlike the constructor, also accepts fractional values.
            m_dblRegisterCount = RegisterCount
            ' DefaultValue is kept as the Object given and is not converted to the type of the
            ' property it decorates.
            m_oDefaultValue = DefaultValue
            m_bTrueValue = TrueValue
            ' MinValue and MaxValue are not compared, so a MinValue larger than MaxValue is stored
            ' unchanged.
            m_iMinValue = MinValue
            m_iMaxValue = MaxValue
            m_iMaxTextLength = MaxTextLength
            m_iTextFormat = TextFormat
            ' Created with Activator.CreateInstance, so it needs a public parameterless
            ' constructor. The converters need a clsValuesSource. The enum-string accessors need a
            ' clsEnumStringsSource.
            m_oSourceType = SourceType
            ' Must implement IEnumMultipleSourceOptions and have a parameterless constructor.
            m_oSourceOption = SourceOption
            ' Returned by GetStandardValuesExclusive. False lets the user type values that are not
            ' in the list.
            m_bIsValuesExclusive = ValuesExclusive

        End Sub

        Public Property Register() As Double
            Get
                Return m_dblRegister
            End Get
            Set(ByVal Value As Double)
                m_dblRegister = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter accepts any Double, including fractions and negative numbers, with no check.
        ''' </summary>
        Public Property RegisterCount() As Double
            Get
                Return m_dblRegisterCount
            End Get
            Set(ByVal Value As Double)
                m_dblRegisterCount = Value
            End Set
        End Property

        Public Property DefaultValue() As Object
            Get
                Return m_oDefaultValue
            End Get
            Set(ByVal Value As Object)
                m_oDefaultValue = Value
            End Set
        End Property

        Public Property TrueValue() As Boolean
            Get
                Return m_bTrueValue
            End Get
            Set(ByVal Value As Boolean)
                m_bTrueValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Nothing ties MinValue to MaxValue or to DefaultValue, so keeping them consistent is up
        ''' to the code that declares the attribute.
        ''' </summary>
        Public Property MinValue() As Integer
            Get
                Return m_iMinValue
            End Get
            Set(ByVal Value As Integer)
                m_iMinValue = Value
            End Set
        End Property

        Public Property MaxValue() As Integer
            Get
                Return m_iMaxValue
            End Get
            Set(ByVal Value As Integer)
                m_iMaxValue = Value
            End Set
        End Property

        ''' <summary>
        ''' The default is 0, and this class does not relate the length to TextFormat.
        ''' </summary>
        Public Property MaxTextLength() As Integer
            Get
                Return m_iMaxTextLength
            End Get
            Set(ByVal Value As Integer)
                m_iMaxTextLength = Value
            End Set
        End Property

        Public Property TextFormat() As iTextFormatConstants
            Get
                Return m_iTextFormat
            End Get
            Set(ByVal Value As iTextFormatConstants)
                m_iTextFormat = Value
            End Set
        End Property

        ''' <summary>
        ''' Any Type is accepted here. A type that does not meet the constructor's requirements
        ''' fails only when Activator.CreateInstance or the cast to clsValuesSource runs. In
        ''' clsMultiplePropertyConverter that failure is swallowed, and the converter falls back to
        ''' ExpandableObjectConverter or to its False or Nothing results.
        ''' </summary>
        Public Property SourceType() As Type
            Get
                Return m_oSourceType
            End Get
            Set(ByVal value As Type)
                m_oSourceType = value
            End Set
        End Property

        ''' <summary>
        ''' Stored without checking that it implements IEnumMultipleSourceOptions, so a wrong type
        ''' is caught only when it is instantiated.
        ''' </summary>
        Public Property SourceOption() As Type
            Get
                Return m_oSourceOption
            End Get
            Set(ByVal value As Type)
                m_oSourceOption = value
            End Set
        End Property

        ''' <summary>
        ''' clsMultiplePropertyConverter.GetStandardValuesExclusive returns this value, and it
        ''' returns True when the property has no RegisterAttribute, which matches this class's
        ''' default.
        ''' </summary>
        Public Property ValuesExclusive() As Boolean
            Get
                Return m_bIsValuesExclusive
            End Get
            Set(ByVal value As Boolean)
                m_bIsValuesExclusive = value
            End Set
        End Property


    End Class

End Class
