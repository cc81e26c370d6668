' The Add and Delete buttons' images: blank placeholders the size of the buttons.
Friend Module ImageResources
    Friend ReadOnly Property tools As New Bitmap(16, 16)
    Friend ReadOnly Property copy As New Bitmap(16, 16)
End Module
