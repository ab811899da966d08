' Stand-in for Word's type library Microsoft.Office.Interop.Word: Word holding one document in
' memory, with the members that the add-in calls and that the example, playing Word, needs. It
' makes the real edits on the text and on the colour of each character; Word's window, layout and
' files are not here.
Namespace Microsoft.Office.Interop.Word

    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorRed = 255
        wdColorGreen = 32768
        wdColorLightOrange = 39423
        wdColorBlue = 16711680
    End Enum

    Public Enum WdReplace
        wdReplaceAll = 2
    End Enum

    Public Enum WdFindWrap
        wdFindContinue = 1
    End Enum

    ''' <summary>Word with one document, made from its text, one paragraph a line.</summary>
    Public Class Application
        Public ReadOnly Property ActiveDocument As Document
        Public ReadOnly Property Selection As Selection
        Public Property StatusBar As String

        Public Sub New(text As String)
            ActiveDocument = New Document(text)
            Selection = New Selection(ActiveDocument)
        End Sub

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return ActiveDocument.Paragraphs
            End Get
        End Property
    End Class

    Public Class Document
        ''' <summary>The text, with Word's paragraph mark vbCr ending every paragraph, and the colour of each character.</summary>
        Friend Text As String
        Friend ReadOnly Colors As New List(Of WdColor)
        ''' <summary>The Selection, which keeps its place in the text across the edits of other ranges.</summary>
        Friend Selection As Selection

        Friend Sub New(text As String)
            Me.Text = Normalize(text)
            If Not Me.Text.EndsWith(vbCr) Then Me.Text &= vbCr
            Colors.AddRange(Enumerable.Repeat(WdColor.wdColorAutomatic, Me.Text.Length))
        End Sub

        ''' <summary>Turns each line break into one paragraph mark, as Word does with inserted text.</summary>
        Friend Shared Function Normalize(text As String) As String
            Return text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return Range(0, Text.Length)
            End Get
        End Property

        Public Function Range(Start As Integer, [End] As Integer) As Range
            Return New Range(Me, Start, [End])
        End Function

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(Me, 1, ParagraphIndex(Text.Length))
            End Get
        End Property

        ''' <summary>The number, counted from 1, of the paragraph that holds the character at pos.</summary>
        Friend Function ParagraphIndex(pos As Integer) As Integer
            Dim marks = Text.Take(pos).Count(Function(c) c = ControlChars.Cr)
            Return If(pos < Text.Length, marks + 1, marks)
        End Function

        Friend Function Paragraph(index As Integer) As Paragraph
            If index < 1 OrElse index > Paragraphs.Count Then Return Nothing
            Return New Paragraph(Me, index)
        End Function

        ''' <summary>
        ''' Puts newText in place of the characters from start to end, in the colour given, else in the
        ''' colour of the character before. The Selection moves with the text after the edit, unless it
        ''' is the range that edits.
        ''' </summary>
        Friend Sub Replace(start As Integer, [end] As Integer, newText As String, editor As Range, Optional color As WdColor? = Nothing)
            If color Is Nothing Then color = If(start > 0, Colors(start - 1), WdColor.wdColorAutomatic)
            Text = Text.Remove(start, [end] - start).Insert(start, newText)
            Colors.RemoveRange(start, [end] - start)
            Colors.InsertRange(start, Enumerable.Repeat(color.Value, newText.Length))
            If Selection IsNot editor Then
                Selection.Start = Moved(Selection.Start, start, [end], newText.Length)
                Selection.End = Moved(Selection.End, start, [end], newText.Length)
            End If
        End Sub

        Private Shared Function Moved(pos As Integer, start As Integer, [end] As Integer, length As Integer) As Integer
            If pos >= [end] Then Return pos + length - ([end] - start)
            Return Math.Min(pos, start)
        End Function
    End Class

    Public Class Range
        Friend ReadOnly Document As Document
        Public Property Start As Integer
        Public Property [End] As Integer
        ''' <summary>The colour set on an empty range, which the text that InsertAfter adds next takes.</summary>
        Friend CaretColor As WdColor?

        Friend Sub New(document As Document, start As Integer, [end] As Integer)
            Me.Document = document
            Me.Start = start
            Me.End = [end]
        End Sub

        Public Property Text As String
            Get
                Return Document.Text.Substring(Start, [End] - Start)
            End Get
            Set(value As String)
                value = Document.Normalize(value)
                Document.Replace(Start, [End], value, Me)
                [End] = Start + value.Length
            End Set
        End Property

        Public Sub InsertAfter(Text As String)
            Text = Document.Normalize(Text)
            Document.Replace([End], [End], Text, Me, CaretColor)
            CaretColor = Nothing
            [End] += Text.Length
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Find As Find
            Get
                Return New Find(Me)
            End Get
        End Property

        ''' <summary>The paragraphs that the range touches; an empty range touches the one it stands in.</summary>
        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Dim first = Document.ParagraphIndex(Start)
                Dim last = If([End] > Start, Document.ParagraphIndex([End] - 1), first)
                Return New Paragraphs(Document, first, last - first + 1)
            End Get
        End Property
    End Class

    Public Class Selection
        Inherits Range

        Friend Sub New(document As Document)
            MyBase.New(document, 0, 0)
            document.Selection = Me
        End Sub

        Public Sub SetRange(Start As Integer, [End] As Integer)
            Me.Start = Start
            Me.End = [End]
            CaretColor = Nothing
        End Sub
    End Class

    Public Class Font
        Private ReadOnly Range As Range

        Friend Sub New(range As Range)
            Me.Range = range
        End Sub

        ''' <summary>
        ''' The colour of the range's characters, or Word's wdUndefined (9999999) where they differ. An
        ''' empty range gives the colour that text inserted there would take.
        ''' </summary>
        Public Property Color As WdColor
            Get
                Dim colors = Range.Document.Colors
                If Range.Start = Range.End Then
                    Return If(Range.CaretColor, If(Range.Start > 0, colors(Range.Start - 1), WdColor.wdColorAutomatic))
                End If
                Dim first = colors(Range.Start)
                For i = Range.Start + 1 To Range.End - 1
                    If colors(i) <> first Then Return CType(9999999, WdColor)
                Next
                Return first
            End Get
            Set(value As WdColor)
                If Range.Start = Range.End Then Range.CaretColor = value
                For i = Range.Start To Range.End - 1
                    Range.Document.Colors(i) = value
                Next
            End Set
        End Property
    End Class

    Public Class Paragraphs
        Private ReadOnly Document As Document
        Private ReadOnly First As Integer
        Public ReadOnly Property Count As Integer

        Friend Sub New(document As Document, first As Integer, count As Integer)
            Me.Document = document
            Me.First = first
            Me.Count = count
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As Paragraph
            Get
                Return Document.Paragraph(First + Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The paragraph with a given number: it keeps that number when text is inserted after it, and
    ''' when it is deleted the number falls to the paragraph that follows.
    ''' </summary>
    Public Class Paragraph
        Private ReadOnly Document As Document
        Private ReadOnly Index As Integer

        Friend Sub New(document As Document, index As Integer)
            Me.Document = document
            Me.Index = index
        End Sub

        ''' <summary>The paragraph's text with its mark.</summary>
        Public ReadOnly Property Range As Range
            Get
                Dim start = 0
                For i = 2 To Index
                    start = Document.Text.IndexOf(ControlChars.Cr, start) + 1
                Next
                Return Document.Range(start, Document.Text.IndexOf(ControlChars.Cr, start) + 1)
            End Get
        End Property

        Public Function [Next](Optional Count As Integer = 1) As Paragraph
            Return Document.Paragraph(Index + Count)
        End Function

        Public Function Previous(Optional Count As Integer = 1) As Paragraph
            Return Document.Paragraph(Index - Count)
        End Function
    End Class

    Public Class Find
        Public ReadOnly Property Parent As Range
        Public Property Text As String
        Public Property Forward As Boolean = True
        Public Property Found As Boolean

        Friend Sub New(parent As Range)
            Me.Parent = parent
        End Sub

        ''' <summary>
        ''' Word's parameters in Word's order; those that are missing take Word's defaults, and FindText
        ''' defaults to Text. With Replace = wdReplaceAll it replaces every occurrence inside the range in
        ''' one pass and tells whether it replaced any. Else it moves the range onto the next occurrence:
        ''' inside the range the first time, after the previous match afterwards.
        ''' </summary>
        Public Function Execute(Optional FindText As Object = Nothing, Optional MatchCase As Object = Nothing,
                                Optional MatchWholeWord As Object = Nothing, Optional MatchWildcards As Object = Nothing,
                                Optional MatchSoundsLike As Object = Nothing, Optional MatchAllWordForms As Object = Nothing,
                                Optional Forward As Object = Nothing, Optional Wrap As Object = Nothing,
                                Optional Format As Object = Nothing, Optional ReplaceWith As Object = Nothing,
                                Optional Replace As Object = Nothing) As Boolean
            Dim what = CStr(If(Given(FindText), FindText, Text))
            Dim comparison = If(Given(MatchCase) AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim document = Parent.Document
            If Given(Replace) AndAlso CInt(Replace) = WdReplace.wdReplaceAll Then
                Dim replacement = Document.Normalize(CStr(ReplaceWith))
                Dim replaced = False
                Dim at = document.Text.IndexOf(what, Parent.Start, comparison)
                Do While at >= 0 AndAlso at + what.Length <= Parent.End
                    document.Replace(at, at + what.Length, replacement, Parent, document.Colors(at))
                    Parent.End += replacement.Length - what.Length
                    replaced = True
                    at = document.Text.IndexOf(what, at + replacement.Length, comparison)
                Loop
                Return replaced
            End If
            Dim from = If(Found, Parent.End, Parent.Start)
            Dim limit = If(Found, document.Text.Length, Parent.End)
            Dim match = document.Text.IndexOf(what, from, comparison)
            Found = match >= 0 AndAlso match + what.Length <= limit
            If Found Then
                Parent.Start = match
                Parent.End = match + what.Length
            End If
            Return Found
        End Function

        Private Shared Function Given(value As Object) As Boolean
            Return value IsNot Nothing AndAlso TypeOf value IsNot System.Reflection.Missing
        End Function
    End Class

End Namespace
