''' <summary>
''' Plays Word's part in loading the add-in: makes ThisAddIn on a document, takes its ribbon's XML
''' and calls the ribbon's callbacks by the names that the XML gives, as Office does.
''' </summary>
Public Class WordHost
    Implements IRibbonUI

    Public ReadOnly Application As Word.Application
    Private ReadOnly Ribbon As Object
    ''' <summary>The ribbon's controls: every element of its XML that has an id.</summary>
    Public ReadOnly Controls As List(Of XElement)
    ''' <summary>What each control shows: the value its get callback gave, until the ribbon invalidates it.</summary>
    Private ReadOnly Shown As New Dictionary(Of String, Object)

    ''' <summary>Loads the add-in on a document made of this text, one paragraph a line.</summary>
    Public Sub New(text As String)
        Application = New Word.Application(text)
        Ribbon = New ThisAddIn(Application).CreateRibbonExtensibilityObject()
        Dim ui = XDocument.Parse(DirectCast(Ribbon, IRibbonExtensibility).GetCustomUI("Microsoft.Word.Document"))
        Controls = ui.Descendants().Where(Function(element) element.@id IsNot Nothing).ToList()
        Invoke(ui.Root.@onLoad, Me)
    End Sub

    Public Function Control(id As String) As XElement
        Return Controls.FirstOrDefault(Function(element) element.@id = id)
    End Function

    Private Shared Function Getter(control As XElement) As String
        Return If(control.@getText, control.@getPressed)
    End Function

    Private Function Invoke(callback As String, ParamArray args As Object()) As Object
        Return Ribbon.GetType().GetMethod(callback).Invoke(Ribbon, args)
    End Function

    ''' <summary>A button's onAction; a check box's flips its pressed state first and passes it on.</summary>
    Public Sub Click(id As String)
        If Control(id).Name.LocalName = "checkBox" Then
            Shown(id) = Not CBool(Value(id))
            Invoke(Control(id).@onAction, New RibbonControl(id), Shown(id))
        Else
            Invoke(Control(id).@onAction, New RibbonControl(id))
        End If
    End Sub

    ''' <summary>Text typed into an edit box: it shows the text, and its onChange gets it.</summary>
    Public Sub Change(id As String, text As String)
        Shown(id) = text
        Invoke(Control(id).@onChange, New RibbonControl(id), text)
    End Sub

    ''' <summary>
    ''' The control's value as its get callback gives it, asked afresh only after an invalidation; a
    ''' callback that is a Sub hands its value back through its second, ByRef parameter.
    ''' </summary>
    Public Function Value(id As String) As Object
        Dim callback = Getter(Control(id))
        If Not Shown.ContainsKey(id) Then
            Dim args As Object() = {New RibbonControl(id), Nothing}
            Dim result As Object = If(Control(id).Name.LocalName = "checkBox", CObj(False), Nothing)
            If callback IsNot Nothing AndAlso Ribbon.GetType().GetMethod(callback).ReturnType Is GetType(Void) Then
                Invoke(callback, args)
                result = args(1)
            ElseIf callback IsNot Nothing Then
                result = Invoke(callback, args(0))
            End If
            Shown(id) = result
        End If
        Return Shown(id)
    End Function

    Public Sub Invalidate() Implements IRibbonUI.Invalidate
        For Each element In Controls
            InvalidateControl(element.@id)
        Next
    End Sub

    Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
        If Getter(Control(ControlID)) IsNot Nothing Then Shown.Remove(ControlID)
    End Sub
End Class

Public Class RibbonControl
    Implements IRibbonControl

    Public Sub New(id As String)
        Me.Id = id
    End Sub

    Public ReadOnly Property Id As String Implements IRibbonControl.Id
End Class
