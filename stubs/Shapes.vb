' Stands in for the Small Basic library's Shapes: images placed on the GraphicsWindow, known by
' name like its controls.
Namespace Microsoft.SmallBasic.Library

    Public NotInheritable Class Shapes

        ' An image that cannot be read gives an empty shape.
        Public Shared Function AddImage(imageName As Primitive) As Primitive
            Dim picture As Image = GraphicsWindow.LoadImage(imageName)
            Return Controls.Add("Image", Function() New PictureBox With {.Image = picture, .BackColor = Color.Transparent, .Size = If(picture Is Nothing, Size.Empty, picture.Size)}, 0, 0)
        End Function

        Public Shared Sub Move(shapeName As Primitive, x As Primitive, y As Primitive)
            Controls.Change(shapeName, Sub(item) item.Location = New Point(x, y))
        End Sub

    End Class

End Namespace
