' Builds the right-click menu for a rich-text editor control and, each time it pops up, works out
' which tokens surround the caret so that it can show, hide, relabel and enable entries.
' FindCurrentToken rebuilds the shared parse tree and converts the caret into a position in the
' cleansed text. It then walks from the innermost token up through its parents to fill three
' shared fields: the HTML token, the nearest "bi" param and the nearest "bi" item-like ancestor.
' Hovering an entry selects the matching token in the editor, and clicking raises an event that
' carries only an Info, Docu or Edit kind, so listeners read the shared fields or string
' properties. Outside callers use IdentifyContext to fill the same fields, then read or overwrite
' token text through the string properties; a write clears all three fields.
Option Strict On
Option Explicit On 

Imports System.Collections.Generic
Imports com.sap.bi.et.wad.wadconst
' WAD Components
Imports System.Windows.Forms
Public Class WADTLContextMenu

#Region "Members and properties"
    ''' <summary>
    ''' Declared WithEvents so that ctxtMouseUp receives the editor's MouseUp. It is assigned before
    ''' InitializeComponent and is read by nearly every handler below.
    ''' </summary>
    Private WithEvents mRTFControl As WADRTFISColorEditor
    ''' <summary>
    ''' The menu is attached to the editor only when one is passed. With Nothing, calls such as
    ''' IdentifyContext reach mRTFControl.SelectionStart and throw NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal iRTFControl As WADRTFISColorEditor)
        MyBase.New()
        '
        mRTFControl = iRTFControl
        '
        InitializeComponent()
        ' Must run after InitializeComponent, because it overwrites the literal "Cut", "Copy" and
        ' "Paste" captions set there. In the reverse order those English captions would remain.
        Texts_Load()
        If Not mRTFControl Is Nothing Then mRTFControl.ContextMenu = Me.ctxtMenu1
    End Sub

    ''' <summary>
    ''' Only the three clipboard entries get their captions here. The tag-related captions are set
    ''' on every popup, because they embed the current tag name.
    ''' </summary>
    Private Sub Texts_Load()
        ' Couldn't make make WITHEVENTS and silent contruction work => set loadtimes via code
        Me.ctxMnuCopy.Text = WADR3Text.cCOPY
        Me.ctxMnuCut.Text = WADR3Text.cCUT
        Me.ctxMnuPaste.Text = WADR3Text.cPASTE
    End Sub

#End Region

#Region " InitializeComponent"
    Friend WithEvents ctxtMenu1 As com.sap.bi.et.wad.ui.Forms.ContextMenu
    Friend WithEvents ctxMnuItemInfo As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuItemDocu As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuParamInfo As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuParamDocu As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuItemProp As com.sap.bi.et.wad.ui.Forms.MenuItem
    ''' <summary>
    ''' Both separators use the caption "-", which is the only way the Popup handler recognises a
    ''' separator.
    ''' </summary>
    Friend WithEvents ctxMnuSep As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuSep2 As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuHTMLInfo As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuNewCommand As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuCut As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuCopy As com.sap.bi.et.wad.ui.Forms.MenuItem
    ''' <summary>
    ''' InitializeComponent adds the entries in one order and then assigns Index values. Under the
    ''' standard MenuItem Index setter the final order is Cut, Copy, Paste, separator, item info,
    ''' item docu, item edit, separator, param info, param docu, HTML help, new command. The
    ''' separator cleanup in ctxtMenu1_Popup compares these Index values.
    ''' </summary>
    Friend WithEvents ctxMnuPaste As com.sap.bi.et.wad.ui.Forms.MenuItem
    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ctxtMenu1 = New com.sap.bi.et.wad.ui.Forms.ContextMenu
        Me.ctxMnuItemInfo = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuItemDocu = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuParamInfo = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuParamDocu = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuItemProp = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuCut = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuCopy = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuPaste = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuHTMLInfo = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuNewCommand = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuSep = New com.sap.bi.et.wad.ui.Forms.MenuItem
        Me.ctxMnuSep2 = New com.sap.bi.et.wad.ui.Forms.MenuItem
        '
        'ctxtMenu1
        '
        Me.ctxtMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.ctxMnuCut, _
                Me.ctxMnuCopy, _
                Me.ctxMnuPaste, _
                Me.ctxMnuSep2, _
                Me.ctxMnuParamInfo, _
                Me.ctxMnuParamDocu, _
                Me.ctxMnuSep, _
                Me.ctxMnuItemProp, _
                Me.ctxMnuItemInfo, _
                Me.ctxMnuItemDocu, _
                Me.ctxMnuHTMLInfo, _
                Me.ctxMnuNewCommand})
        '
        'ctxMnuSep2
        '
        Me.ctxMnuSep2.Index = 3
        Me.ctxMnuSep2.Text = "-"
        '
        'ctxMnuCut
        '
        Me.ctxMnuCut.Index = 0
        Me.ctxMnuCut.MergeOrder = 0
        Me.ctxMnuCut.Text = "Cut"
        '
        'ctxMnuCopy
        '
        Me.ctxMnuCopy.Index = 1
        Me.ctxMnuCopy.MergeOrder = 0
        Me.ctxMnuCopy.Text = "Copy"
        '
        'ctxMnuPaste
        '
        Me.ctxMnuPaste.Index = 2
        Me.ctxMnuPaste.MergeOrder = 0
        Me.ctxMnuPaste.Text = "Paste"
        '
        'ctxMnuItemInfo
        '
        Me.ctxMnuItemInfo.Index = 4
        Me.ctxMnuItemInfo.MergeOrder = 0
        Me.ctxMnuItemInfo.Text = "MDItem Help (F1)"
        '
        'ctxMnuItemDocu
        '
        Me.ctxMnuItemDocu.Index = 5
        Me.ctxMnuItemDocu.MergeOrder = 0
        Me.ctxMnuItemDocu.Text = "MDItem Docu"
        '
        'ctxMnuItemProp
        '
        Me.ctxMnuItemProp.Index = 6
        Me.ctxMnuItemProp.MergeOrder = 1
        Me.ctxMnuItemProp.Text = "MDItemProp"
        '
        'ctxMnuSep
        '
        Me.ctxMnuSep.Index = 7
        Me.ctxMnuSep.Text = "-"
        '
        'ctxMnuParamInfo
        '
        Me.ctxMnuParamInfo.Index = 8
        Me.ctxMnuParamInfo.MergeOrder = 2
        Me.ctxMnuParamInfo.Text = "MDParam Help"
        '
        'ctxMnuParamDocu
        '
        Me.ctxMnuParamDocu.Index = 9
        Me.ctxMnuParamDocu.MergeOrder = 2
        Me.ctxMnuParamDocu.Text = "MDParam Docu"
        '
        'ctxMnuHTMLInfo
        '
        Me.ctxMnuHTMLInfo.Index = 10
        Me.ctxMnuHTMLInfo.MergeOrder = 1
        Me.ctxMnuHTMLInfo.Text = "HTML-Help for Tag"
        '
        'ctxMnuNewCommand
        '
        Me.ctxMnuNewCommand.Index = 11
        Me.ctxMnuNewCommand.MergeOrder = 1
        Me.ctxMnuNewCommand.Text = "insert New Command"
        Me.ctxMnuNewCommand.Text = WADR3Text.WADText("033", "New Command ...")
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Shared state filled by FindCurrentToken and cleared by ResetContext. The Select handlers,
    ''' the string properties and event listeners all read it, and each field stays Nothing when no
    ''' such token encloses the caret.
    ''' </summary>
    Public currentMDItem As WADTLSimpleParseToken
    Public currentMDParam As WADTLSimpleParseToken
    Public currentHTML As WADTLSimpleParseToken
#End Region
#Region "Helpers"
    ''' <summary>
    ''' BuildTree rebuilds the parse tree and offset list kept in shared members of
    ''' WADTLSimpleParse. Every later position conversion and token lookup in this class reads that
    ''' result, not a local copy.
    ''' </summary>
    Private Sub ReParse(ByVal itext As String)
        WADTLSimpleParse.BuildTree(itext)
    End Sub

    ''' <summary>
    ''' Used after a text replacement, since the stored tokens no longer match the edited text.
    ''' </summary>
    Private Sub ResetContext()
        Me.currentHTML = Nothing
        Me.currentMDItem = Nothing
        Me.currentMDParam = Nothing
    End Sub
#End Region

#Region " ContextMenu State Management "
    ''' <summary>
    ''' On a right-button release, pending messages are processed before and after repainting the
    ''' editor, the same sequence the Popup handler runs before it reads the caret.
    ''' </summary>
    Private Sub ctxtMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles mRTFControl.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Application.DoEvents()
            mRTFControl.Refresh()
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' The order matters. Separators are made visible first so that cleanup starts fresh each time.
    ''' Tokens are found before any entry depends on them, and separator removal comes last because
    ''' it depends on the visibility of every other entry.
    ''' </summary>
    Private Sub ctxtMenu1_Popup(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxtMenu1.Popup
        ' dynamically enable HTML menu items according to cursor state

        ' general init - prepare delete of empty options
        ctxMnuSep.Visible = True
        ctxMnuSep2.Visible = True
        Application.DoEvents()
        mRTFControl.Refresh()
        Application.DoEvents()
        ' init state manager: find (tag for) current token
        Me.FindCurrentTokens()

        ' MD tag mgmt 1: adopt "interpreted" menu items
        ctxMnuItemProp.Visible = Me.currentMDItem IsNot Nothing
        ' Info and Docu for the item stay hidden even when an item is found; only their captions
        ' are refreshed. Of the item entries, only Edit follows currentMDItem.
        ctxMnuItemInfo.Visible = False
        ctxMnuItemDocu.Visible = False
        If Not Me.currentMDItem Is Nothing Then
            ctxMnuItemInfo.Text = WADR3Text.WADText("310", "Info for &1", Me.currentMDItem.DetailedTagName)
            ctxMnuItemDocu.Text = WADR3Text.WADText("311", "Documentation for  &1", Me.currentMDItem.DetailedTagName)
            ctxMnuItemProp.Text = WADR3Text.WADText("314", "Edit &1", Me.currentMDItem.DetailedTagName)
            ' New Command is shown only when there is an item ancestor and the nearest param is
            ' named INSTRUCTION, compared case-insensitively; for example, "Instruction" makes it
            ' visible.
            If currentMDParam IsNot Nothing Then
                If currentMDParam.DetailedTagName.ToUpper = "INSTRUCTION" Then ctxMnuNewCommand.Visible = True Else ctxMnuNewCommand.Visible = False
            Else
                ctxMnuNewCommand.Visible = False
            End If
        Else
            ctxMnuNewCommand.Visible = False
        End If

        ' Both param entries are hidden on every popup; the captions are still updated, so they
        ' are correct if visibility is changed later.
        ctxMnuParamDocu.Visible = False
        ctxMnuParamInfo.Visible = False
        If Not Me.currentMDParam Is Nothing Then
            ctxMnuParamInfo.Text = WADR3Text.WADText("312", "Info for parameter &1", Me.currentMDParam.DetailedTagName)
            ctxMnuParamDocu.Text = WADR3Text.WADText("313", "Documentation for parameter &1", Me.currentMDParam.DetailedTagName)
        End If

        ' MD tag mgmt 2: don't display irrelevant html junk as "html"
        ctxMnuHTMLInfo.Visible = Me.currentHTML IsNot Nothing
        If Not Me.currentHTML Is Nothing Then
            ' The parse root is named "!ROOT" (compared case-insensitively), and a caret that
            ' resolves to it gets no HTML help entry.
            If Me.currentHTML.TagName.ToUpper <> "!ROOT" Then
                ctxMnuHTMLInfo.Text = WADR3Text.WADText("306", "Help for html-Tag &1 ", Me.currentHTML.TagName)
                ' preparation for "new Command/Parameter"
                If Me.currentHTML.TagName.ToUpper = "A" Then ctxMnuNewCommand.Visible = False Else ctxMnuNewCommand.Visible = False
            Else
                ctxMnuHTMLInfo.Visible = False
            End If
        End If

        ' override enabling of paste in case of differnent clipboard content
        Dim iData As IDataObject = Clipboard.GetDataObject()
        ' The second argument lets data that can be converted to text count as well. An empty
        ' clipboard (Nothing) disables Paste.
        Me.ctxMnuPaste.Enabled = iData IsNot Nothing AndAlso iData.GetDataPresent(DataFormats.Text, True)
        ' Cut and Copy need a non-empty selection. The Select methods below refresh this after
        ' they change the selection.
        Me.ctxMnuCut.Enabled = (mRTFControl.SelectionLength > 0)
        Me.ctxMnuCopy.Enabled = (mRTFControl.SelectionLength > 0)

        ' Remove useless separator bars
        Dim iMenuItem As MenuItem
        Dim jMenuItem As MenuItem
        ' For each separator, the first visible entry with a higher Index decides its fate:
        ' another separator hides it, any other entry keeps it, and none at all hides it as
        ' trailing. Example with no tag context: item entries 4–6 are hidden, so the separator at
        ' 3 sees the separator at 7 first and is hidden. The separator at 7 is kept only if HTML
        ' help (10) or New Command (11) is visible.
        For Each iMenuItem In ctxtMenu1.MenuItems
            If iMenuItem.Text = "-" Then
                Dim iFound As Boolean = False
                For Each jMenuItem In ctxtMenu1.MenuItems
                    If jMenuItem.Index > iMenuItem.Index Then
                        If jMenuItem.Visible Then
                            iFound = True
                            If jMenuItem.Text = "-" Then
                                ' remove duplicate separatr
                                iMenuItem.Visible = False
                                Exit For
                            Else
                                'separator with visible items afterwards
                                Exit For
                            End If
                        End If
                    End If
                Next
                If (Not iFound) Then
                    ' trailing separator 
                    iMenuItem.Visible = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' SelectionStart is an offset into the editor's raw text; FindCurrentToken converts it.
    ''' </summary>
    Private Sub FindCurrentTokens()
        ' retrieve entries for all three possible cases: MDItem, MDParam and HTML
        Dim iPos As Integer = mRTFControl.SelectionStart
        Me.FindCurrentToken(iPos, mRTFControl.Text)
    End Sub

    ''' <summary>
    ''' Trace example: with the caret in a plain HTML cell inside a bi param inside a bi item,
    ''' currentHTML becomes the cell, currentMDParam the param, and currentMDItem the item. When the
    ''' innermost token is itself a "bi" tag, currentHTML stays Nothing.
    ''' </summary>
    Private Sub FindCurrentToken(ByVal iPos As Integer, ByVal iText As String)
        ' set state to current token
        ' itext has to be CleansedString, pos is plain SelectionStart of Textbox
        ' First step: reparse (which should rebuild offset structure)

        ReParse(iText)

        ' prepare result
        Me.currentMDItem = Nothing
        Me.currentMDParam = Nothing
        Me.currentHTML = Nothing

        ' convert pos to cleansed
        iPos = WADTLSimpleParse.OffsetList.OrgPosToCleansedPos(iPos)
        ' proceed
        Dim iToken As WADTLSimpleParseToken
        ' The lookup uses the cleansed position against the tree that ReParse has just built, so
        ' both must come from the same text.
        iToken = WADTagLocator.LocateTagToken(iPos, WADTLSimpleParse.ParseTreeRoot)
        ' find html-Token as base for everything
        If iToken IsNot Nothing AndAlso iToken.Prefix <> "bi" Then
            Me.currentHTML = iToken
        End If
        ' Climbs to the first "bi" ancestor. If there is none, the method returns with only
        ' currentHTML possibly set.
        While Not iToken Is Nothing AndAlso iToken.Prefix <> "bi"
            iToken = iToken.Parent
        End While

        If iToken Is Nothing Then
            Return
        End If
        ' find smallest MD-Ancestors
        While Me.currentMDItem Is Nothing AndAlso Not iToken Is Nothing
            If iToken.Prefix = "bi" Then
                ' search upwards from html token
                If Me.currentMDParam Is Nothing Then
                    ' Params are matched on TagName or alternativeTagName, while item-like tags
                    ' are matched on TagName only. Both comparisons are case-sensitive, unlike the
                    ' INSTRUCTION check in the popup.
                    If iToken.TagName = "param" OrElse iToken.alternativeTagName = "param" Then
                        Me.currentMDParam = iToken
                    End If
                End If
                If Me.currentMDItem Is Nothing Then
                    If iToken.TagName = "data_provider" OrElse iToken.TagName = "item" OrElse iToken.TagName = "command" Then
                        Me.currentMDItem = iToken
                    End If
                End If
            End If
            iToken = iToken.Parent
        End While
    End Sub

    ''' <summary>
    ''' The token's cleansed Startpos and Endpos are converted back to editor offsets, and the
    ''' length is their difference. For example, if Startpos maps to 14 and Endpos to 40, the result
    ''' is SelectionStart 14 and length 26.
    ''' </summary>
    Private Sub SelectCurrentMDItem()
        If Not Me.currentMDItem Is Nothing Then
            Me.mRTFControl.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentMDItem.Startpos)
            Me.mRTFControl.SelectionLength = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentMDItem.Endpos) - WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentMDItem.Startpos)
            Me.ctxMnuCut.Enabled = (mRTFControl.SelectionLength > 0)
            Me.ctxMnuCopy.Enabled = (mRTFControl.SelectionLength > 0)
        End If
    End Sub

    ''' <summary>
    ''' Same conversion as SelectCurrentMDItem, applied to the HTML token.
    ''' </summary>
    Private Sub SelectCurrentHTML()
        If Not Me.currentHTML Is Nothing Then
            Me.mRTFControl.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentHTML.Startpos)
            Me.mRTFControl.SelectionLength = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentHTML.Endpos) - WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentHTML.Startpos)
            Me.ctxMnuCut.Enabled = (mRTFControl.SelectionLength > 0)
            Me.ctxMnuCopy.Enabled = (mRTFControl.SelectionLength > 0)
        End If
    End Sub
    ''' <summary>
    ''' Same conversion, applied to the param token; ctxMnuNewCommand_Select also uses it.
    ''' </summary>
    Private Sub SelectCurrentMDParam()
        If Not Me.currentMDParam Is Nothing Then
            Me.mRTFControl.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentMDParam.Startpos)
            Me.mRTFControl.SelectionLength = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentMDParam.Endpos) - WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(Me.currentMDParam.Startpos)
            Me.ctxMnuCut.Enabled = (mRTFControl.SelectionLength > 0)
            Me.ctxMnuCopy.Enabled = (mRTFControl.SelectionLength > 0)
        End If
    End Sub

#End Region

#Region " EventHandlers Property Data Provider"

    ''' <summary>
    ''' Select fires when an entry is highlighted, so hovering marks the target token in the editor
    ''' before any click. The Click handlers only raise events.
    ''' </summary>
    Private Sub ctxMnuParamInfo_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuParamInfo.Select
        If Me.ctxMnuParamInfo.Enabled Then
            SelectCurrentMDParam()
        End If

    End Sub

    Private Sub ctxMnuParamDocu_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuParamDocu.Select
        If Me.ctxMnuParamInfo.Enabled Then
            SelectCurrentMDParam()
        End If

    End Sub

    Private Sub ctxMnuItemInfo_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuItemInfo.Select
        If Me.ctxMnuItemDocu.Enabled Then
            SelectCurrentMDItem()
        End If

    End Sub
    Private Sub ctxMnuItemProp_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuItemProp.Select
        If Me.ctxMnuItemDocu.Enabled Then
            SelectCurrentMDItem()
        End If

    End Sub
    Private Sub ctxMnuItemDocu_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuItemDocu.Select
        If Me.ctxMnuItemDocu.Enabled Then
            SelectCurrentMDItem()
        End If

    End Sub
    ''' <summary>
    ''' The event carries only the kind; listeners take the token from the sender's shared fields,
    ''' which this popup has just set.
    ''' </summary>
    Private Sub ctxMnuItemInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuItemInfo.Click
        ' throw event
        RaiseEvent ItemRequested(Me, New WADTLContextMenuClickedEventArgs(WADTLContextMenuClickedEventArgs.EnumEventType.Info))
    End Sub
    Private Sub ctxMnuItemProp_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuItemProp.Click
        ' throw event
        RaiseEvent ItemRequested(Me, New WADTLContextMenuClickedEventArgs(WADTLContextMenuClickedEventArgs.EnumEventType.Edit))
    End Sub
    Private Sub ctxMnuItemDocu_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuItemDocu.Click
        ' throw event
        RaiseEvent ItemRequested(Me, New WADTLContextMenuClickedEventArgs(WADTLContextMenuClickedEventArgs.EnumEventType.Docu))
    End Sub
    Private Sub ctxMnuHTMLInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuHTMLInfo.Click
        ' throw event
        RaiseEvent HTMLRequested(Me, New WADTLContextMenuClickedEventArgs(WADTLContextMenuClickedEventArgs.EnumEventType.Info))
    End Sub
    Private Sub ctxMnuParamDocu_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuParamDocu.Click
        ' throw event
        RaiseEvent ParamRequested(Me, New WADTLContextMenuClickedEventArgs(WADTLContextMenuClickedEventArgs.EnumEventType.Docu))
    End Sub
    Private Sub ctxMnuParamInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuParamInfo.Click
        ' throw event
        RaiseEvent ParamRequested(Me, New WADTLContextMenuClickedEventArgs(WADTLContextMenuClickedEventArgs.EnumEventType.Info))
    End Sub
    Private Sub ctxMnuNewCommand_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuNewCommand.Select
        If Me.ctxMnuNewCommand.Enabled Then
            SelectCurrentMDParam()
        End If
    End Sub
    ''' <summary>
    ''' Listeners recognise this request by the event itself, since the kind passed is Docu.
    ''' </summary>
    Private Sub ctxMnuNewCommand_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuNewCommand.Click
        ' throw event
        RaiseEvent NewCommandRequested(Me, New WADTLContextMenuClickedEventArgs(WADTLContextMenuClickedEventArgs.EnumEventType.Docu))
    End Sub


#End Region

#Region " EventHandlers Cut - Copy - Paste - toBi - FromBi"

    ''' <summary>
    ''' Enablement is re-evaluated on hover, because the selection may have changed since the popup
    ''' opened.
    ''' </summary>
    Private Sub ctxMnuCopy_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuCopy.Select
        Me.ctxMnuCopy.Enabled = (mRTFControl.SelectionLength > 0)
    End Sub
    Private Sub ctxMnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuCopy.Click
        mRTFControl.Copy()
    End Sub

    Private Sub ctxMnuCut_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuCut.Select
        Me.ctxMnuCut.Enabled = (mRTFControl.SelectionLength > 0)
    End Sub
    Private Sub ctxMnuCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuCut.Click
        mRTFControl.Cut()
    End Sub

    ''' <summary>
    ''' Repeats the popup's clipboard check, because the clipboard can change while the menu is
    ''' open.
    ''' </summary>
    Private Sub ctxMnuPaste_Select(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuPaste.Select
        Dim iData As IDataObject = Clipboard.GetDataObject()
        Me.ctxMnuPaste.Enabled = iData IsNot Nothing AndAlso iData.GetDataPresent(DataFormats.Text, True)
    End Sub
    Private Sub ctxMnuPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ctxMnuPaste.Click

        ' Runs before Paste, so the editor pastes the clipboard content as that call leaves it.
        com.sap.bi.et.wad.RTFIntellisense.WADRTFISEditor.RectifyClipboardXMP()
        mRTFControl.Paste()
    End Sub

#End Region

#Region "external interface - Open Context"

    ''' <summary>
    ''' Re-reads the caret on each call and refreshes all three fields, not just the requested one.
    ''' On False the selection is left unchanged, but the other fields still hold whatever was
    ''' found.
    ''' </summary>
    Public Function IdentifyContext(ByVal iSelectItem As Boolean, ByVal iType As EnumContextType) As Boolean
        ' This function is expected to be used very soon after origin caret setting
        ' dependent on inputype initialise state variables and set selection representing the detected tag VS
        '    that corresponds with the input specification
        ' return FALSE if retrieval impossible, 
        ' return TRUE and if iSelectItem selection with requested tag
        ' Method latest version 02/04/2008 


        ' init state manager: find (tag for) current token
        Me.FindCurrentTokens()

        Select Case iType
            Case EnumContextType.HTML
                If currentHTML IsNot Nothing Then
                    Me.SelectCurrentHTML()
                    Return True
                End If
            Case EnumContextType.MDItem
                If currentMDItem IsNot Nothing Then
                    Me.SelectCurrentMDItem()
                    Return True
                End If
            Case EnumContextType.Param
                If currentMDParam IsNot Nothing Then
                    Me.SelectCurrentMDParam()
                    Return True
                End If
        End Select
        Return False
    End Function

#End Region

#Region "External access backbone: buildup and text management"

    ''' <summary>
    ''' The getter returns String.Empty when there is no token. The setter clears all three fields,
    ''' so after one write every string property returns empty until the context is identified
    ''' again.
    ''' </summary>
    Public Property currentMDItemString() As String
        Get
            Return Me.GetCurrentString(currentMDItem)
        End Get
        Set(ByVal Value As String)
            Me.ReplaceCurrentString(Me.currentMDItem, Value)
        End Set
    End Property

    Public Property currentMDParamString() As String
        Get
            Return Me.GetCurrentString(currentMDParam)
        End Get
        Set(ByVal Value As String)
            Me.ReplaceCurrentString(Me.currentMDParam, Value)
        End Set
    End Property

    Public Property currentHTMLString() As String
        Get
            Return Me.GetCurrentString(currentHTML)
        End Get
        Set(ByVal Value As String)
            Me.ReplaceCurrentString(Me.currentHTML, Value)
        End Set
    End Property

    ''' <summary>
    ''' The offset list must still match the editor text. If the text changed since the last parse,
    ''' the converted range can fall outside it, and Substring throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function GetCurrentString(ByVal iTL As WADTLSimpleParseToken) As String
        If iTL Is Nothing Then Return String.Empty
        Return Me.mRTFControl.Text.Substring(WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(iTL.Startpos), _
                    WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(iTL.Endpos) - _
                                                WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(iTL.Startpos))
    End Function


    ''' <summary>
    ''' Replaces the text that GetCurrentString reads for the token with iReplacement. A Nothing
    ''' token changes no text. The context is cleared either way.
    ''' </summary>
    Private Sub ReplaceCurrentString(ByVal iTL As WADTLSimpleParseToken, ByVal iReplacement As String)
        If iTL IsNot Nothing Then
            ' The span comes from TrueStartPos and TrueEndPos, used directly as editor offsets
            ' without going through the offset list.
            Me.mRTFControl.Select(iTL.TrueStartPos, iTL.TrueEndPos - iTL.TrueStartPos)
            Me.mRTFControl.SelectedText = iReplacement
        End If
        ' Runs even when the token is Nothing, so a write always leaves the context empty.
        Me.ResetContext()
    End Sub

#End Region

#Region "Events"

    Public Event ItemRequested(ByVal sender As Object, ByVal e As WADTLContextMenuClickedEventArgs)
    Public Event HTMLRequested(ByVal sender As Object, ByVal e As WADTLContextMenuClickedEventArgs)
    Public Event ParamRequested(ByVal sender As Object, ByVal e As WADTLContextMenuClickedEventArgs)
    Public Event NewCommandRequested(ByVal sender As Object, ByVal e As WADTLContextMenuClickedEventArgs)

    ''' <summary>
    ''' Selects which shared field IdentifyContext checks and selects.
    ''' </summary>
    Public Enum EnumContextType
        HTML
        MDItem
        Param
    End Enum
    ''' <summary>
    ''' Info starts at 1, so a default-initialised EventType (0) matches no member.
    ''' </summary>
    Public Class WADTLContextMenuClickedEventArgs
        Public Sub New(ByVal iEventType As EnumEventType)
            MyBase.New()
            Me.EventType = iEventType
        End Sub
        Public EventType As EnumEventType
        Public Enum EnumEventType
            Info = 1
            Docu
            Edit
        End Enum
    End Class
#End Region

#Region "Reverse Control - Testing"
    ''' <summary>
    ''' Exceptions from FindCurrentToken are written to the stream rather than rethrown, and the
    ''' three fields are still dumped afterwards. Each field is written as tag/alternative tag, its
    ''' text, and TrueEndPos then TrueStartPos, or "nothing". The bracketed text comes from the
    ''' editor's own text, not from iText.
    ''' </summary>
    Friend Sub TestReverseParsing(ByVal iPos As Integer, _
                                            ByVal iText As String, _
                                            ByVal iStreamWriter As System.IO.StreamWriter)
        Try
            Me.FindCurrentToken(iPos, iText)
        Catch ex As Exception
            iStreamWriter.WriteLine("Exception! " & ex.Message & "-" & ex.StackTrace)
        End Try
        ' Then Check results
        iStreamWriter.WriteLine(vbCrLf & "currentHTML: ")
        If Me.currentHTML Is Nothing Then
            iStreamWriter.Write("nothing")
        Else
            iStreamWriter.WriteLine(currentHTML.TagName & "/" & currentHTML.alternativeTagName & "[" & Me.currentHTMLString & "]" & "[" & currentHTML.TrueEndPos & "," & currentHTML.TrueStartPos & "]")
        End If
        iStreamWriter.WriteLine(vbCrLf & "currentMDItem: ")
        If Me.currentMDItem Is Nothing Then
            iStreamWriter.Write("nothing")
        Else
            iStreamWriter.WriteLine(currentMDItem.TagName & "/" & currentMDItem.alternativeTagName & "[" & Me.currentMDItemString & "]" & "[" & currentMDItem.TrueEndPos & "," & currentMDItem.TrueStartPos & "]")
        End If
        iStreamWriter.WriteLine(vbCrLf & "currentMDParam: ")
        If Me.currentMDParam Is Nothing Then
            iStreamWriter.Write("nothing")
        Else
            iStreamWriter.WriteLine(currentMDParam.TagName & "/" & currentMDParam.alternativeTagName & "[" & Me.currentMDParamString & "]" & "[" & currentMDParam.TrueEndPos & "," & currentMDParam.TrueStartPos & "]")
        End If
    End Sub
#End Region

End Class
