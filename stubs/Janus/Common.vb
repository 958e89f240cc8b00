' Stand-in for Janus.Windows.Common (commercial UI suite, not available here): the colour scheme
' and the VisualStyleManager component the designers of IUpdate and frmLogin set up.
Imports System.Collections.ObjectModel

Namespace Janus.Windows.Common

    Public Enum OfficeColorScheme
        Managed
        Gray
    End Enum

    Public Enum VisualStyle
        Office2007
    End Enum

    Public Class JanusColorScheme
        Public Property Name As String
        Public Property HighlightTextColor As Color
        Public Property OfficeColorScheme As OfficeColorScheme
        Public Property OfficeCustomColor As Color
        Public Property VisualStyle As VisualStyle
    End Class

    ''' <summary>Holds the colour schemes the controls that name it share.</summary>
    Public Class VisualStyleManager
        Inherits Component

        Private ReadOnly _colorSchemes As New Collection(Of JanusColorScheme)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public ReadOnly Property ColorSchemes As Collection(Of JanusColorScheme)
            Get
                Return _colorSchemes
            End Get
        End Property
    End Class

End Namespace

Namespace Janus.Windows.UI

    Public Enum OfficeColorScheme
        Managed
        Gray
    End Enum

End Namespace
