Namespace My.Resources

    ''' <summary>
    ''' The project's images, read from the PNG files embedded by mrTextbox.vbproj.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Friend ReadOnly Property calendar_31_24 As Bitmap
            Get
                Return GetBitmap("calendar_31_24.png")
            End Get
        End Property

        Friend ReadOnly Property calendar_31_16 As Bitmap
            Get
                Return GetBitmap("calendar_31_16.png")
            End Get
        End Property

        Private Function GetBitmap(name As String) As Bitmap
            ' The resource name is the string "mrTextbox." followed by the file name, and both
            ' properties rely on that prefix. Each read decodes the stream into a new Bitmap,
            ' which belongs to the caller.
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("mrTextbox." & name))
        End Function

    End Module

End Namespace
