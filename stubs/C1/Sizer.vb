' Stands in for ComponentOne's sizer (namespace C1.Win.C1Sizer): a component that leaves the
' layout as the designer made it.
Namespace C1.Win.C1Sizer

    Public Class C1SizerLight
        Inherits Component
        Implements ISupportInitialize

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property ResizeFonts As Boolean = True
        Public Property Enabled As Boolean = True

        ''' <summary>Controls keep the size and place the designer gave them.</summary>
        Public Sub SetAutoResize(ctl As Control, value As Boolean)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
