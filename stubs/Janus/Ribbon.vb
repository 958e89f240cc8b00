' Stand-in for Janus.Windows.Ribbon.OfficeFormAdorner (commercial UI suite, not available here):
' the component that draws an Office frame around a form; here the form keeps its own frame.
Namespace Janus.Windows.Ribbon

    Public Enum OfficeColorScheme
        Managed
        Gray
        Black
    End Enum

    Public Enum VisualStyle
        Office2007
    End Enum

    Public Class OfficeFormAdorner
        Inherits Component
        Implements ISupportInitialize

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Form As Form
        Public Property OfficeColorScheme As OfficeColorScheme
        Public Property VisualStyle As VisualStyle

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
