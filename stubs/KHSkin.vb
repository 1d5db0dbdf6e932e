' Stand-in for KHSkins.KHSkin, the skin of the programs that use this library, which is not to be
' had here. The host program may set each value; each starts from a plain default.
Namespace KHSkins

    Public Class KHSkin
        Public Shared Property FontFamily As String = "Segoe UI"
        Public Shared Property DefaultFontSize As Double = 12
        Public Shared Property bgBodyFill As String = "#FFFFFFFF"
        Public Shared Property bgControlBrushKey As String = "#FFF0F0F0"
        Public Shared Property bgHighlightBrushKey As String = "#FF3399FF"
    End Class

End Namespace
