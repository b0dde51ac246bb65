#Region "Imports"

Imports System
Imports System.Collections.Generic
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
Public Class clsSkin4C
    Inherits clsSkin4B

#Region "Public Properties - Register Access"

    ''' -------------------------------------------------------------------------
    ''' <summary>
    ''' Not support,Data check methods are used with data transmit to check 
    ''' whether the data is right or erroneous. When users use RFID modules to check
    ''' data,they must choose one method both in writer and reader.
    ''' CS Is Hexadecimal. 
    '''     C represent to calculate method; S represent save data with the method.
    '''     Now there are two methods to check data.
    ''' CS=18
    ''' C=1,S=8  
    ''' Set: C=0,S=1; BCC check
    ''' C=1,S=0:  Sum check
    ''' </summary>
    ''' -------------------------------------------------------------------------
    ''' <history>
    '''     07/30/07    created
    '''     02/01/08    The bit 7 is reserved by system, should set as 0.
    ''' </history>
    ''' -------------------------------------------------------------------------
    <System.ComponentModel.Category("General"), System.ComponentModel.TypeConverter(GetType(clsSkinBase.clsValuesConverter)), _
        System.ComponentModel.Description("Sepecify a kind of method for data check."), _
        System.ComponentModel.DisplayName("Check Method"), _
    clsSkinBase.RegisterAttribute(Register:=142, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsCheckMethodSource))> _
    Public Property CheckMethod() As String
        Get
            ' The key is the property's own name, matching the pattern in clsSkin4B.
            Return Me.RegisterByteByString("CheckMethod")

        End Get
        Set(ByVal Value As String)
            ' Any exception from the write is discarded, so an invalid or failed write returns
            ' to the grid without error.
            Try
                Me.RegisterByteByString("CheckMethod") = Value

            Catch ex As Exception

            End Try

        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' This only forwards the data source. The LED properties and register access come from
    ''' clsSkin4B.
    ''' </summary>
    Public Sub New(ByRef oDataSource As clsDataSource)

        ' 한 번 호출하면 전 세대 클래스의 속성 및 함수를 사용할 수 있다.
        MyBase.New(oDataSource)

    End Sub

#End Region

#Region "Private Classes - Value Handlers"

    ''' <summary>
    ''' This class maps the possible values to the values displayed in the property grid.
    ''' </summary>
    ''' <remarks>
    ''' We need to declare a derived class from clsEnumStringsSource for the datum type of byte.
    ''' </remarks>
    Private Class clsCheckMethodSource
        Inherits clsSkinBase.clsEnumStringsSource

#Region "Private Members"

        ''' <summary>
        ''' This cache belongs to clsCheckMethodSource alone and is not shared with the LED list
        ''' in clsSkin4B. It is built once for all instances.
        ''' </summary>
        Private Shared m_oEnumStrings As clsSkinBase.clsEnumStrings

#End Region

#Region "Method - GetEnumStrings"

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

            ' The list is built on the first call only, and every later call reuses it.
            If (m_oEnumStrings Is Nothing) Then

                Dim oNewStrings As New clsSkinBase.clsEnumStrings

                With oNewStrings

                    ' Code 255 is the property's DefaultValue, so the default shows as None.
                    ' Keep the two in step if either changes.
                    .AddItem(255, "None")
                    .AddItem(&H10, "Sum")
                    .AddItem(1, "BCC")

                End With

                m_oEnumStrings = oNewStrings

            End If

            ' This is always true once the block above has run, so the function always returns
            ' True.
            If (Not (m_oEnumStrings Is Nothing)) Then

                oEnumStrings = m_oEnumStrings
                fRet = True

            End If

            Return fRet

        End Function

#End Region

    End Class

#End Region

End Class
