#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

#End Region

''' <summary>
''' We must inherit from the clsSkinBase class to provide GUI specific to this module (H61) plus all the base class's 
''' functionality (register access).
''' </summary>
''' <remarks></remarks>
'''
Public Class clsSkin4B
    Inherits clsSkin4

#Region "Private Classes - Value Handlers"

    ''' <summary>
    ''' This class maps the possible values to the values displayed in the property grid.
    ''' </summary>
    ''' <remarks>
    ''' We need to declare another derived class from clsEnumStringsSource for the datum type of byte[H3].
    ''' Both of the LED Status property use the following clsEnumStringsSource class.
    ''' </remarks>
    Private Class clsLEDStatusSource
        Inherits clsSkinBase.clsEnumStringsSource

        ''' <summary>
        ''' Shared by every instance and by both LED properties, so the list is built once per
        ''' process and then reused.
        ''' </summary>
        Private Shared m_oEnumStrings As clsSkinBase.clsEnumStrings

        ''' ------------------------------------------------------------------------
        ''' <summary>
        ''' This function returns a list of enum strings that are allowed for this particular register value.
        ''' </summary>
        ''' <param name="oContext"></param>
        ''' <param name="oEnumStrings"></param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        ''' <history>
        ''' 	10/26/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------
        Protected Overrides Function GetEnumStrings(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oEnumStrings As clsSkinBase.clsEnumStrings) As Boolean

            Dim fRet As Boolean = False

            ' Only the first call builds the list. Later calls return the cached one
            ' unchanged.
            If (m_oEnumStrings Is Nothing) Then

                Dim oNewStrings As New clsSkinBase.clsEnumStrings

                With oNewStrings

                    ' The numbers are the register codes and the text is what the grid shows.
                    ' Code 15 must stay in the list because both LED properties declare
                    ' DefaultValue 15.
                    .AddItem(15, "Default (Green)")
                    .AddItem(7, "Off")
                    .AddItem(6, "Green")
                    .AddItem(5, "Red")
                    .AddItem(3, "Blue")
                    .AddItem(4, "Yellow (Green+Red)")
                    .AddItem(2, "Cyan (Green+Blue)")
                    .AddItem(1, "Magenta (Red+Blue)")
                    .AddItem(0, "White (Blue+Red+Green)")

                End With

                m_oEnumStrings = oNewStrings

            End If

            ' The cache is always set once the block above has run, so this branch always runs
            ' and the function returns True.
            If (Not (m_oEnumStrings Is Nothing)) Then

                oEnumStrings = m_oEnumStrings
                fRet = True

            End If

            Return fRet

        End Function

    End Class

#End Region

#Region "Public Properties - Register Access"

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' H HH  Is Hexadecimal.  
    '''     H(1) represent G value (select green LED), H(2) represent R value(select red LED),
    '''     H(3) represent B value (select blue LED). If all H(1),H(2),H(3) are 0 that mean 
    '''     all LEDs are flashing, you need power off.
    ''' </summary>
    ''' <history>
    ''' 	26-Nov-09	Created
    ''' </history>
    ''' -----------------------------------------------------------------------
    <Description("The LED Status of standby"), _
     TypeConverter(GetType(clsSkinBase.clsValuesConverter)), _
     DisplayName("Standby LED"), _
     Category("General"), _
     clsSkinBase.RegisterAttribute(Register:=140.4, RegisterCount:=0.4, DefaultValue:=15, SourceType:=GetType(clsLEDStatusSource))> _
    Public Property StandbyLED() As String
        Get

            ' The key is this property's own name, the same pattern the other register
            ' properties use.
            Return Me.RegisterByteByString("StandbyLED")
        End Get

        Set(ByVal Value As String)

            ' Any exception from the write is discarded. The grid receives no error and the
            ' setter simply returns.
            Try
                Me.RegisterByteByString("StandbyLED") = Value

            Catch ex As Exception

            End Try

        End Set

    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' H HH  Is Hexadecimal.  
    '''     H(1) represent G value (select green LED), H(2) represent R value(select red LED),
    '''     H(3) represent B value (select blue LED). If all H(1),H(2),H(3) are 0 that mean 
    '''     this LED is not flashing when Read Tag.
    ''' </summary>
    ''' <history>
    ''' 	26-Nov-09	Created
    ''' </history>
    ''' -----------------------------------------------------------------------
    <Description("The LED Status of the read event"), _
     TypeConverter(GetType(clsSkinBase.clsValuesConverter)), _
     DisplayName("Read Event LED"), _
     Category("General"), _
     clsSkinBase.RegisterAttribute(Register:=140, RegisterCount:=0.4, DefaultValue:=15, SourceType:=GetType(clsLEDStatusSource))> _
    Public Property ReadEventLED() As String
        Get

            Return Me.RegisterByteByString("ReadEventLED")
        End Get

        Set(ByVal Value As String)

            ' As with Standby LED, a failed write is discarded without notice.
            Try
                Me.RegisterByteByString("ReadEventLED") = Value

            Catch ex As Exception

            End Try

        End Set

    End Property

#End Region


#Region "Constructors"

    ''' <summary>
    ''' The data source goes straight to the base class. This class adds only the two LED
    ''' properties and their value list.
    ''' </summary>
    Public Sub New(ByRef oDataSource As clsDataSource)

        ' 한 번 호출하면 전 세대 클래스의 속성 및 함수를 사용할 수 있다.
        MyBase.New(oDataSource)

    End Sub

#End Region

End Class
