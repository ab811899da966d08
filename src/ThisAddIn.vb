''' <summary>
''' The add-in that Word loads: it keeps Word's Application for the ribbon's callbacks and hands Word
''' the ribbon, Ribbon. The designer-built ZenbeMex is the older version of it and is not loaded.
''' </summary>
Public Class ThisAddIn
    Public ReadOnly Property Application As Microsoft.Office.Interop.Word.Application

    Public Sub New(application As Microsoft.Office.Interop.Word.Application)
        Me.Application = application
        Globals.ThisAddIn = Me
    End Sub

    Public Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return New Ribbon()
    End Function
End Class

''' <summary>The loaded add-in, for the ribbon's callbacks.</summary>
Friend NotInheritable Class Globals
    Friend Shared Property ThisAddIn As ThisAddIn
End Class
