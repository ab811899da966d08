' Adds a Word ribbon tab that inserts bracketed tags ([Center], [Info], [bN], [qN], [a]) into the
' document and later repairs tags that were typed wrongly. The block and question buttons share
' two counters with their edit boxes and reset buttons. Each insert writes the current number,
' then increments it and shows it in the box. Typing in a box copies a numeric value back into the
' counter. Fix Tags uses each counter as the highest number it repairs, so the counters must still
' cover the numbers in the document when it runs.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Public Class ZenbeMex
    Inherits Microsoft.Office.Tools.Ribbon.OfficeRibbon

    ''' <summary>
    ''' Each counter holds the next number to be written, not the last one used. Both start at 1,
    ''' matching the "1" that InitializeComponent puts in txtB and txtQ.
    ''' </summary>
    Dim numBlock As Integer = 1, numQst As Integer = 1

    ''' <summary>
    ''' Container-aware constructor. It builds the controls through the parameterless constructor,
    ''' then registers with the container so that disposing the container also disposes this ribbon.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    ''' <summary>
    ''' Parameterless constructor. It creates, groups and labels every ribbon control before any
    ''' click handler can run.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

    End Sub

    'Ribbon overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base ribbon is disposed even if disposing the component list
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Tab1 = New Microsoft.Office.Tools.Ribbon.RibbonTab
        Me.NORDETIA = New Microsoft.Office.Tools.Ribbon.RibbonTab
        Me.NORDETIAGroup = New Microsoft.Office.Tools.Ribbon.RibbonGroup
        Me.Box1 = New Microsoft.Office.Tools.Ribbon.RibbonBox
        Me.Label1 = New Microsoft.Office.Tools.Ribbon.RibbonLabel
        Me.ButtonGroup2 = New Microsoft.Office.Tools.Ribbon.RibbonButtonGroup
        Me.btnAddCenter = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.btnAddInfo = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.AddBlockTag = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.AddQ = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.AddA = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.Box3 = New Microsoft.Office.Tools.Ribbon.RibbonBox
        Me.txtB = New Microsoft.Office.Tools.Ribbon.RibbonEditBox
        Me.Button1 = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.Box2 = New Microsoft.Office.Tools.Ribbon.RibbonBox
        Me.txtQ = New Microsoft.Office.Tools.Ribbon.RibbonEditBox
        Me.btnResetQ = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.btnFixTags = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.Group1 = New Microsoft.Office.Tools.Ribbon.RibbonGroup
        Me.Label2 = New Microsoft.Office.Tools.Ribbon.RibbonLabel
        Me.Box4 = New Microsoft.Office.Tools.Ribbon.RibbonBox
        Me.lblCenterInfoClr = New Microsoft.Office.Tools.Ribbon.RibbonLabel
        Me.Button2 = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.Box5 = New Microsoft.Office.Tools.Ribbon.RibbonBox
        Me.Label4 = New Microsoft.Office.Tools.Ribbon.RibbonLabel
        Me.Button3 = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.Separator1 = New Microsoft.Office.Tools.Ribbon.RibbonSeparator
        Me.Box6 = New Microsoft.Office.Tools.Ribbon.RibbonBox
        Me.Label5 = New Microsoft.Office.Tools.Ribbon.RibbonLabel
        Me.Button4 = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.Box7 = New Microsoft.Office.Tools.Ribbon.RibbonBox
        Me.Label6 = New Microsoft.Office.Tools.Ribbon.RibbonLabel
        Me.Button5 = New Microsoft.Office.Tools.Ribbon.RibbonButton
        Me.CheckBox1 = New Microsoft.Office.Tools.Ribbon.RibbonCheckBox
        Me.Tab1.SuspendLayout()
        Me.NORDETIA.SuspendLayout()
        Me.NORDETIAGroup.SuspendLayout()
        Me.Box1.SuspendLayout()
        Me.ButtonGroup2.SuspendLayout()
        Me.Box3.SuspendLayout()
        Me.Box2.SuspendLayout()
        Me.Group1.SuspendLayout()
        Me.Box4.SuspendLayout()
        Me.Box5.SuspendLayout()
        Me.Box6.SuspendLayout()
        Me.Box7.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.Tab1.Label = "TabAddIns"
        Me.Tab1.Name = "Tab1"
        '
        'NORDETIA
        '
        Me.NORDETIA.Groups.Add(Me.NORDETIAGroup)
        Me.NORDETIA.Groups.Add(Me.Group1)
        Me.NORDETIA.Label = "The TestPerfector"
        Me.NORDETIA.Name = "NORDETIA"
        '
        'NORDETIAGroup
        '
        Me.NORDETIAGroup.Items.Add(Me.Box1)
        Me.NORDETIAGroup.Items.Add(Me.Box3)
        Me.NORDETIAGroup.Items.Add(Me.Box2)
        Me.NORDETIAGroup.Items.Add(Me.btnFixTags)
        Me.NORDETIAGroup.Items.Add(Me.CheckBox1)
        Me.NORDETIAGroup.Label = "Insert Tags"
        Me.NORDETIAGroup.Name = "NORDETIAGroup"
        '
        'Box1
        '
        Me.Box1.Items.Add(Me.Label1)
        Me.Box1.Items.Add(Me.ButtonGroup2)
        Me.Box1.Name = "Box1"
        '
        'Label1
        '
        Me.Label1.Label = "Add tag:"
        Me.Label1.Name = "Label1"
        '
        'ButtonGroup2
        '
        Me.ButtonGroup2.Items.Add(Me.btnAddCenter)
        Me.ButtonGroup2.Items.Add(Me.btnAddInfo)
        Me.ButtonGroup2.Items.Add(Me.AddBlockTag)
        Me.ButtonGroup2.Items.Add(Me.AddQ)
        Me.ButtonGroup2.Items.Add(Me.AddA)
        Me.ButtonGroup2.Name = "ButtonGroup2"
        '
        'btnAddCenter
        '
        Me.btnAddCenter.Label = "[Center]"
        Me.btnAddCenter.Name = "btnAddCenter"
        '
        'btnAddInfo
        '
        Me.btnAddInfo.Label = "[Info]"
        Me.btnAddInfo.Name = "btnAddInfo"
        '
        'AddBlockTag
        '
        Me.AddBlockTag.Label = "[b]"
        Me.AddBlockTag.Name = "AddBlockTag"
        '
        'AddQ
        '
        Me.AddQ.Label = "[q]"
        Me.AddQ.Name = "AddQ"
        '
        'AddA
        '
        Me.AddA.Label = "[a]"
        Me.AddA.Name = "AddA"
        '
        'Box3
        '
        Me.Box3.Items.Add(Me.txtB)
        Me.Box3.Items.Add(Me.Button1)
        Me.Box3.Name = "Box3"
        '
        'txtB
        '
        Me.txtB.Label = "Block Num.:"
        Me.txtB.Name = "txtB"
        Me.txtB.Text = "1"
        '
        'Button1
        '
        Me.Button1.Label = "Reset"
        Me.Button1.Name = "Button1"
        '
        'Box2
        '
        Me.Box2.Items.Add(Me.txtQ)
        Me.Box2.Items.Add(Me.btnResetQ)
        Me.Box2.Name = "Box2"
        '
        'txtQ
        '
        Me.txtQ.Label = "Question Num.:"
        Me.txtQ.Name = "txtQ"
        Me.txtQ.Text = "1"
        '
        'btnResetQ
        '
        Me.btnResetQ.Label = "Reset"
        Me.btnResetQ.Name = "btnResetQ"
        '
        'btnFixTags
        '
        Me.btnFixTags.Label = "Fix Tags"
        Me.btnFixTags.Name = "btnFixTags"
        '
        'Group1
        '
        Me.Group1.Items.Add(Me.Label2)
        Me.Group1.Items.Add(Me.Box4)
        Me.Group1.Items.Add(Me.Box5)
        Me.Group1.Items.Add(Me.Separator1)
        Me.Group1.Items.Add(Me.Box6)
        Me.Group1.Items.Add(Me.Box7)
        Me.Group1.Label = "Tag Formatting"
        Me.Group1.Name = "Group1"
        '
        'Label2
        '
        Me.Label2.Label = "Tag Colors:"
        Me.Label2.Name = "Label2"
        '
        'Box4
        '
        Me.Box4.Items.Add(Me.lblCenterInfoClr)
        Me.Box4.Items.Add(Me.Button2)
        Me.Box4.Name = "Box4"
        '
        'lblCenterInfoClr
        '
        Me.lblCenterInfoClr.Label = "[Center], [Info]: "
        Me.lblCenterInfoClr.Name = "lblCenterInfoClr"
        '
        'Button2
        '
        Me.Button2.Label = "Choose"
        Me.Button2.Name = "Button2"
        '
        'Box5
        '
        Me.Box5.Items.Add(Me.Label4)
        Me.Box5.Items.Add(Me.Button3)
        Me.Box5.Name = "Box5"
        '
        'Label4
        '
        Me.Label4.Label = "[b]: "
        Me.Label4.Name = "Label4"
        '
        'Button3
        '
        Me.Button3.Label = "Choose"
        Me.Button3.Name = "Button3"
        '
        'Separator1
        '
        Me.Separator1.Name = "Separator1"
        '
        'Box6
        '
        Me.Box6.Items.Add(Me.Label5)
        Me.Box6.Items.Add(Me.Button4)
        Me.Box6.Name = "Box6"
        '
        'Label5
        '
        Me.Label5.Label = "[q]: "
        Me.Label5.Name = "Label5"
        '
        'Button4
        '
        Me.Button4.Label = "Choose"
        Me.Button4.Name = "Button4"
        '
        'Box7
        '
        Me.Box7.Items.Add(Me.Label6)
        Me.Box7.Items.Add(Me.Button5)
        Me.Box7.Name = "Box7"
        '
        'Label6
        '
        Me.Label6.Label = "[a]: "
        Me.Label6.Name = "Label6"
        '
        'Button5
        '
        Me.Button5.Label = "Choose"
        Me.Button5.Name = "Button5"
        '
        'CheckBox1
        '
        Me.CheckBox1.Label = "CheckBox1"
        Me.CheckBox1.Name = "CheckBox1"
        '
        'ZenbeMex
        '
        Me.Name = "ZenbeMex"
        Me.RibbonType = "Microsoft.Word.Document"
        Me.Tabs.Add(Me.Tab1)
        Me.Tabs.Add(Me.NORDETIA)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.NORDETIA.ResumeLayout(False)
        Me.NORDETIA.PerformLayout()
        Me.NORDETIAGroup.ResumeLayout(False)
        Me.NORDETIAGroup.PerformLayout()
        Me.Box1.ResumeLayout(False)
        Me.Box1.PerformLayout()
        Me.ButtonGroup2.ResumeLayout(False)
        Me.ButtonGroup2.PerformLayout()
        Me.Box3.ResumeLayout(False)
        Me.Box3.PerformLayout()
        Me.Box2.ResumeLayout(False)
        Me.Box2.PerformLayout()
        Me.Group1.ResumeLayout(False)
        Me.Group1.PerformLayout()
        Me.Box4.ResumeLayout(False)
        Me.Box4.PerformLayout()
        Me.Box5.ResumeLayout(False)
        Me.Box5.PerformLayout()
        Me.Box6.ResumeLayout(False)
        Me.Box6.PerformLayout()
        Me.Box7.ResumeLayout(False)
        Me.Box7.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Every control is WithEvents so that the Handles clauses below can bind to it. Tab1 is the
    ''' built-in Office add-ins tab, picked by its Office control id in InitializeComponent.
    ''' </summary>
    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    ''' <summary>
    ''' The custom tab holds both groups: "Insert Tags" and "Tag Formatting".
    ''' </summary>
    Friend WithEvents NORDETIA As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents NORDETIAGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Box1 As Microsoft.Office.Tools.Ribbon.RibbonBox
    Friend WithEvents Label1 As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents ButtonGroup2 As Microsoft.Office.Tools.Ribbon.RibbonButtonGroup
    Friend WithEvents btnAddCenter As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAddInfo As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents AddBlockTag As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents AddQ As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents AddA As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Box3 As Microsoft.Office.Tools.Ribbon.RibbonBox
    ''' <summary>
    ''' Mirrors numBlock. Edits are checked in txtB_TextChanged, and the insert and reset handlers
    ''' write the counter back here.
    ''' </summary>
    Friend WithEvents txtB As Microsoft.Office.Tools.Ribbon.RibbonEditBox
    Friend WithEvents Button1 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Box2 As Microsoft.Office.Tools.Ribbon.RibbonBox
    ''' <summary>
    ''' Mirrors numQst, in the same way txtB mirrors numBlock.
    ''' </summary>
    Friend WithEvents txtQ As Microsoft.Office.Tools.Ribbon.RibbonEditBox
    Friend WithEvents btnResetQ As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnFixTags As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group1 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Label2 As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents Box4 As Microsoft.Office.Tools.Ribbon.RibbonBox
    Friend WithEvents lblCenterInfoClr As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents Button2 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Box5 As Microsoft.Office.Tools.Ribbon.RibbonBox
    Friend WithEvents Label4 As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents Button3 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Separator1 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents Box6 As Microsoft.Office.Tools.Ribbon.RibbonBox
    Friend WithEvents Label5 As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents Button4 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Box7 As Microsoft.Office.Tools.Ribbon.RibbonBox
    Friend WithEvents Label6 As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents Button5 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CheckBox1 As Microsoft.Office.Tools.Ribbon.RibbonCheckBox

    ''' <summary>
    ''' When a selection exists, InsertAfter grows it to cover the new tag. Collapsing it to its end
    ''' then puts the insertion point after the tag and its line break, so repeated clicks stack
    ''' tags in click order.
    ''' </summary>
    Private Sub btnAddCenter_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnAddCenter.Click
        Dim wordApp As Word.Application = Globals.ThisAddIn.Application
        If Not (IsNothing(wordApp.Selection)) Then
            wordApp.Selection.InsertAfter("[Center]" & vbCrLf)
            wordApp.Selection.SetRange(wordApp.Selection.[End], wordApp.Selection.[End])
        Else
            ' With no selection, the tag is appended after the range of the document's last
            ' paragraph.
            With wordApp.Paragraphs.Item(wordApp.Paragraphs.Count).Range
                .InsertAfter("[Center]" & vbCrLf)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Same insert-then-collapse pattern as [Center], with the [Info] tag.
    ''' </summary>
    Private Sub btnAddInfo_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnAddInfo.Click
        Dim wordApp As Word.Application = Globals.ThisAddIn.Application
        If Not (IsNothing(wordApp.Selection)) Then
            wordApp.Selection.InsertAfter("[Info]" & vbCrLf)
            wordApp.Selection.SetRange(wordApp.Selection.[End], wordApp.Selection.[End])
        Else
            With wordApp.Paragraphs.Item(wordApp.Paragraphs.Count).Range
                .InsertAfter("[Info]" & vbCrLf)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes the current block number and then advances it in both branches. For example, with
    ''' numBlock = 3 this inserts "[b3]", numBlock becomes 4 and txtB shows "4".
    ''' </summary>
    Private Sub AddBlockTag_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles AddBlockTag.Click
        Dim wordApp As Word.Application = Globals.ThisAddIn.Application
        If Not (IsNothing(wordApp.Selection)) Then
            wordApp.Selection.InsertAfter("[b" & numBlock & "]" & vbCrLf)
            wordApp.Selection.SetRange(wordApp.Selection.[End], wordApp.Selection.[End])
        Else
            With wordApp.Paragraphs.Item(wordApp.Paragraphs.Count).Range
                .InsertAfter("[b" & numBlock & "]" & vbCrLf)
            End With
        End If
        ' Incrementing after the insert keeps numBlock one above the highest number written. Fix
        ' Tags depends on that to include the last block.
        numBlock += 1
        txtB.Text = numBlock
    End Sub

    ''' <summary>
    ''' Any edit of txtB is checked at once. Text that IsNumeric rejects, including an empty box,
    ''' brings up a message and puts back the last good counter value. Numeric text is converted
    ''' implicitly into numBlock.
    ''' </summary>
    Private Sub txtB_TextChanged(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles txtB.TextChanged
        If Not (IsNumeric(txtB.Text)) Then
            MsgBox("This must be a number!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Invalid value")
            txtB.Text = numBlock
        Else : numBlock = txtB.Text
        End If
    End Sub

    ''' <summary>
    ''' Restarts block numbering, so the next [b] insert writes "[b1]". Fix Tags will then only
    ''' repair block number 1 until the counter grows again.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles Button1.Click
        numBlock = 1
        txtB.Text = numBlock
    End Sub

    ''' <summary>
    ''' Same as the block tag, using numQst. With numQst = 5 this inserts "[q5]" and txtQ then shows
    ''' "6".
    ''' </summary>
    Private Sub AddQ_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles AddQ.Click
        Dim wordApp As Word.Application = Globals.ThisAddIn.Application
        If Not (IsNothing(wordApp.Selection)) Then
            wordApp.Selection.InsertAfter("[q" & numQst & "]" & vbCrLf)
            wordApp.Selection.SetRange(wordApp.Selection.[End], wordApp.Selection.[End])
        Else
            With wordApp.Paragraphs.Item(wordApp.Paragraphs.Count).Range
                .InsertAfter("[q" & numQst & "]" & vbCrLf)
            End With
        End If
        numQst += 1
        txtQ.Text = numQst
    End Sub

    ''' <summary>
    ''' Same check as txtB_TextChanged: a non-numeric or empty entry is refused and the old numQst
    ''' is shown again.
    ''' </summary>
    Private Sub txtQ_TextChanged(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles txtQ.TextChanged
        If Not (IsNumeric(txtQ.Text)) Then
            MsgBox("This must be a number!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Invalid value")
            txtQ.Text = numQst
        Else : numQst = txtQ.Text
        End If
    End Sub

    ''' <summary>
    ''' Restarts question numbering at 1. This also narrows the range that Fix Tags repairs.
    ''' </summary>
    Private Sub btnResetQ_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnResetQ.Click
        numQst = 1
        txtQ.Text = numQst
    End Sub

    ''' <summary>
    ''' Answer tags carry no number, so no counter changes here.
    ''' </summary>
    Private Sub AddA_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles AddA.Click
        Dim wordApp As Word.Application = Globals.ThisAddIn.Application
        If Not (IsNothing(wordApp.Selection)) Then
            wordApp.Selection.InsertAfter("[a]" & vbCrLf)
            wordApp.Selection.SetRange(wordApp.Selection.[End], wordApp.Selection.[End])
        Else
            With wordApp.Paragraphs.Item(wordApp.Paragraphs.Count).Range
                .InsertAfter("[a]" & vbCrLf)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Rewrites misspelled tags across the whole active document with Word's Find.Execute. The
    ''' arguments are: find text, MatchCase False, MatchSoundsLike and MatchAllWordForms False, wrap
    ''' wdFindContinue, the replacement text and wdReplaceAll. Matching therefore ignores case, and
    ''' each call replaces every match in the document.
    ''' </summary>
    Private Sub btnFixTags_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnFixTags.Click
        Dim wordApp As Word.Application = Globals.ThisAddIn.Application
        Dim i As Integer, replaceOptArg As Object, findWrapOptArg As Object
        ' On any exception the Catch shows its message, which also replaces this working text.
        wordApp.StatusBar = "Working.. Please Wait..."
        Try

            ' Both option values are boxed into Object variables because Execute takes its
            ' optional arguments by reference as Object.
            replaceOptArg = Word.WdReplace.wdReplaceAll
            findWrapOptArg = Word.WdFindWrap.wdFindContinue
            ' Counting down repairs a two-digit marker such as "[b[12" whole before the patterns for
            ' 1 could take its first digit.
            For i = numBlock To 1 Step -1
                ' For each number the sixteen patterns cover a swapped bracket, the letter or
                ' number outside the brackets, and the number written before the letter. For i =
                ' 7, "]b7]", "[b]7", "7[b]" and "[7b]" all become "[b7]". After tags [b1] to [b5]
                ' are inserted, numBlock is 6, so the loop checks 6 down to 1. Numbers above the
                ' counter are left as they are.
                wordApp.ActiveDocument.Content.Find.Execute("]b" & i & "]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[b[" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[b]" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]b[" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]b]" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]b" & i & "[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                ' This pattern matches the correct form and replaces it with itself. Because
                ' matching ignores case, it also matches a capitalised spelling of the tag.
                wordApp.ActiveDocument.Content.Find.Execute("[b" & i & "]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[b" & i & "[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "[b[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "]b[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "[b]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "]b]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[" & i & "b]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[" & i & "b[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]" & i & "b[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]" & i & "b]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[b" & i & "]", replaceOptArg)
            Next
            ' Same sixteen repairs for question tags. The loop runs from numQst down to 1, and its
            ' count-down order matches the block loop.
            For i = numQst To 1 Step -1
                wordApp.ActiveDocument.Content.Find.Execute("]q" & i & "]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[q[" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[q]" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]q[" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]q]" & i, False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]q" & i & "[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[q" & i & "]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[q" & i & "[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "[q[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "]q[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "[q]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute(i & "]q]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[" & i & "q]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("[" & i & "q[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]" & i & "q[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
                wordApp.ActiveDocument.Content.Find.Execute("]" & i & "q]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[q" & i & "]", replaceOptArg)
            Next

            ' Answer tags have no number, so a single fixed list of eleven malformed spellings
            ' covers every case. Each spelling is rewritten to "[a]".
            wordApp.ActiveDocument.Content.Find.Execute("a[]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("a][", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("[]a", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("][a", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("[a[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("]a[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("]]a", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("[[a", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("a]]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("a[[", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            wordApp.ActiveDocument.Content.Find.Execute("]a]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg)
            ' Execute returns True while it still replaces something, and each pass removes one
            ' space before each tag. A run of spaces is therefore stripped over several passes.
            ' For "x   [a]" the fourth pass finds nothing, returns False and ends the loop.
            While wordApp.ActiveDocument.Content.Find.Execute(" [a]", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg) = True
            End While
            ' The same repeat-until-False loop strips spaces that follow an answer tag.
            While wordApp.ActiveDocument.Content.Find.Execute("[a] ", False, Type.Missing, Type.Missing, False, False, Type.Missing, findWrapOptArg, Type.Missing, "[a]", replaceOptArg) = True
            End While
            ' Reached only when every pass has finished without an exception.
            MsgBox("Done!")
            wordApp.StatusBar = "Done!"
        Catch ex As Exception
            ' Any failure from Word stops the remaining passes. Replacements already made stay in
            ' the document.
            MsgBox(ex.Message)
            wordApp.StatusBar = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens a color dialog that allows custom colors. On OK, only this button's label changes: it
    ''' shows the chosen Color's Name. The color is not stored anywhere else in this class.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles Button2.Click
        Dim colorDlg As New ColorDialog
        colorDlg.AnyColor = True
        colorDlg.AllowFullOpen = True
        If colorDlg.ShowDialog = DialogResult.OK Then
            Button2.Label = colorDlg.Color.Name
        End If
    End Sub

End Class
