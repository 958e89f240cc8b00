' Stand-in for Janus.Windows.EditControls and Janus.Windows.GridEX.EditControls (commercial UI
' suite, not available here): each control is the WinForms control it looks like, plus the
' members the designers set.
Imports Janus.Windows.Common

Namespace Janus.Windows.EditControls

    ''' <summary>
    ''' Each control draws as the WinForms control it inherits; OfficeColorScheme,
    ''' VisualStyleManager and FrameStyle are only stored, unlike the Janus controls, which draw by
    ''' them.
    ''' </summary>
    Public Enum ImageHorizontalAlignment
        Near
        Center
        Far
    End Enum

    Public Enum FrameStyle
        Top
    End Enum

    Public Class UIButton
        Inherits Button

        Private _icon As Icon
        Private _imageHorizontalAlignment As ImageHorizontalAlignment = ImageHorizontalAlignment.Near

        Public Property OfficeColorScheme As UI.OfficeColorScheme
        Public Property VisualStyleManager As VisualStyleManager

        ''' <summary>The icon shown beside the text.</summary>
        Public Property Icon As Icon
            Get
                Return _icon
            End Get
            Set(ByVal value As Icon)
                _icon = value
                Image = If(value Is Nothing, Nothing, value.ToBitmap())
            End Set
        End Property

        Public Property ImageHorizontalAlignment As ImageHorizontalAlignment
            Get
                Return _imageHorizontalAlignment
            End Get
            Set(ByVal value As ImageHorizontalAlignment)
                _imageHorizontalAlignment = value
                Select Case value
                    Case ImageHorizontalAlignment.Near : ImageAlign = ContentAlignment.MiddleLeft
                    Case ImageHorizontalAlignment.Center : ImageAlign = ContentAlignment.MiddleCenter
                    Case ImageHorizontalAlignment.Far : ImageAlign = ContentAlignment.MiddleRight
                End Select
            End Set
        End Property
    End Class

    Public Class UIGroupBox
        Inherits GroupBox
        Implements ISupportInitialize

        Public Property FrameStyle As FrameStyle
        Public Property OfficeColorScheme As UI.OfficeColorScheme
        Public Property VisualStyleManager As VisualStyleManager

        ''' <summary>
        ''' Empty here, so designer settings between BeginInit and EndInit take effect at once.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class UICheckBox
        Inherits CheckBox

        Public Property OfficeColorScheme As UI.OfficeColorScheme
        Public Property VisualStyleManager As VisualStyleManager
    End Class

    Public Class UIProgressBar
        Inherits ProgressBar

        Public Property OfficeColorScheme As UI.OfficeColorScheme
        Public Property VisualStyleManager As VisualStyleManager
    End Class

End Namespace

Namespace Janus.Windows.GridEX.EditControls

    Public Class EditBox
        Inherits TextBox

        Public Property VisualStyleManager As VisualStyleManager
    End Class

End Namespace
