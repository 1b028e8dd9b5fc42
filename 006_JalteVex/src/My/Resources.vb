Namespace My.Resources

    ''' <summary>
    ''' The project's images. Their art is not in the sources: each is a blank placeholder image.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property newkey As Bitmap
            Get
                Return New Bitmap(80, 80)
            End Get
        End Property

        Friend ReadOnly Property settings2 As Bitmap
            Get
                Return New Bitmap(30, 30)
            End Get
        End Property

    End Module

End Namespace
