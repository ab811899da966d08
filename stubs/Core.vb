' Stand-in for Office's type library Microsoft.Office.Core: the ribbon interfaces that the add-in
' and whoever plays Word (the example, the tests) use. Office itself is not here.
Namespace Microsoft.Office.Core

    ''' <summary>Implemented by the add-in's ribbon: Word asks it for its Ribbon XML.</summary>
    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    ''' <summary>Implemented by whoever plays Word: the ribbon that the customUI's onLoad hands on.</summary>
    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ControlID As String)
    End Interface

    ''' <summary>Implemented by whoever plays Word: the control that a callback is called for.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

End Namespace
