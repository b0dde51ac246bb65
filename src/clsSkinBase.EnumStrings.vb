' Keeps a growable list of display names paired with integer values and hands the names to the
' property grid as a StandardValuesCollection, rebuilding that collection only after new items
' arrive. Lookups go both ways: a name maps to its value by a case-insensitive whole-string match,
' and a value maps to its name with a default entry as fallback. clsEnumMultipleSourceOptionDatas
' holds a fixed option table with a current and a default value and resolves names and indexes
' with the same fallback rule. clsEnumStringsSource caches the RegisterAttribute of the edited
' property, taken first from a context and later from the stored one, builds one option object
' from its SourceOption type, and leaves filling the list to subclasses through GetEnumStrings.
Imports System.ComponentModel.TypeConverter

Partial Public Class clsSkinBase

#Region "clsSkinBase.clsEnumStrings"
    ''' <summary>
    ''' Value list instance class
    ''' </summary>
    Public Class clsEnumStrings

        ''' <summary>
        ''' Set by AddItem and cleared once the collection is rebuilt, so
        ''' GetStandardValuesCollection can tell whether its cached collection is stale.
        ''' </summary>
        Private m_bIsChanged As Boolean = False
        ''' <summary>
        ''' Number of slots in use. The arrays are usually longer because they grow with spare room.
        ''' </summary>
        Private m_iItemCount As Integer = 0
        ''' <summary>
        ''' Parallel to m_iItemValues: index i in both arrays describes the same item.
        ''' </summary>
        Private m_szItems() As String = Nothing
        Private m_iItemValues() As Integer = Nothing
        ''' <summary>
        ''' Returned as-is on every call until the next AddItem marks it stale.
        ''' </summary>
        Private m_oStandardValuesCollection As StandardValuesCollection = Nothing


        ''' <summary>
        ''' Add value item to list
        ''' </summary>
        Public Sub AddItem(ByRef iValue As Integer, ByRef szItem As String)

            ' Both growth checks test m_iItemValues.Length, so the two arrays grow together. The
            ' new upper bound is count+16, which means count+17 slots: the first call gives
            ' indexes 0..16, and the next growth happens when the count reaches 17.
            If (m_szItems Is Nothing OrElse m_iItemCount >= m_iItemValues.Length) Then
                ReDim Preserve m_szItems(m_iItemCount + 16)
            End If

            If (m_iItemValues Is Nothing OrElse m_iItemCount >= m_iItemValues.Length) Then
                ReDim Preserve m_iItemValues(m_iItemCount + 16)
            End If

            m_szItems(m_iItemCount) = szItem
            m_iItemValues(m_iItemCount) = iValue
            m_iItemCount = m_iItemCount + 1
            ' Marks the cached collection stale so the next GetStandardValuesCollection rebuilds
            ' it with this item.
            m_bIsChanged = True

        End Sub


        ''' <summary>
        ''' Gets a collection of type converter standard values.
        ''' </summary>
        Public Function GetStandardValuesCollection() As StandardValuesCollection

            ' Nothing is added unless this is set, so a list that never had an AddItem returns
            ' Nothing here.
            If (m_bIsChanged = True) Then

                ' Trims both arrays to exactly the used slots so the collection holds no trailing
                ' Nothing names. For example, 3 items in 17 slots become upper bound 2. The next
                ' AddItem then sees a full array and grows it again.
                If (m_iItemCount <> m_szItems.Length) Then
                    ReDim Preserve m_szItems(m_iItemCount - 1)
                    ReDim Preserve m_iItemValues(m_iItemCount - 1)
                End If
                ' Only the names go into the collection. Their values stay in m_iItemValues for
                ' EnumStringToValue.
                m_oStandardValuesCollection = New StandardValuesCollection(m_szItems)
                m_bIsChanged = False

            End If

            Return m_oStandardValuesCollection

        End Function


        ''' <summary>
        ''' InStr above zero combined with equal lengths amounts to a case-insensitive equality
        ''' test. For items "Low" and "High", "high" returns the value of "High", while "Hi" is
        ''' found inside "High" but is skipped because 2 is not 4. The first match wins, and
        ''' iDefault comes back when nothing matches.
        ''' </summary>
        Public Function EnumStringToValue(ByRef szValue As String, ByRef iDefault As Integer) As Integer

            Dim i As Integer
            Dim iRet As Integer = iDefault

            For i = 0 To m_iItemCount - 1
                If InStr(m_szItems(i), szValue, CompareMethod.Text) > 0 Then
                    If Len(m_szItems(i)) = Len(szValue) Then
                        iRet = m_iItemValues(i)
                        Exit For
                    End If
                End If
            Next i

            Return iRet

        End Function


        ''' <summary>
        ''' An item whose value equals iDefault is remembered as a fallback without ending the scan,
        ''' and an item equal to iValue ends it. With values 0,1,2 and iDefault 0, iValue 2 gives
        ''' the name of 2, iValue 5 gives the name of 0, and Nothing comes back when neither value
        ''' is present.
        ''' </summary>
        Public Function ValueToEnumString(ByVal iValue As Integer, ByRef iDefault As Integer) As String

            Dim i As Integer
            Dim szRet As String = Nothing

            For i = 0 To m_iItemCount - 1

                If (m_iItemValues(i) = iDefault) Then
                    szRet = m_szItems(i)
                ElseIf m_iItemValues(i) = iValue Then
                    szRet = m_szItems(i)
                    Exit For
                End If

            Next i

            Return szRet

        End Function
    End Class
#End Region

#Region "clsSkinBase.IEnumMultipleSourceOptions"
    ''' <summary>
    ''' The shape that RegisterAttribute.SourceOption types are cast to when
    ''' GetMultipleSourceOptionsSupported or GetEnumSourceOption create them.
    ''' </summary>
    Public Interface IEnumMultipleSourceOptions

        Property CurOptionValue() As Integer

        Property CurOptionName() As String

        ReadOnly Property CurDefaultValue() As Integer

        ReadOnly Property OptionCount() As Integer

        ReadOnly Property OptionValues(ByVal Index As Integer) As Integer

    End Interface
#End Region

#Region "clsSkinBase.clsEnumMultipleSourceOptionDatas"
    Public Class clsEnumMultipleSourceOptionDatas

        Private m_iCurOptionValue As Integer
        Private m_iDefaultValue As Integer
        Private m_iOptionValues() As Integer
        Private m_szOptionNames() As String

        ''' <summary>
        ''' The fields refer to the caller's arrays, so later changes to them show here. Names are
        ''' indexed up to UBound of the values, so the names array must be at least as long.
        ''' </summary>
        Sub New(ByRef iOptionValues() As Integer, ByRef szOptionNames() As String)

            m_iOptionValues = iOptionValues
            m_szOptionNames = szOptionNames

        End Sub

        Public Property CurDefaultValue() As Integer
            Get
                Return m_iDefaultValue
            End Get
            Set(ByVal value As Integer)
                m_iDefaultValue = value
            End Set
        End Property

        Public Property CurOptionName() As String
            Get

                Dim iLoop As Integer
                Dim szRet As String = Nothing

                ' Same rule as ValueToEnumString: the entry matching the default is kept as a
                ' fallback, and the entry matching the current value ends the loop.
                For iLoop = 0 To UBound(m_iOptionValues)

                    If (m_iOptionValues(iLoop) = m_iDefaultValue) Then
                        szRet = m_szOptionNames(iLoop)
                    ElseIf m_iOptionValues(iLoop) = m_iCurOptionValue Then
                        szRet = m_szOptionNames(iLoop)
                        Exit For
                    End If

                Next iLoop

                Return szRet

            End Get
            Set(ByVal value As String)

                Dim iLoop As Integer
                Dim iRet As Integer = m_iDefaultValue

                For iLoop = 0 To UBound(m_iOptionValues)

                    ' Unlike EnumStringToValue there is no length check, so "Hi" selects an option
                    ' named "High". The first name containing the text wins, and no match resets
                    ' the current value to the default.
                    If (InStr(m_szOptionNames(iLoop), value, CompareMethod.Text) > 0) Then
                        iRet = m_iOptionValues(iLoop)
                        Exit For
                    End If

                Next iLoop

                m_iCurOptionValue = iRet

            End Set
        End Property

        Public Property CurOptionValue() As Integer
            Get
                Return m_iCurOptionValue
            End Get
            Set(ByVal value As Integer)
                m_iCurOptionValue = value
            End Set
        End Property

        Public ReadOnly Property OptionCount() As Integer
            Get
                ' Counts the values array, so it reflects the values even if the names array is
                ' longer.
                Return m_iOptionValues.Length
            End Get
        End Property

        Public ReadOnly Property OptionName(ByVal Index As Integer) As String
            Get

                Dim szRet As String = Nothing

                Select Case Index

                    ' An out-of-range index falls through the Select and returns Nothing instead
                    ' of throwing.
                    Case 0 To UBound(m_szOptionNames)
                        szRet = m_szOptionNames(Index)

                End Select

                Return szRet

            End Get
        End Property

        Public ReadOnly Property OptionValue(ByVal Index As Integer) As Integer
            Get

                ' An out-of-range index returns the default value.
                Dim iRet As Integer = m_iDefaultValue

                Select Case Index

                    Case 0 To UBound(m_iOptionValues)
                        iRet = m_iOptionValues(Index)

                End Select

                Return iRet

            End Get
        End Property

        Public ReadOnly Property OptionIndex() As Integer
            Get

                Dim i As Integer
                Dim iRet As Integer = 0

                ' Returns the index of the current value if present, otherwise the index of the
                ' default value, otherwise 0.
                For i = 0 To UBound(m_iOptionValues)

                    If (m_iOptionValues(i) = m_iDefaultValue) Then
                        iRet = i
                    ElseIf m_iOptionValues(i) = m_iCurOptionValue Then
                        iRet = i
                        Exit For
                    End If

                Next i

                Return iRet

            End Get
        End Property

    End Class
#End Region

#Region "clsSkinBase.clsEnumStringsSource"
    ''' <summary>
    ''' Value list source class
    ''' </summary>
    Public Class clsEnumStringsSource
        Inherits clsValuesSource

        ''' <summary>
        ''' The last context that succeeded in a lookup, reused when later calls such as
        ''' GetCurEnumStrings pass Nothing.
        ''' </summary>
        Private m_oContext As System.ComponentModel.ITypeDescriptorContext = Nothing
        ''' <summary>
        ''' Filled through the ByRef argument of GetEnumStrings and reused by GetCurEnumStrings.
        ''' </summary>
        Private m_oEnumStrings As clsEnumStrings = Nothing
        ''' <summary>
        ''' Set at most once. Both SetRegisterAttribute and the context overload write it only while
        ''' it is Nothing.
        ''' </summary>
        Private m_oRegisterAttribute As RegisterAttribute = Nothing
        ''' <summary>
        ''' Created once from the attribute's SourceOption type and then reused.
        ''' </summary>
        Private m_oSourceOption As IEnumMultipleSourceOptions = Nothing


        ''' <summary>
        ''' Accepts only the first non-Nothing attribute. Any later call falls off the end and
        ''' returns False.
        ''' </summary>
        Protected Friend Function SetRegisterAttribute(ByRef oRegisterAttribute As RegisterAttribute) As Boolean

            If (oRegisterAttribute IsNot Nothing AndAlso _
                m_oRegisterAttribute Is Nothing) Then

                m_oRegisterAttribute = oRegisterAttribute
                Return True

            End If

        End Function


        Protected Function GetRegisterAttribute(ByRef oRegisterAttribute As RegisterAttribute) As Boolean

            Dim bRet As Boolean = False

            If (m_oRegisterAttribute Is Nothing = False) Then
                oRegisterAttribute = m_oRegisterAttribute
                bRet = True
            End If

            Return bRet

        End Function


        ''' <summary>
        ''' Once an attribute is cached, the context is ignored. Otherwise the attribute comes from
        ''' the passed context, or from the stored one when Nothing is passed. Failures such as a
        ''' context without a PropertyDescriptor are swallowed and simply yield False.
        ''' </summary>
        Protected Function GetRegisterAttribute(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As Boolean

            Dim bRet As Boolean = False

            Try
                If (m_oRegisterAttribute Is Nothing) Then
                    If (oContext Is Nothing = False) Then
                        m_oRegisterAttribute = CType(oContext.PropertyDescriptor.Attributes(GetType(RegisterAttribute)), RegisterAttribute)
                        ' Stored so later calls without a context can still find the property.
                        m_oContext = oContext
                    ElseIf m_oContext Is Nothing = False Then
                        m_oRegisterAttribute = CType(m_oContext.PropertyDescriptor.Attributes(GetType(RegisterAttribute)), RegisterAttribute)
                    End If
                End If
            Catch ex As Exception

            End Try

            If (m_oRegisterAttribute Is Nothing = False) Then
                bRet = True
            End If

            Return bRet

        End Function

        Protected Function GetRegisterAttribute(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                                ByRef oRegisterAttribute As RegisterAttribute) As Boolean

            Dim bRet As Boolean = GetRegisterAttribute(oContext)
            If (bRet = True) Then
                oRegisterAttribute = m_oRegisterAttribute
            End If

            Return bRet

        End Function

        ''' <summary>
        ''' Needs an attribute with a SourceOption type. Activator.CreateInstance requires a public
        ''' parameterless constructor on that type, and the result is cached so every later call
        ''' returns the same object.
        ''' </summary>
        Protected Function GetMultipleSourceOptionsSupported(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                                             ByRef oOptions As IEnumMultipleSourceOptions) As Boolean

            Dim bRet As Boolean = False

            If (m_oSourceOption Is Nothing) Then
                If (GetRegisterAttribute(oContext) = True) Then
                    With m_oRegisterAttribute
                        If (.SourceOption Is Nothing = False) Then
                            m_oSourceOption = CType(System.Activator.CreateInstance(.SourceOption), IEnumMultipleSourceOptions)
                        End If
                    End With
                End If
            End If

            If (m_oSourceOption Is Nothing = False) Then
                oOptions = m_oSourceOption
                bRet = True
            End If

            Return bRet

        End Function


        Protected Function GetMaxMinValue(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                          ByRef iMaxValue As Integer, ByRef iMinValue As Integer) As Boolean
            Dim bRet As Boolean = False
            If (GetRegisterAttribute(oContext) = True) Then
                With m_oRegisterAttribute
                    iMaxValue = .MaxValue
                    iMinValue = .MinValue
                End With
                bRet = True
            Else
                ' Both limits read 0 when no attribute can be found, and the False return tells
                ' the caller they are not real limits.
                iMaxValue = 0
                iMinValue = 0
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' The base has no list. Subclasses override this to build a clsEnumStrings. Callers pass
        ''' m_oEnumStrings ByRef, so an override's output lands directly in the cache.
        ''' </summary>
        Protected Overridable Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, _
                                                      ByRef oEnumStrings As clsEnumStrings) As Boolean
            oEnumStrings = Nothing
            Return False
        End Function

        Public Function GetCurEnumStrings(ByRef oEnumStrings As clsEnumStrings) As Boolean

            Dim bRet As Boolean = False

            If (m_oEnumStrings Is Nothing = False) Then
                bRet = True
                oEnumStrings = m_oEnumStrings
            Else
                ' A Nothing context makes an override rely on the attribute or context already
                ' cached by an earlier call.
                bRet = Me.GetEnumStrings(Nothing, m_oEnumStrings)
                If (bRet = True) Then
                    oEnumStrings = m_oEnumStrings
                End If

            End If

            Return bRet

        End Function

        Public Overrides Function GetStandardValuesSupported(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As Boolean

            ' Resolves the attribute first so an override of GetEnumStrings can use it. The True
            ' result does not depend on whether a list was built.
            Me.GetRegisterAttribute(oContext)
            Me.GetEnumStrings(oContext, m_oEnumStrings)

            Return True

        End Function

        Public Overrides Function GetStandardValues(ByRef oContext As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection

            Dim oRet As StandardValuesCollection = Nothing

            ' The list is rebuilt by GetEnumStrings on every call, while clsEnumStrings rebuilds
            ' its collection only when items changed. Nothing is returned when the override
            ' reports no list.
            If (Me.GetEnumStrings(oContext, m_oEnumStrings) = True) Then
                oRet = m_oEnumStrings.GetStandardValuesCollection()
            End If

            Return oRet

        End Function

    End Class
#End Region

End Class
