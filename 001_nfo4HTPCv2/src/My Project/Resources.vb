' Serves the project's embedded images as read-only properties; each read decodes the PNG again
' and returns a new Bitmap.
Imports System.Drawing

Namespace My.Resources
    ''' <summary>
    ''' The project's images, embedded from the Resources folder.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' The resource has to be embedded under exactly Name plus ".png", with no namespace
        ''' prefix, because that literal name is what the manifest lookup uses.
        ''' </summary>
        Private Function GetImage(Name As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(Name & ".png"))
        End Function
        Friend ReadOnly Property Type_DVD As Bitmap
            Get
                Return GetImage("Type_DVD")
            End Get
        End Property
        Friend ReadOnly Property Type_BD As Bitmap
            Get
                Return GetImage("Type_BD")
            End Get
        End Property
        Friend ReadOnly Property Type_4K As Bitmap
            Get
                Return GetImage("Type_4K")
            End Get
        End Property
    End Module
End Namespace
