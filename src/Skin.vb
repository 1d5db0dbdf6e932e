Imports KHSkins

''' <summary>
''' Skin helper class 
''' </summary>
Public Class Skin

    ''' <summary>
    ''' Shared caches behind instance properties: every Skin instance sees the same values, read
    ''' from KHSkin once per process.
    ''' </summary>
    Private Shared mbBodyFill As Boolean = False
    Private Shared mbControlBrush As Boolean = False
    Private Shared mbHighlightBrush As Boolean = False
    Private Shared moBodyFill As System.Windows.Media.Color
    Private Shared moControlBrush As System.Windows.Media.Color
    Private Shared moHighlightBrush As System.Windows.Media.Color
    Private Shared moFontFamily As System.Windows.Media.FontFamily
    Private Shared mdDefaultFontSize As Double

    ''' <summary>
    ''' Font family to use for controls
    ''' </summary>
    Public ReadOnly Property FontFamily() As System.Windows.Media.FontFamily
        Get
            'default if not previously passed in
            If moFontFamily Is Nothing Then
                Dim oConverter As New System.Windows.Media.FontFamilyConverter()
                ' Nothing is the unset marker; the converted family is kept for all later reads.
                moFontFamily = oConverter.ConvertFromString(KHSkin.FontFamily)
            End If
            Return moFontFamily
        End Get
    End Property

    ''' <summary>
    ''' Default font size - base for font sizing
    ''' </summary>
    Public ReadOnly Property DefaultFontSize() As Double
        Get
            ' Zero doubles as the unset marker, so a skin size of 0 is read again on every call.
            If (mdDefaultFontSize = 0) Then
                mdDefaultFontSize = KHSkin.DefaultFontSize
            End If
            Return mdDefaultFontSize
        End Get
    End Property

    ''' <summary>
    ''' Default background color for control body backgrounds
    ''' </summary>
    Public ReadOnly Property BodyFill() As System.Windows.Media.Color
        Get
            'only set value reflection if ungated
            If mbBodyFill Then
                Return moBodyFill
            Else
                'set
                moBodyFill = System.Windows.Media.ColorConverter.ConvertFromString(KHSkin.bgBodyFill)
                'gate, once the conversion has worked, so a failed one is tried again on the next read
                mbBodyFill = True
                Return moBodyFill
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default background color for controls
    ''' </summary>
    Public ReadOnly Property ControlBrush() As System.Windows.Media.Color
        Get
            'only set value reflection if ungated
            If mbControlBrush Then
                Return moControlBrush
            Else
                'set
                moControlBrush = System.Windows.Media.ColorConverter.ConvertFromString(KHSkin.bgControlBrushKey)
                'gate
                mbControlBrush = True
                Return moControlBrush
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default highlight color
    ''' </summary>
    Public ReadOnly Property HighlightBrush() As System.Windows.Media.Color
        Get
            'only set value reflection if ungated
            If mbHighlightBrush Then
                Return moHighlightBrush
            Else
                'set
                moHighlightBrush = System.Windows.Media.ColorConverter.ConvertFromString(KHSkin.bgHighlightBrushKey)
                'gate
                mbHighlightBrush = True
                Return moHighlightBrush
            End If
        End Get
    End Property

End Class
