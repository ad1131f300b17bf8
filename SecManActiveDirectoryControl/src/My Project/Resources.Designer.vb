' The typed access to My Project/Resources.resx that the forms' designers read: one Bitmap for
' each arrow button.
Namespace My.Resources

    Friend Module Resources

        Private m_objResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If m_objResourceManager Is Nothing Then
                    m_objResourceManager = New Global.System.Resources.ResourceManager("SecManActiveDirectoryControl.Resources", GetType(Resources).Assembly)
                End If
                Return m_objResourceManager
            End Get
        End Property

        Friend ReadOnly Property DoubleLeftArrowHS() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("DoubleLeftArrowHS"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LeftArrowHS() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("LeftArrowHS"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DoubleRightArrowHS() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("DoubleRightArrowHS"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RightArrowHS() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("RightArrowHS"), Bitmap)
            End Get
        End Property

    End Module

End Namespace
