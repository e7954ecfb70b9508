' Saves an image to a file in the given format through Image.Save, with no error handling of its
' own.
Namespace graphUtils
    Public Module graphUtils
        Public Sub saveas(ByVal img As Image,
                ByVal fileName As String,
                ByVal format As System.Drawing.Imaging.ImageFormat)
            img.Save(fileName, format)
        End Sub
    End Module
End Namespace
