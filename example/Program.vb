''' <summary>
''' Loads the add-in on the document named on the command line, then reads commands from standard
''' input, one a line: select START END, click ID, type ID TEXT, show, quit.
''' </summary>
Module Program
    Sub Main(args As String())
        ' args(0) names a text file, which must be given; WordHost makes each of its lines a
        ' paragraph and loads the add-in on that document.
        Dim host As New WordHost(IO.File.ReadAllText(args(0)))
        Dim line = Console.ReadLine()
        Do Until line Is Nothing OrElse line = "quit"
            ' Splitting into at most three parts keeps spaces inside typed text: "type txtB a b"
            ' gives "type", "txtB" and "a b".
            Dim words = line.Split({" "c}, 3)
            Try
                If words(0) = "show" Then
                    Show(host)
                ElseIf words(0) = "select" AndAlso words.Length = 3 Then
                    host.Application.Selection.SetRange(CInt(words(1)), CInt(words(2)))
                ElseIf (words(0) = "click" OrElse words(0) = "type") AndAlso words.Length > 1 AndAlso host.Control(words(1)) Is Nothing Then
                    Console.WriteLine("no control " & words(1))
                ElseIf words(0) = "click" Then
                    host.Click(words(1))
                ElseIf words(0) = "type" Then
                    ' A "type ID" line with no text passes an empty string, which clears the edit
                    ' box.
                    host.Change(words(1), If(words.Length = 3, words(2), ""))
                Else
                    Console.WriteLine("unknown command: " & line)
                End If
            Catch ex As Exception
                ' Callbacks run through reflection, which wraps their exceptions, so the inner
                ' exception carries the callback's own message.
                Console.WriteLine("error: " & If(ex.InnerException, ex).Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>Prints the ribbon's controls, the document with the colour of each run, and the status bar.</summary>
    Private Sub Show(host As WordHost)
        ' Only labelled controls and edit boxes are listed; Value calls a control's get callback
        ' only when its shown value has been invalidated.
        For Each control In host.Controls.Where(Function(element) element.@label IsNot Nothing OrElse element.Name.LocalName = "editBox")
            Console.WriteLine("{0} {1} ""{2}"" {3}", control.Name.LocalName, control.@id, control.@label, host.Value(control.@id))
        Next
        Dim document = host.Application.ActiveDocument
        For i = 1 To document.Paragraphs.Count
            Dim paragraph = document.Paragraphs(i).Range
            Dim text = New Text.StringBuilder(paragraph.Start.ToString().PadLeft(5) & ":")
            Dim runStart = paragraph.Start
            ' Each character is compared with the first of the current run, and the paragraph mark
            ' is left out. For "ab" with a red and b blue, position 1 closes the run "a", and
            ' position 2, the mark, closes the run "b".
            For position = paragraph.Start + 1 To paragraph.End - 1
                Dim color = document.Range(runStart, runStart + 1).Font.Color
                If position = paragraph.End - 1 OrElse document.Range(position, position + 1).Font.Color <> color Then
                    text.AppendFormat(" ""{0}"" {1}", document.Range(runStart, position).Text, color)
                    runStart = position
                End If
            Next
            Console.WriteLine(text)
        Next
        ' StatusBar holds whatever a callback last wrote there.
        Console.WriteLine("status bar: " & host.Application.StatusBar)
    End Sub
End Module
