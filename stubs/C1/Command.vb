' Stands in for ComponentOne's docking tab (namespace C1.Win.C1Command): a tab control and its pages.
Namespace C1.Win.C1Command

    Public Enum ButtonLayoutEnum
        UseHeight = 0
    End Enum

    Public Enum TabStyleEnum
        Office2007 = 0
    End Enum

    Public Enum VisualStyle
        Office2007Blue = 0
    End Enum

    Public Class C1DockingTab
        Inherits TabControl
        Implements ISupportInitialize

        ''' <summary>An index past the last page is ignored.</summary>
        Public Shadows Property SelectedIndex As Integer
            Get
                Return MyBase.SelectedIndex
            End Get
            Set(value As Integer)
                If value < TabPages.Count Then MyBase.SelectedIndex = value
            End Set
        End Property

        ''' <summary>
        ''' These style properties are only stored. The tabs draw as the base TabControl's do, not
        ''' in the ComponentOne visual style.
        ''' </summary>
        Public Property SelectedTabBold As Boolean
        Public Property TabAreaBorder As Boolean
        Public Property TabLayout As ButtonLayoutEnum
        Public Property TabStyle As TabStyleEnum
        Public Property VisualStyle As VisualStyle
        Public Property VisualStyleBase As VisualStyle

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1DockingTabPage
        Inherits TabPage

        Public Property CaptionText As String = ""
    End Class

End Namespace
