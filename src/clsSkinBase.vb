' Holds a data source and the descriptors of this object's own properties, and finds the
' RegisterAttribute attached to a property by name. Two shared helpers turn an attribute into
' working objects: an enum-strings source built from SourceType and handed the attribute, or an
' options object built from SourceOption. Both helpers swallow creation or cast failures and
' report them only through a False result and a Nothing output.
Partial Public Class clsSkinBase

    Protected m_oDataSource As clsDataSource
    ''' <summary>
    ''' Taken when the instance is constructed, so it lists the properties of the actual derived
    ''' type.
    ''' </summary>
    Protected m_oMyProperties As System.ComponentModel.PropertyDescriptorCollection = _
        System.ComponentModel.TypeDescriptor.GetProperties(Me)


    Protected Function GetRegisterAttribute(ByVal szPropertyName As String) As RegisterAttribute

        Dim oRegisterAttribute As RegisterAttribute = Nothing

        Try
            ' An unknown name yields Nothing from the indexer, and the resulting exception is
            ' caught, so the method returns Nothing.
            oRegisterAttribute = CType(m_oMyProperties(szPropertyName).Attributes(GetType(RegisterAttribute)), RegisterAttribute)
        Catch ex As Exception

        End Try

        Return oRegisterAttribute

    End Function


    Protected Shared Function GetEnumStringsSource(ByRef oAttribute As RegisterAttribute, ByRef oEnumStringsSource As clsEnumStringsSource) As Boolean

        oEnumStringsSource = Nothing

        Try

            If (oAttribute Is Nothing = False) Then
                If (oAttribute.SourceType Is Nothing = False) Then
                    ' A type that is not a clsEnumStringsSource, or that lacks a parameterless
                    ' constructor, throws here and leaves the output Nothing.
                    oEnumStringsSource = CType(System.Activator.CreateInstance(oAttribute.SourceType), clsEnumStringsSource)
                    If (oEnumStringsSource Is Nothing = False) Then
                        ' Gives the source its attribute directly, so it works even if no grid
                        ' context is ever passed to it.
                        oEnumStringsSource.SetRegisterAttribute(oAttribute)
                        Return True
                    End If
                End If
            End If


        Catch ex As Exception

        End Try

    End Function

    Protected Shared Function GetEnumSourceOption(ByRef oAttribute As RegisterAttribute, ByRef oSourceOption As IEnumMultipleSourceOptions) As Boolean

        oSourceOption = Nothing

        Try

            If (oAttribute Is Nothing = False) Then
                If (oAttribute.SourceOption Is Nothing = False) Then
                    ' The result is a new object on each call, unlike
                    ' GetMultipleSourceOptionsSupported, which caches one.
                    oSourceOption = CType(System.Activator.CreateInstance(oAttribute.SourceOption), IEnumMultipleSourceOptions)
                    If (oSourceOption Is Nothing = False) Then
                        Return True
                    End If
                End If
            End If


        Catch ex As Exception

        End Try

    End Function


    Public Sub New(ByRef oDataSource As clsDataSource)

        ' This is the data source that the register properties read and write.
        m_oDataSource = oDataSource

    End Sub

End Class
