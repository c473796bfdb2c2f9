''' <summary>
''' Anchor type for mrTextbox's ToolboxBitmap attribute: the designer looks for "numTextbox.bmp"
''' among the resources of this type's assembly, under this type's namespace.
''' </summary>
Friend Class TheToolboxItem
End Class
