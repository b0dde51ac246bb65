Namespace My.Resources

    ''' <summary>
    ''' The images of Resources.resx, read through a ResourceManager.
    ''' </summary>
    Friend Module Resources

        Private m_oResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If (m_oResourceManager Is Nothing) Then
                    m_oResourceManager = New Global.System.Resources.ResourceManager("RFIDConfigure.Resources", GetType(Resources).Assembly)
                End If
                Return m_oResourceManager
            End Get
        End Property

        Friend ReadOnly Property Gray() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Gray"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Green() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Green"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Red() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Red"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
