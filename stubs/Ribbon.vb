' Stand-in for the designer types of the VSTO runtime's Microsoft.Office.Tools.Ribbon, with the
' members that src/ZenbeMex.vb calls. They only hold what the designer sets: nothing draws them,
' and nothing raises their events, for Word does not load that ribbon here.
Namespace Microsoft.Office.Tools.Ribbon

    Public Enum RibbonControlIdType
        Office
    End Enum

    Public Class RibbonControlId
        Public Property ControlIdType As RibbonControlIdType
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonComponent
        Inherits System.ComponentModel.Component
        Public Property Name As String
        Public Property Label As String
        ''' <summary>The controls that a group, a box or a button group holds.</summary>
        Public ReadOnly Property Items As New List(Of RibbonComponent)

        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(performLayout As Boolean)
        End Sub

        Public Sub PerformLayout()
        End Sub
    End Class

    Public Class OfficeRibbon
        Inherits RibbonComponent
        Public ReadOnly Property Tabs As New List(Of RibbonTab)
        Public Property RibbonType As String
    End Class

    Public Class RibbonTab
        Inherits RibbonComponent
        Public ReadOnly Property ControlId As New RibbonControlId
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonComponent
    End Class

    Public Class RibbonBox
        Inherits RibbonComponent
    End Class

    Public Class RibbonButtonGroup
        Inherits RibbonComponent
    End Class

    Public Class RibbonButton
        Inherits RibbonComponent
        Public Event Click(sender As Object, e As RibbonControlEventArgs)
    End Class

    Public Class RibbonEditBox
        Inherits RibbonComponent
        Public Property Text As String
        Public Event TextChanged(sender As Object, e As RibbonControlEventArgs)
    End Class

    Public Class RibbonLabel
        Inherits RibbonComponent
    End Class

    Public Class RibbonSeparator
        Inherits RibbonComponent
    End Class

    Public Class RibbonCheckBox
        Inherits RibbonComponent
    End Class

End Namespace
