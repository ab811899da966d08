''' <summary>
''' Each job of the ribbon, through ThisAddIn and the Word stand-in: WordHost loads the add-in as
''' Word does and calls the callbacks that the ribbon XML wires to each control.
''' </summary>
Public Class RibbonTests

    ''' <summary>
    ''' A shared constructor runs once, before the first test, so all tests of a run share one
    ''' settings folder; tests that change saved settings therefore put the defaults back.
    ''' </summary>
    Shared Sub New()
        ' Under Mono the saved settings live below XDG_DATA_HOME: each run starts from the defaults.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
    End Sub

    ''' <summary>Runs a callback that opens a modal dialog, answers it with OK and gives its caption.</summary>
    Private Shared Function Answer(callback As Action) As String
        ' Stays Nothing if the callback opens no dialog; if it opens several, the last one
        ' answered gives the caption.
        Dim caption As String = Nothing
        ' The Windows Forms timer ticks through the message loop that ShowDialog keeps pumping, so
        ' it reaches the dialog while callback is still blocked inside it; Using stops the timer
        ' once callback returns.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       ' ToArray copies the forms first, since setting
                                       ' DialogResult closes a form and changes OpenForms.
                                       For Each form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToArray()
                                           caption = form.Text
                                           form.DialogResult = DialogResult.OK
                                       Next
                                   End Sub
            timer.Start()
            callback()
        End Using
        Return caption
    End Function

    ''' <summary>The document, a paragraph a line, with the colour of its text.</summary>
    Private Shared Function Lines(host As WordHost) As String()
        Dim document = host.Application.ActiveDocument
        Return Enumerable.Range(1, document.Paragraphs.Count).Select(
            Function(i)
                Dim paragraph = document.Paragraphs(i).Range
                ' Drops the paragraph mark, so "[b1]" in blue reads "[b1] wdColorBlue"; mixed
                ' colours read 9999999, and a colour with no WdColor name reads as its number.
                Dim text = document.Range(paragraph.Start, paragraph.End - 1)
                ' Empty paragraphs give "" with no colour.
                Return If(text.Text = "", "", text.Text & " " & text.Font.Color.ToString())
            End Function).ToArray()
    End Function

    <Fact>
    Public Sub AddInStartsAndShowsTheSavedColours()
        Dim application As New Word.Application("")
        Dim ribbon = New ThisAddIn(application).CreateRibbonExtensibilityObject()
        Assert.IsType(Of Ribbon)(ribbon)
        Dim ui = XDocument.Parse(ribbon.GetCustomUI("Microsoft.Word.Document"))
        ' Office passes the control, and a check box's onAction its pressed state, an edit box's onChange its text.
        For Each attribute In ui.Descendants().Attributes().Where(Function(a) {"onLoad", "onAction", "onChange", "getText", "getPressed"}.Contains(a.Name.LocalName))
            ' Each callback name must match a public method of Ribbon, because WordHost finds them
            ' by name in the same way.
            Dim method = GetType(Ribbon).GetMethod(attribute.Value)
            Assert.True(method IsNot Nothing, attribute.Value)
            Dim parameters = method.GetParameters()
            Select Case attribute.Name.LocalName
                Case "onAction"
                    Assert.Equal(If(attribute.Parent.Name.LocalName = "checkBox", 2, 1), parameters.Length)
                Case "onChange"
                    Assert.Equal({GetType(Microsoft.Office.Core.IRibbonControl), GetType(String)}, parameters.Select(Function(p) p.ParameterType))
                Case "getText", "getPressed"
                    ' AndAlso binds tighter than OrElse: a getter either returns its value from
                    ' one parameter or hands it back through a ByRef second one, the two forms
                    ' WordHost.Value accepts.
                    Assert.True(parameters.Length = 1 AndAlso method.ReturnType IsNot GetType(Void) OrElse parameters.Length = 2 AndAlso parameters(1).ParameterType.IsByRef, attribute.Value)
                Case Else
                    ' Only onLoad is left here, and it takes only the IRibbonUI.
                    Assert.Equal(1, parameters.Length)
            End Select
        Next

        Dim host As New WordHost("")
        ' The settings folder is new, so the colour boxes show the defaults.
        Assert.Equal({"Light Orange", "Blue", "Red", "Green"}, {"txtCIClr", "txtBClr", "txtQClr", "txtAClr"}.Select(Function(id) host.Value(id)))
    End Sub

    <Fact>
    Public Sub InsertsEachTagAtTheCaretInItsColour()
        Dim host As New WordHost("Title" & vbLf & "Body")
        ' "Title" and its mark take positions 0 to 5, so 6 puts the caret at the start of Body.
        host.Application.Selection.SetRange(6, 6)
        For Each button In {"btnAddCenter", "btnAddInfo", "AddBlockTag", "AddQ", "AddA"}
            host.Click(button)
        Next
        Assert.Equal({"Title wdColorAutomatic", "[Center] wdColorLightOrange", "[Info] wdColorLightOrange", "[b1] wdColorBlue",
                      "[q1] wdColorRed", "[a] wdColorGreen", "Body wdColorAutomatic"}, Lines(host))
        ' Each tag is a paragraph of its own: 9 + 7 + 5 + 5 + 4 = 30 characters with their marks,
        ' so the caret that started at 6 ends at 36, still before Body.
        Assert.Equal(36, host.Application.Selection.Start)
        Assert.Equal(36, host.Application.Selection.End)
        ' An empty selection reports its caret colour, else the colour of the character before it;
        ' this checks that typing on would not continue in a tag colour.
        Assert.Equal(Word.WdColor.wdColorAutomatic, host.Application.Selection.Font.Color)
        ' Each counter went up by one for its one tag.
        Assert.Equal({"2", "2"}, {host.Value("txtB"), host.Value("txtQ")})
    End Sub

    <Fact>
    Public Sub CountersTakeNumbersRefuseOtherTextAndReset()
        Dim host As New WordHost("")
        ' Each row holds the counter's edit box, the button that inserts its tag, its reset
        ' button, and the tag that the counter value 7 gives.
        For Each counter In {({"txtB", "AddBlockTag", "Button1", "[b7]"}), ({"txtQ", "AddQ", "btnResetQ", "[q7]"})}
            host.Change(counter(0), "7")
            Assert.Equal("Invalid value", Answer(Sub() host.Change(counter(0), "seven")))
            ' Change showed "seven", so Value returns 7 only because the rejection invalidated the
            ' box and its getter was asked again.
            Assert.Equal("7", host.Value(counter(0)))
            host.Click(counter(1))
            ' The tag takes the counter's value, and then the counter goes up by one.
            Assert.Contains(counter(3) & vbCr, host.Application.ActiveDocument.Content.Text)
            Assert.Equal("8", host.Value(counter(0)))
            host.Click(counter(2))
            Assert.Equal("1", host.Value(counter(0)))
        Next
    End Sub

    <Fact>
    Public Sub TagAllTagsQuestionsAndAnswers()
        Dim text = "Q1" & vbLf & "A1" & vbLf & "A2" & vbLf & vbLf & "Q2" & vbLf & "B2"
        Dim cases = {
            (multiQ:=False, aAndQ:=False, expected:={"Q1", "[q1]", "A1", "[a]", "A2", "[a]", "Q2", "[q2]", "B2", "[a]"}),
            (multiQ:=False, aAndQ:=True, expected:={"Q1", "[q1]", "A1", "[a]", "A2", "[a]", "", "Q2", "[q2]", "B2", "[a]"}),
            (multiQ:=True, aAndQ:=False, expected:={"Q1", "[q1]", "A1", "[a]", "A2", "[a]", "", "[a]", "Q2", "[a]", "B2", "[a]"})}
        For Each c In cases
            Dim host As New WordHost(text)
            ' multiQ is saved between hosts, so it is clicked only when its state differs from the
            ' case's; aAndQ is clicked only for the case that wants it.
            If CBool(host.Value("multiQ")) <> c.multiQ Then host.Click("multiQ")
            If c.aAndQ Then host.Click("aAndQ")
            ' Content.End is the text's length, so the whole document is selected.
            host.Application.Selection.SetRange(0, host.Application.ActiveDocument.Content.End)
            host.Click("TagAll")
            Dim colours As New Dictionary(Of String, String) From {{"[q", "wdColorRed"}, {"[a", "wdColorGreen"}}
            ' Expected lines carry red for [q tags, green for [a tags and automatic otherwise.
            ' With no option the blank paragraph is dropped and Q2 gets [q2]; with aAndQ the blank
            ' paragraph stays; with multiQ it stays, gets an [a] of its own, and Q2 gets [a]
            ' instead of a question tag.
            Assert.Equal(c.expected.Select(Function(line) If(line = "", "", line & " " & If(colours.ContainsKey(line.Substring(0, 2)), colours(line.Substring(0, 2)), "wdColorAutomatic"))), Lines(host))
        Next

        Dim blank As New WordHost("Q" & vbLf & "  " & vbLf & "A")
        ' Positions 2 to 5 cover the two spaces and their mark, so only the middle paragraph is
        ' tagged; a paragraph of spaces is kept and gets its own [a].
        blank.Application.Selection.SetRange(2, 5)
        blank.Click("TagAll")
        Assert.Equal({"Q wdColorAutomatic", "   wdColorAutomatic", "[a] wdColorGreen", "A wdColorAutomatic"}, Lines(blank))
    End Sub

    <Fact>
    Public Sub FixTagsRepairsMistypedTagsUpToTheCounters()
        Dim host As New WordHost("]b2]" & vbLf & "3[q]" & vbLf & "a][" & vbLf & "  [a]  " & vbLf & "]b9]")
        host.Change("txtB", "3")
        host.Change("txtQ", "3")
        ' Answer closes the dialog that btnFixTags opens; only the text and the status bar are
        ' checked.
        Answer(Sub() host.Click("btnFixTags"))
        ' Counters at 3 bound the repairs: ]b2] and 3[q] become [b2] and [q3], stray brackets and
        ' spaces around [a] go, and ]b9] stays because 9 is above 3.
        Assert.Equal("[b2]" & vbCr & "[q3]" & vbCr & "[a]" & vbCr & "[a]" & vbCr & "]b9]" & vbCr, host.Application.ActiveDocument.Content.Text)
        Assert.Equal("Done!", host.Application.StatusBar)

        ' A two-digit tag is repaired whole, not as the tag for its first digit.
        Dim twoDigits As New WordHost("[b[12" & vbLf & "[q]12")
        ' Counters at 12 put the two-digit tags within range.
        twoDigits.Change("txtB", "12")
        twoDigits.Change("txtQ", "12")
        Answer(Sub() twoDigits.Click("btnFixTags"))
        Assert.Equal("[b12]" & vbCr & "[q12]" & vbCr, twoDigits.Application.ActiveDocument.Content.Text)
    End Sub

    <Fact>
    Public Sub ColorAllRecoloursEveryTag()
        Dim host As New WordHost(String.Join(vbLf, "[Center]", "[Info]", "[b1]", "[q1]", "[a]", "x", "[b2]", "[q2]", "[a]", "[a]"))
        ' Each tag takes its kind's default colour, and the plain line x keeps automatic.
        host.Click("ClrAll")
        Assert.Equal({"[Center] wdColorLightOrange", "[Info] wdColorLightOrange", "[b1] wdColorBlue", "[q1] wdColorRed", "[a] wdColorGreen", "x wdColorAutomatic",
                      "[b2] wdColorBlue", "[q2] wdColorRed", "[a] wdColorGreen", "[a] wdColorGreen"}, Lines(host))
    End Sub

    <Fact>
    Public Sub TagColoursAreChosenSavedAndReset()
        ' Each row holds the choose button, the default button, the colour box, the tag button,
        ' the default colour's name, and the WdColor name it shows as.
        For Each kind In {({"Button2", "CIDefault", "txtCIClr", "btnAddCenter", "Light Orange", "wdColorLightOrange"}),
                          ({"Button3", "BDefault", "txtBClr", "AddBlockTag", "Blue", "wdColorBlue"}),
                          ({"Button4", "QDefault", "txtQClr", "AddQ", "Red", "wdColorRed"}),
                          ({"Button5", "ADefault", "txtAClr", "AddA", "Green", "wdColorGreen"})}
            Dim host As New WordHost("")
            ' Answered with OK, the dialog gives the colour it opened with, black.
            Answer(Sub() host.Click(kind(0)))
            Assert.Equal("Black", host.Value(kind(2)))
            host.Click(kind(3))
            ' Black is colour value 0, which has no WdColor member, so its name is the number and
            ' the line ends in " 0".
            Assert.EndsWith(" 0", Lines(host)(0))
            ' A new host reads the saved choice, so Black outlives the first host.
            host = New WordHost("")
            Assert.Equal("Black", host.Value(kind(2)))
            host.Change(kind(2), "Pink")
            ' A typed colour name is not taken: the box shows the saved Black again.
            Assert.Equal("Black", host.Value(kind(2)))
            host.Click(kind(1))
            Assert.Equal(kind(4), host.Value(kind(2)))
            host.Click(kind(3))
            Assert.EndsWith(" " & kind(5), Lines(host)(0))
            ' Restoring the default is saved too, which leaves the defaults for the tests that
            ' follow.
            Assert.Equal(kind(4), New WordHost("").Value(kind(2)))
        Next

        Dim before = CBool(New WordHost("").Value("multiQ"))
        ' Two clicks, each in a separate host, flip the saved state and then bring it back to
        ' where it began.
        For Each pressed In {Not before, before}
            Call New WordHost("").Click("multiQ")
            Assert.Equal(pressed, New WordHost("").Value("multiQ"))
        Next

        ' Office asks every control again after an invalidation: the check box's getPressed must not
        ' invalidate, or the ribbon would refresh without end.
        Dim ui As New CountingRibbonUI()
        Dim ribbon As New Ribbon()
        ribbon.Ribbon_Load(ui)
        ' Nothing for both arguments calls the two-parameter getter directly, with no WordHost to
        ' cache or wrap the call.
        ribbon.multiQgetPressed(Nothing, Nothing)
        Assert.Equal(1, ui.Invalidations)
    End Sub

    ''' <summary>
    ''' Invalidate and InvalidateControl are counted alike, so any refresh request shows in the
    ''' total.
    ''' </summary>
    Private Class CountingRibbonUI
        Implements Microsoft.Office.Core.IRibbonUI
        Public Invalidations As Integer

        Public Sub Invalidate() Implements Microsoft.Office.Core.IRibbonUI.Invalidate
            Invalidations += 1
        End Sub

        Public Sub InvalidateControl(ControlID As String) Implements Microsoft.Office.Core.IRibbonUI.InvalidateControl
            Invalidations += 1
        End Sub
    End Class
End Class
