' Adds a Word ribbon that inserts colored tag lines ([Center], [Info], numbered [bN] blocks,
' numbered [qN] questions and [a] answers) at the cursor or after selected paragraphs, recolors
' existing tags, repairs malformed ones, and keeps the four tag colors in user settings.
' Ribbon_Load copies the saved colors and option into the fields. Each later callback reads or
' writes those fields and then calls Invalidate, so Office asks the get-callbacks for fresh text
' and pressed states. numBlock and numQst hold the next block and question numbers: the insert
' buttons advance them, the text boxes and reset buttons set them, and the repair pass uses them
' as upper bounds. Ribbon_Load must run before any callback that calls Invalidate, because those
' calls go through the stored IRibbonUI.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Office = Microsoft.Office
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' ComVisible lets Office reach IRibbonExtensibility and the public callback methods through COM.
''' </summary>
<ComVisible(True)>
Public Class Ribbon
    Implements Microsoft.Office.Core.IRibbonExtensibility
    ''' <summary>
    ''' Set only in Ribbon_Load and Nothing before it. Every Invalidate call below goes through this
    ''' field.
    ''' </summary>
    Public ribbon As IRibbonUI
    ''' <summary>
    ''' The next block number, kept as a String so a callback can hand it to the ribbon as is.
    ''' Arithmetic on it relies on VB's implicit conversion, so "3" + 1 is stored back as "4".
    ''' </summary>
    Public numBlock As String = "1"
    ''' <summary>
    ''' The next question number. It follows the same String rules as numBlock, and TagAll_Click
    ''' also advances it.
    ''' </summary>
    Public numQst As String = "1"
    ''' <summary>
    ''' Numeric Word colors applied to tags: CIClr for [Center] and [Info], BClr for [bN], QClr for
    ''' [qN] and AClr for [a].
    ''' </summary>
    Public CIClr As Word.WdColor
    Public BClr As Word.WdColor
    Public QClr As Word.WdColor
    Public AClr As Word.WdColor
    ''' <summary>
    ''' Display names matching the four numeric colors. The *ClrStr callbacks return them, and each
    ''' change saves the name and the value together.
    ''' </summary>
    Public CIClrs As String
    Public BClrs As String
    Public QClrs As String
    Public AClrs As String
    ''' <summary>
    ''' When True, TagAll_Click keeps the blank paragraph after an answer group. It is set only by
    ''' aAndQSelectionChanged and is not saved, so it starts as False on every load.
    ''' </summary>
    Public aAndQTogether As Boolean = False
    ''' <summary>
    ''' Holds the inverse of the checkbox and of My.Settings.multiQ. When True, TagAll_Click starts
    ''' a new question after each blank paragraph.
    ''' </summary>
    Public multiQTogether As Boolean = False

#Region "Ribbon XML"

    ''' <summary>
    ''' Setting up the ui
    ''' </summary>
    ''' <param name="ribbonID">ribbon ui id</param>
    ''' <returns>The ui</returns>
    Public Function GetCustomUI(ByVal ribbonID As String) As String _
        Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        ' The resource is looked up by name ignoring case. If no embedded resource matches,
        ' GetResourceText returns Nothing.
        Return GetResourceText("ZenbeMex.Ribbon.xml")
    End Function

    ''' <summary>
    ''' Stores the IRibbonUI handle and loads every saved color and color name. It then invalidates
    ''' the whole ribbon so the controls show the loaded values.
    ''' </summary>
    Public Sub Ribbon_Load(ByVal ribbonUI As IRibbonUI)
        Me.ribbon = ribbonUI
        CIClr = My.Settings.CIClr
        BClr = My.Settings.BClr
        QClr = My.Settings.QClr
        AClr = My.Settings.AClr
        CIClrs = My.Settings.CI
        BClrs = My.Settings.B
        QClrs = My.Settings.Q
        AClrs = My.Settings.A
        ' For example, a saved multiQ of True gives multiQTogether = False. multiQgetPressed
        ' inverts it again, so the checkbox still shows True.
        multiQTogether = Not (My.Settings.multiQ)
        Me.ribbon.Invalidate()
    End Sub
    ''' <summary>
    ''' Reports the checkbox state by undoing the inversion that Ribbon_Load and
    ''' multiQSelectionChanged apply to the field.
    ''' </summary>
    Public Sub multiQgetPressed(control As IRibbonControl, ByRef returnedVal As Object)
        returnedVal = Not (multiQTogether)
    End Sub

    ''' <summary>
    ''' Load the ui xml.
    ''' </summary>
    ''' <param name="resourceName">Resources</param>
    ''' <returns>the ui xml</returns>
    Public Shared Function GetResourceText(ByVal resourceName As String) As String
        ' Scans every manifest resource name of the executing assembly and reads the first one
        ' equal to resourceName under an ordinal, case-insensitive comparison.
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        Dim i As Integer
        For i = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                ' Using disposes the reader, and with it the resource stream, even when the Return
                ' inside exits early.
                Using resourceReader As IO.StreamReader = New IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        ' Reached only when no resource name matched.
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Ribbon callbacks take the control that fired them. These return the current field as text,
    ''' so after an Invalidate the control shows the latest number or color name.
    ''' </summary>
    Public Function numBlck(control As Office.Core.IRibbonControl) As String
        Return numBlock
    End Function
    Public Function numQ(control As Office.Core.IRibbonControl) As String
        Return numQst
    End Function

    Public Function CIClrStr(control As Office.Core.IRibbonControl) As String
        Return CIClrs
    End Function
    ''' <summary>
    ''' Recolors tags already in the active document: [Center] and [Info] with CIClr, [b1] to [b100]
    ''' with BClr, [q1] to [q500] with QClr, and [a] with AClr. Every tag text gets its own fresh
    ''' Find over the whole content, so 603 searches run regardless of the document's size, and tags
    ''' numbered above those limits keep their color.
    ''' </summary>
    Public Sub ClrAll(control As Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application

        ' Execute starts at the beginning of the document and stops at the first match; the Find's
        ' range moves onto that match, so Parent is the tag text that takes the color, and the next
        ' Execute goes on after it until no match is left.
        With app.ActiveDocument.Content.Find
            .Text = "[Center]"
            .Forward = True
            .Execute()
            Do While .Found = True
                .Parent.Font.Color = CIClr
                .Execute()
            Loop
        End With

        With app.ActiveDocument.Content.Find
            .Text = "[Info]"
            .Forward = True
            .Execute()
            Do While .Found = True
                .Parent.Font.Color = CIClr
                .Execute()
            Loop
        End With

        Dim b As Integer
        ' The closing bracket is part of each search text, so searching "[b1]" does not touch
        ' "[b10]". Each number only recolors its own tag.
        For b = 1 To 100
            With app.ActiveDocument.Content.Find
                .Text = "[b" & b & "]"
                .Forward = True
                .Execute()
                Do While .Found = True
                    .Parent.Font.Color = BClr
                    .Execute()
                Loop
            End With
        Next
        Dim q As Integer
        ' Question numbers are tried up to 500 independently of numQst, the same way the block
        ' loop ignores numBlock.
        For q = 1 To 500
            With app.ActiveDocument.Content.Find
                .Text = "[q" & q & "]"
                .Forward = True
                .Execute()
                Do While .Found = True
                    .Parent.Font.Color = QClr
                    .Execute()
                Loop
            End With
        Next

        With app.ActiveDocument.Content.Find
            .Text = "[a]"
            .Forward = True
            .Execute()
            Do While .Found = True
                .Parent.Font.Color = AClr
                .Execute()
            Loop
        End With
    End Sub

    ''' <summary>
    ''' Runs only when the dialog returns OK. The dialog's clr name goes through Color.FromName, and
    ''' RGB packs the channels as R + 256*G + 65536*B, the byte order a WdColor uses; for example, a
    ''' name resolving to 255,0,0 stores 255. Saving both settings lets Ribbon_Load restore the name
    ''' and the color together.
    ''' </summary>
    Public Sub CIColor_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim clrDialog As New ColorDialog()
        If clrDialog.ShowDialog() = DialogResult.OK Then
            CIClrs = clrDialog.clr
            CIClr = RGB(Color.FromName(clrDialog.clr).R, Color.FromName(clrDialog.clr).G, Color.FromName(clrDialog.clr).B)
            My.Settings.CIClr = CIClr
            My.Settings.CI = CIClrs
            My.Settings.Save()
            ribbon.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Restores the default [Center]/[Info] color. The name and the Word constant are assigned as a
    ''' pair so the label matches the color actually applied.
    ''' </summary>
    Public Sub CISetDef(control As Office.Core.IRibbonControl)
        CIClrs = "Light Orange"
        CIClr = Word.WdColor.wdColorLightOrange
        My.Settings.CIClr = CIClr
        My.Settings.CI = CIClrs
        My.Settings.Save()
        ribbon.Invalidate()
    End Sub


    Public Function BClrStr(control As Office.Core.IRibbonControl) As String
        Return BClrs
    End Function
    ''' <summary>
    ''' Same steps as CIColor_Click, applied to BClr and BClrs for block tags.
    ''' </summary>
    Public Sub BColor_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim clrDialog As New ColorDialog()
        If clrDialog.ShowDialog() = DialogResult.OK Then
            BClrs = clrDialog.clr
            BClr = RGB(Color.FromName(clrDialog.clr).R, Color.FromName(clrDialog.clr).G, Color.FromName(clrDialog.clr).B)
            My.Settings.BClr = BClr
            My.Settings.B = BClrs
            My.Settings.Save()
            ribbon.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Restores the default block tag color, keeping the name and the value paired.
    ''' </summary>
    Public Sub BSetDef(control As Office.Core.IRibbonControl)
        BClrs = "Blue"
        BClr = Word.WdColor.wdColorBlue
        My.Settings.BClr = BClr
        My.Settings.B = BClrs
        My.Settings.Save()
        ribbon.Invalidate()
    End Sub


    Public Function QClrStr(control As Office.Core.IRibbonControl) As String
        Return QClrs
    End Function
    ''' <summary>
    ''' Same steps as CIColor_Click, applied to QClr and QClrs for question tags.
    ''' </summary>
    Public Sub QColor_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim clrDialog As New ColorDialog()
        If clrDialog.ShowDialog() = DialogResult.OK Then
            QClrs = clrDialog.clr
            QClr = RGB(Color.FromName(clrDialog.clr).R, Color.FromName(clrDialog.clr).G, Color.FromName(clrDialog.clr).B)
            My.Settings.QClr = QClr
            My.Settings.Q = QClrs
            My.Settings.Save()
            ribbon.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Restores the default question tag color, keeping the name and the value paired.
    ''' </summary>
    Public Sub QSetDef(control As Office.Core.IRibbonControl)
        QClrs = "Red"
        QClr = Word.WdColor.wdColorRed
        My.Settings.QClr = QClr
        My.Settings.Q = QClrs
        My.Settings.Save()
        ribbon.Invalidate()
    End Sub


    Public Function AClrStr(control As Office.Core.IRibbonControl) As String
        Return AClrs
    End Function
    ''' <summary>
    ''' Same steps as CIColor_Click, applied to AClr and AClrs for answer tags.
    ''' </summary>
    Public Sub AColor_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim clrDialog As New ColorDialog()
        If clrDialog.ShowDialog() = DialogResult.OK Then
            AClrs = clrDialog.clr
            AClr = RGB(Color.FromName(clrDialog.clr).R, Color.FromName(clrDialog.clr).G, Color.FromName(clrDialog.clr).B)
            My.Settings.AClr = AClr
            My.Settings.A = AClrs
            My.Settings.Save()
            ribbon.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Restores the default answer tag color, keeping the name and the value paired.
    ''' </summary>
    Public Sub ASetDef(control As Office.Core.IRibbonControl)
        AClrs = "Green"
        AClr = Word.WdColor.wdColorGreen
        My.Settings.AClr = AClr
        My.Settings.A = AClrs
        My.Settings.Save()
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' Only the field changes here, so the option lasts until the add-in is loaded again.
    ''' </summary>
    Public Sub aAndQSelectionChanged(control As Office.Core.IRibbonControl, pressed As Boolean)
        aAndQTogether = pressed
    End Sub
    ''' <summary>
    ''' pressed is saved to settings unchanged, while the field stores its inverse, which is the
    ''' same convention Ribbon_Load and multiQgetPressed rely on.
    ''' </summary>
    Public Sub multiQSelectionChanged(control As Office.Core.IRibbonControl, pressed As Boolean)
        multiQTogether = Not (pressed)
        My.Settings.multiQ = pressed
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Inserts a "[Center]" line after the selection's end and leaves the cursor just after the new
    ''' line, with the font color the selection had when the button was clicked.
    ''' </summary>
    Public Sub btnAddCenter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application
        ' Captured before anything changes so it can be restored once the tag has been inserted.
        Dim selR As Word.WdColor = app.Selection.Font.Color
        ' Collapsing to the selection's end keeps selected text in its own color; the tag still
        ' goes after it.
        app.Selection.SetRange(app.Selection.End, app.Selection.End)
        app.Selection.Font.Color = CIClr

        If IsNothing(app.Selection) = False Then
            ' InsertAfter widens the selection over the inserted text, so the next line collapses
            ' it to the point right after the tag line.
            app.Selection.InsertAfter("[Center]" & vbNewLine)
            app.Selection.SetRange(app.Selection.End, app.Selection.End)
        Else
            app.Paragraphs.Item(app.Paragraphs.Count) _
                .Range.InsertAfter("[Center]" & vbNewLine)
        End If

        ' Text typed after the tag continues in the color captured at the start.
        app.Selection.Font.Color = selR
    End Sub
    ''' <summary>
    ''' Same steps as btnAddCenter_Click with the "[Info]" text.
    ''' </summary>
    Public Sub btnAddInfo_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application
        Dim selR As Word.WdColor = app.Selection.Font.Color
        app.Selection.SetRange(app.Selection.End, app.Selection.End)
        app.Selection.Font.Color = CIClr

        If IsNothing(app.Selection) = False Then
            app.Selection.InsertAfter("[Info]" & vbNewLine)
            app.Selection.SetRange(app.Selection.End, app.Selection.End)
        Else
            app.Paragraphs.Item(app.Paragraphs.Count) _
                .Range.InsertAfter("[Info]" & vbNewLine)
        End If

        app.Selection.Font.Color = selR
    End Sub

    ''' <summary>
    ''' Only refreshes the ribbon, so controls re-read the fields after their text changes.
    ''' </summary>
    Public Sub ShowChange(control As Office.Core.IRibbonControl, text As String)
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' Inserts "[b" &amp; numBlock &amp; "]" in BClr the same way btnAddCenter_Click inserts its
    ''' tag, then advances the block number.
    ''' </summary>
    Public Sub AddBlockTag_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application
        Dim selR As Word.WdColor = app.Selection.Font.Color
        app.Selection.SetRange(app.Selection.End, app.Selection.End)
        app.Selection.Font.Color = BClr

        If IsNothing(app.Selection) = False Then
            app.Selection.InsertAfter("[b" & numBlock & "]" & vbNewLine)
            app.Selection.SetRange(app.Selection.End, app.Selection.End)
        Else
            app.Paragraphs.Item(app.Paragraphs.Count) _
                .Range.InsertAfter("[b" & numBlock & "]" & vbNewLine)
        End If

        app.Selection.Font.Color = selR

        ' For example, "3" has just produced [b3] and now becomes "4". Invalidate shows the new
        ' number in the ribbon.
        numBlock = numBlock + 1
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' A non-numeric entry triggers a message and numBlock keeps its old value, and Invalidate then
    ''' puts that old value back in the box. Any text IsNumeric accepts is stored exactly as typed.
    ''' </summary>
    Public Sub txtB_TextChanged(control As Office.Core.IRibbonControl, text As String)
        If Not IsNumeric(text) Then
            MsgBox("This must be a number!", vbCritical, "Invalid value")
        Else
            numBlock = text
        End If
        ribbon.Invalidate()
    End Sub
    ''' <summary>
    ''' Assigns the Integer 1, which is stored as "1", so the next block tag is [b1].
    ''' </summary>
    Public Sub Button1_Click(control As Office.Core.IRibbonControl)
        numBlock = 1
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' Inserts "[q" &amp; numQst &amp; "]" in QClr like AddBlockTag_Click, then advances the
    ''' question number.
    ''' </summary>
    Public Sub AddQ_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application
        Dim selR As Word.WdColor = app.Selection.Font.Color
        app.Selection.SetRange(app.Selection.End, app.Selection.End)
        app.Selection.Font.Color = QClr

        If IsNothing(app.Selection) = False Then
            app.Selection.InsertAfter("[q" & numQst & "]" & vbNewLine)
            app.Selection.SetRange(app.Selection.End, app.Selection.End)
        Else
            app.Paragraphs.Item(app.Paragraphs.Count) _
                .Range.InsertAfter("[q" & numQst & "]" & vbNewLine)
        End If

        app.Selection.Font.Color = selR

        numQst = numQst + 1
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' Same validation as txtB_TextChanged, applied to the question number.
    ''' </summary>
    Public Sub txtQ_TextChanged(control As Office.Core.IRibbonControl, text As String)
        If Not IsNumeric(text) Then
            MsgBox("This must be a number!", vbCritical, "Invalid value")
        Else
            numQst = text
        End If
        ribbon.Invalidate()
    End Sub
    ''' <summary>
    ''' The next question tag becomes [q1].
    ''' </summary>
    Public Sub btnResetQ_Click(control As Office.Core.IRibbonControl)
        numQst = 1
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' Inserts an "[a]" line. The answer tag has no number, so no counter changes, and AClr is
    ''' applied inside each branch after collapsing the selection.
    ''' </summary>
    Public Sub AddA_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application
        Dim selR As Word.WdColor = app.Selection.Font.Color
        app.Selection.SetRange(app.Selection.End, app.Selection.End)

        If IsNothing(app.Selection) = False Then
            app.Selection.Font.Color = AClr
            app.Selection.InsertAfter("[a]" & vbNewLine)
            app.Selection.SetRange(app.Selection.End, app.Selection.End)
            app.Selection.Font.Color = selR
        Else
            app.Selection.Font.Color = AClr
            app.Paragraphs.Item(app.Paragraphs.Count) _
                .Range.InsertAfter("[a]" & vbNewLine)
            app.Selection.Font.Color = selR
        End If
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' If the selection holds only whitespace, inserts one [a] line the way AddA_Click does.
    ''' Otherwise it walks the selected paragraphs and adds a tag paragraph after each one: [qN] in
    ''' QClr after a question paragraph, [a] in AClr after an answer paragraph.
    ''' </summary>
    Public Sub TagAll_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application
        Dim selR As Word.WdColor = app.Selection.Font.Color

        If IsNothing(app.Selection) = False Then
            ' Spaces, CRs and LFs are removed before the test, so a caret or a selection of blank
            ' lines counts as empty.
            If app.Selection.Text.Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "") = "" Then
                app.Selection.SetRange(app.Selection.End, app.Selection.End)
                app.Selection.Font.Color = AClr
                app.Selection.InsertAfter("[a]" & vbNewLine)
                app.Selection.SetRange(app.Selection.End, app.Selection.End)
                app.Selection.Font.Color = selR
            Else
                Dim paraCount As Integer
                Dim oPara As Word.Paragraph
                Dim oParas As Word.Paragraphs
                Dim i As Integer
                Dim isQ As Boolean
                ' The count is taken before any insert, so the tag paragraphs added in the loop do
                ' not raise it. oPara is stepped over each new tag instead.
                oParas = app.Selection.Paragraphs
                paraCount = oParas.Count
                oPara = oParas(1)
                ' The first selected paragraph is always treated as a question.
                isQ = True
                For i = 1 To paraCount
                    If isQ = True Then
                        ' A paragraph range ends with its paragraph mark, so the inserted text
                        ' starts the next paragraph and its trailing newline makes the tag a
                        ' paragraph of its own. Next(1) moves onto that tag to color it, and the
                        ' Next(1) at the loop end moves to the following original paragraph.
                        oPara.Range.InsertAfter("[q" & numQst & "]" & vbNewLine)
                        ' Each question uses up one number. For example, two question paragraphs
                        ' starting at "5" get [q5] and [q6] and leave numQst at "7".
                        numQst = numQst + 1
                        oPara = oPara.Next(1)
                        oPara.Range.Font.Color = QClr
                        isQ = False
                    ElseIf (i < paraCount - 1) AndAlso (multiQTogether = True) AndAlso (isQ = False) AndAlso (oPara.Next.Range.Text.Trim.Length = 0) Then
                        isQ = True
                        oPara.Range.InsertAfter("[a]" & vbNewLine)
                        oPara = oPara.Next(1)
                        oPara.Range.Font.Color = AClr
                        oPara = oPara.Next(1)
                        ' With aAndQTogether off, the blank separator's text is cleared and oPara
                        ' steps back, so the Next at the loop end lands on the following question
                        ' paragraph.
                        If aAndQTogether = False Then
                            oPara.Range.Text = ""
                            oPara = oPara.Previous
                        End If
                        ' Counts the blank paragraph as handled. For example, Q, A, blank, Q, A
                        ' gives paraCount 5: i=2 takes this branch and jumps to 3, i=4 tags the
                        ' second question, and i=5 falls to the Else branch because 5 < 4 is
                        ' false.
                        i += 1
                    Else
                        oPara.Range.InsertAfter("[a]" & vbNewLine)
                        oPara = oPara.Next(1)
                        oPara.Range.Font.Color = AClr
                    End If
                    oPara = oPara.Next(1)
                Next
            End If
        Else
            app.Selection.Font.Color = AClr
            app.Paragraphs.Item(app.Paragraphs.Count) _
                .Range.InsertAfter("[a]" & vbNewLine)
            app.Selection.Font.Color = selR
        End If
        ribbon.Invalidate()
    End Sub

    ''' <summary>
    ''' Rewrites malformed tags across the whole document with replace-all searches. For every block
    ''' number from numBlock down to 1, sixteen bracket and order variants such as "]b3]", "[b[3" or
    ''' "3]b[" become "[b3]", and question numbers get the same treatment. After that, variants of
    ''' the answer tag become "[a]" and spaces beside "[a]" are removed.
    ''' </summary>
    Public Sub btnFixTags_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim app = Globals.ThisAddIn.Application
        ' Shown while the searches run and replaced at the end by "Done!" or by the error message.
        app.StatusBar = "Working.. Please Wait..."

        ' Any exception ends the repair; its message is shown and replaces the working text.
        Try
            ' Held in Object variables because Find.Execute takes its optional arguments as
            ' Variants. wdReplaceAll changes every match in one call, and wdFindContinue lets each
            ' search wrap so the whole content is covered.
            Dim Rep As Object = Word.WdReplace.wdReplaceAll
            Dim Wrap As Object = Word.WdFindWrap.wdFindContinue

            ' numBlock is the next number to be issued, so this covers every block tag inserted so
            ' far plus that next number. Int() relies on the numeric check in txtB_TextChanged.
            ' It counts down so that a two-digit tag such as "[b[12" is repaired whole before the
            ' patterns for 1 could take its first digit.
            For b = Int(numBlock) To 1 Step -1

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]b" & b & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[b[" & b, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[b]" & b, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]b[" & b, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]b]" & b, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]b" & b & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[b" & b & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[b" & b & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=b & "[" & "b" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=b & "]" & "b" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=b & "[" & "b" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=b & "]" & "b" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[" & b & "b" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[" & b & "b" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]" & b & "b" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]" & b & "b" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[b" & b & "]", Replace:=Rep)
                End With
            Next

            ' The same sixteen search texts as the block loop, with q in place of b, counted down
            ' from numQst for the same reason.
            For q = Int(numQst) To 1 Step -1
                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]q" & q & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[q[" & q, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[q]" & q, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]q[" & q, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]q]" & q, MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]q" & q & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[q" & q & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[q" & q & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=q & "[" & "q" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=q & "]" & "q" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=q & "[" & "q" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:=q & "]" & "q" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[" & q & "q" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="[" & q & "q" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]" & q & "q" & "[", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With

                With app.ActiveDocument.Content.Find
                    .Execute(FindText:="]" & q & "q" & "]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[q" & q & "]", Replace:=Rep)
                End With
            Next


            ' The answer tag has no number, so its variants are searched once instead of once per
            ' number; for example, "a][" or "]a]" becomes "[a]".
            With app.ActiveDocument.Content.Find
                .Execute(FindText:="a[]", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="a][", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="[]a", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="][a", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="[a[", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="]a[", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="]]a", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="[[a", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="a]]", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="a[[", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            With app.ActiveDocument.Content.Find
                .Execute(FindText:="]a]", MatchCase:=False, _
                MatchSoundsLike:=False, MatchAllWordForms:=False, _
                Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep)
            End With

            ' Execute returns True while a replacement was made. Each replace-all pass removes one
            ' space before every "[a]", so "  [a]" needs two passes, and the loop stops after the
            ' pass that finds nothing.
            Do
            Loop Until app.ActiveDocument.Content.Find.Execute(FindText:=" [a]", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep) = False

            ' Same repeat-until-none pass for spaces after "[a]".
            Do
            Loop Until app.ActiveDocument.Content.Find.Execute(FindText:="[a] ", MatchCase:=False, _
                    MatchSoundsLike:=False, MatchAllWordForms:=False, _
                    Wrap:=Wrap, ReplaceWith:="[a]", Replace:=Rep) = False

            ' Reached only if none of the searches threw.
            MsgBox("Done!")
            app.StatusBar = "Done!"
        Catch ex As Exception
            MsgBox(ex.Message)
            app.StatusBar = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Names the Windows Forms color dialog in full. AnyColor and AllowFullOpen let the user open
    ''' the custom-color panel and pick any color.
    ''' </summary>
    Public Sub Button2_Click(control As Office.Core.IRibbonControl)
        Dim clrDialog As New System.Windows.Forms.ColorDialog()
        clrDialog.AnyColor = True
        clrDialog.AllowFullOpen = True
        If clrDialog.ShowDialog() = DialogResult.OK Then
        End If
    End Sub

End Class
