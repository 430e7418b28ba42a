' A test form for the tag locator. It loads a tag list and a text file, and WADTLSimpleParse
' parses that text into a cleansed text, a parse tree and an offset list. Tokens are then found
' either by a tag-location path or by the caret position. Every lookup reads the shared
' WADTLSimpleParse state, so BuildTree (through Reload) must run first. Token positions are
' cleansed-text positions, and OffsetList maps them back into the original text shown in txtOrig.
' The context menu reads the shared currentMDItem and currentMDParam fields, which
' FindCurrentTokens fills when the menu pops up.
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Xml
Imports System.IO
Imports com.sap.bi.et.wad.ui.Forms

Namespace test
Partial Public Class WADTagLocatorTest

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Runs in a fixed order: short names are set up from the tag list, then the file named in
    ''' txtFN is read and parsed, and only then is the context menu attached to txtOrig.
    ''' </summary>
    Private Sub WADTagLocatorTest_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim xmlDocDatafileSchema As New BExXMLDoc
        xmlDocDatafileSchema.LoadFileFN("bitaglist.xml")

        ' Binds the "bi" prefix for InitShortNames before the first Reload; TESTLOCATE does the
        ' same step first.
        Dim xmlnsmgr As New XmlNamespaceManager(xmlDocDatafileSchema.NameTable)
        xmlnsmgr.AddNamespace("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
        wadconst.WADShortNames.InitShortNames(xmlDocDatafileSchema, xmlnsmgr)

        txtOrig.InitDTSIntellisense(Nothing, "IntellisenseDTSISInput.xml")
        Dim ltext As String = com.sap.bi.et.common.BExFileServices.FileToStringFN(txtFN.Text)
        Reload(ltext)
        mTLContextMenu = New WADTLContextMenu(txtOrig)
    End Sub

    ''' <summary>
    ''' Rebuilds all shared parse state from ltext, then refreshes the cleansed view and the tree
    ''' dump. It also reloads txtTLPath from the file in txtFNTLPath, which overwrites any path
    ''' typed into that box.
    ''' </summary>
    Private Sub Reload(ByVal ltext As String)
        txtOrig.Text = ltext
        WADTLSimpleParse.BuildTree(ltext)

        txtCleansed.Text = WADTLSimpleParse.CleansedText
        Dim stw As New System.IO.StringWriter
        WADTLSimpleParse.Write(stw)
        ' Write goes into a StringWriter so the tree dump can be shown as text in the form.
        txtParseTree.Text = stw.GetStringBuilder.ToString
        txtTLPath.Text = com.sap.bi.et.common.BExFileServices.FileToStringFN(txtFNTLPath.Text)
    End Sub

    ''' <summary>
    ''' Does the form's lookup without the form. It loads the tag list, parses iFilehtml, dumps the
    ''' tree to iFileParseTree, locates iTLPath and prints the result to standard output.
    ''' </summary>
    Public Shared Sub TESTLOCATE(ByVal iFilehtml As String, ByVal iFileParseTree As String, ByVal iTLPath As String, ByVal iTagListFile As String)
        Dim tagList As New XmlDocument()
        tagList.Load(iTagListFile)
        wadconst.WADShortNames.InitShortNames(tagList, wadconst.BINamespaceManager.xmlnsmgr)

        Dim ltext As String = com.sap.bi.et.common.BExFileServices.FileToStringFN(iFilehtml)
        WADTLSimpleParse.BuildTree(ltext)
        Dim lTreeWriter As IO.TextWriter = New IO.StreamWriter(iFileParseTree)
        WADTLSimpleParse.Write(lTreeWriter)
        ' The tree file is flushed and closed before the lookup, so it is complete even if a later
        ' step throws.
        lTreeWriter.Flush()
        lTreeWriter.Close()
        Dim lStdOut As IO.TextWriter = New IO.StreamWriter(Console.OpenStandardOutput)
        Dim token As WADTLSimpleParseToken = WADTagLocator.LocateTagToken(iTLPath, WADTLSimpleParse.ParseTreeRoot)
        ' If the path matches no token, only "Not found" is printed; the tree file has already
        ' been written.
        If token IsNot Nothing Then
            Console.WriteLine("Found: Start=" + token.Startpos.ToString & " End=" + token.Endpos.ToString & "OrigStart=" + WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Startpos).ToString + "OrigEnd=" + WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Endpos).ToString())
            lStdOut.WriteLine("Found: Start=" + token.Startpos.ToString & " End=" + token.Endpos.ToString & "OrigStart=" + WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Startpos).ToString + "OrigEnd=" + WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Endpos).ToString())
            token.Write(0, WADTLSimpleParse.CleansedText, lStdOut)

            ' s is the token start mapped into the original text. For example, if cleansed start
            ' 40 maps to 52, the output is the first 52 characters, then the marker, then the
            ' rest.
            Dim s As Integer = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Startpos)
            Console.Write(ltext.Substring(0, s))
            Console.Write("<!!!!!HERE!!!!!>")
            Console.Write(ltext.Substring(s))
            lStdOut.Write(ltext.Substring(0, s))
            lStdOut.Write("<!!!!!HERE!!!!!>")
            lStdOut.Write(ltext.Substring(s))
            lStdOut.Flush()
        Else
            Console.WriteLine("Not found")
        End If
    End Sub


    ''' <summary>
    ''' The path is saved before Reload, because Reload replaces txtTLPath with the file contents;
    ''' FindToken then writes it back.
    ''' </summary>
    Private Sub btnLocate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocate.Click
        Dim sTL As String = txtTLPath.Text
        Reload(txtOrig.Text)
        FindToken(sTL)
    End Sub
    ''' <summary>
    ''' Reparses the current editor text first, so positions match what is on screen, then locates
    ''' the path. Start and end are shown in both cleansed and original coordinates.
    ''' </summary>
    Private Sub FindToken(ByVal iTL As String)
        Reload(txtOrig.Text)
        txtTLPath.Text = iTL
        Dim token As WADTLSimpleParseToken = WADTagLocator.LocateTagToken(txtTLPath.Text, WADTLSimpleParse.ParseTreeRoot)
        If token IsNot Nothing Then
            txtStart.Text = token.Startpos.ToString
            txtEnd.Text = token.Endpos.ToString
            txtStartOrig.Text = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Startpos).ToString
            txtEndOrig.Text = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Endpos).ToString
            txtOrig.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token.Startpos)
            ' A five-character selection only marks where the token starts; it does not span the
            ' token.
            txtOrig.SelectionLength = 5
            txtCleansed.SelectionStart = token.Startpos
            txtCleansed.SelectionLength = 5
        End If
    End Sub

    Private Sub btnColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor.Click
        WADTextColoring.ColorRTF(txtOrig, 0)
    End Sub

    ''' <summary>
    ''' Finds the token under the caret. The caret is mapped from original to cleansed coordinates,
    ''' the token is located at that position, and its start is mapped back for the selection.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim selStartpos As Int32 = txtOrig.SelectionStart

        selStartpos = WADTLSimpleParse.OffsetList.OrgPosToCleansedPos(selStartpos)
        Dim token0 As WADTLSimpleParseToken = WADTagLocator.LocateTagToken(selStartpos, WADTLSimpleParse.ParseTreeRoot)
        If token0 Is Nothing Then Return
        txtOrig.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token0.Startpos)
        ' The length is TrueEndPos minus the new SelectionStart, which is already an original-text
        ' position.
        txtOrig.SelectionLength = token0.TrueEndPos - txtOrig.SelectionStart
    End Sub


#Region "context menu"
    ''' <summary>
    ''' Created in the Load handler once txtOrig has its text.
    ''' </summary>
    Private mTLContextMenu As WADTLContextMenu

    Private mWTC As WADTextColoring

    ''' <summary>
    ''' Recomputes the tokens at the caret each time the menu opens. Item entries are enabled only
    ''' if an enclosing item was found, and param entries only if a param was found.
    ''' </summary>
    Private Sub ctxt1_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxt1.Popup
        FindCurrentTokens()

        ctxMnuItemProp.Enabled = currentMDItem IsNot Nothing
        ctxMnuItemHelp.Enabled = currentMDItem IsNot Nothing
        ctxMnuItemDocu.Enabled = currentMDItem IsNot Nothing
        ctxMnuParamDocu.Enabled = currentMDParam IsNot Nothing
        ctxMnuParamHelp.Enabled = currentMDParam IsNot Nothing
    End Sub
    ''' <summary>
    ''' Shared by every instance of the form. Only FindCurrentTokens sets them, and the click
    ''' handlers read them without a null check, relying on the enabled state set in the popup.
    ''' </summary>
    Private Shared currentMDItem As WADTLSimpleParseToken = Nothing
    Private Shared currentMDParam As WADTLSimpleParseToken = Nothing
    ''' <summary>
    ''' Both results are cleared first, so stale tokens from an earlier popup never survive.
    ''' </summary>
    Private Sub FindCurrentTokens()
        currentMDItem = Nothing
        currentMDParam = Nothing
        Dim selStartpos As Int32 = txtOrig.SelectionStart

        selStartpos = WADTLSimpleParse.OffsetList.OrgPosToCleansedPos(selStartpos)
        Dim token0 As WADTLSimpleParseToken = WADTagLocator.LocateTagToken(selStartpos, WADTLSimpleParse.ParseTreeRoot)
        ' Moving the caret to the token start raises SelectionChanged, which updates txtSelPos.
        If token0 IsNot Nothing Then txtOrig.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(token0.Startpos)

        ' Climbs past non-"bi" tokens; if no "bi" token exists up the chain, both results stay
        ' Nothing.
        While token0 IsNot Nothing AndAlso Not token0.Prefix = "bi"
            token0 = token0.Parent
        End While
        If token0 Is Nothing Then
            Return
        End If
        ' Walks up from the first "bi" token. The nearest param and the nearest data_provider,
        ' item or command are kept, and the walk stops once an item is found. For a caret in
        ' bi:param inside bi:item, the param is set on the first step and the item later. A param
        ' above the item is never reached.
        While currentMDItem Is Nothing AndAlso token0 IsNot Nothing
            If token0.Prefix = "bi" Then
                If currentMDParam Is Nothing Then
                    If token0.TagName = "param" OrElse token0.alternativeTagName = "param" Then
                        currentMDParam = token0
                    End If
                End If
                If currentMDItem Is Nothing Then
                    If token0.TagName = "data_provider" OrElse token0.TagName = "item" OrElse token0.TagName = "command" Then

                        currentMDItem = token0
                    End If
                End If
            End If
            token0 = token0.Parent
        End While
    End Sub

    Private Sub ctxMnuParamDocu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxMnuParamDocu.Click
        Message.MsgBox("Docu for Param " + currentMDParam.TagName + " : " + currentMDParam.alternativeTagName)
    End Sub

    Private Sub ctxMnuParamHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxMnuParamHelp.Click
        Message.MsgBox("Help for Param " + currentMDParam.TagName + " : " + currentMDParam.alternativeTagName)
    End Sub

    ''' <summary>
    ''' The param text is highlighted only when the entry is enabled, that is, when a param was
    ''' found.
    ''' </summary>
    Private Sub ctxMnuParamHelp_Select(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctxMnuParamHelp.Select
        If ctxMnuParamHelp.Enabled Then
            SelectCurrentMDParam()
        End If
    End Sub
    ''' <summary>
    ''' Start and end are both mapped into the original text, so the length covers the characters
    ''' the cleansed text dropped between them.
    ''' </summary>
    Private Sub SelectCurrentMDItem()
        If currentMDItem IsNot Nothing Then
            txtOrig.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(currentMDItem.Startpos)
            txtOrig.SelectionLength = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(currentMDItem.Endpos) - WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(currentMDItem.Startpos)
        End If
    End Sub
    Private Sub SelectCurrentMDParam()
        If currentMDParam IsNot Nothing Then
            txtOrig.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(currentMDParam.Startpos)
            txtOrig.SelectionLength = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(currentMDParam.Endpos) - WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(currentMDParam.Startpos)

        End If
    End Sub
    ''' <summary>
    ''' Highlights the current item when the entry is enabled.
    ''' </summary>
    Private Sub ctxMnuItemDocu_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxMnuItemDocu.Select
        If ctxMnuItemDocu.Enabled Then
            SelectCurrentMDItem()
        End If
    End Sub
    Private Sub ctxMnuItemHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxMnuItemHelp.Click

        Message.MsgBox("Help for MDITEM " + currentMDItem.TagName + " : " + currentMDItem.alternativeTagName)
    End Sub

    Private Sub ctxMnuItemProp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxMnuItemProp.Click
        ' SelectedText may hold the item text that SelectCurrentMDItem selected when the Docu
        ' entry was hovered.
        Message.MsgBox("Properties for MDITEM " + currentMDItem.TagName + " : " + currentMDItem.alternativeTagName & " " & txtOrig.SelectedText)
    End Sub

    Private Sub ctxMnuItemDocu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxMnuItemDocu.Click
        Message.MsgBox("Docu for MDITEM " + currentMDItem.TagName + " : " + currentMDItem.alternativeTagName)
    End Sub

#End Region

    ''' <summary>
    ''' Also fires on caret moves made in code, such as FindToken and FindCurrentTokens.
    ''' </summary>
    Private Sub txtOrig_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtOrig.SelectionChanged
        txtSelPos.Text = txtOrig.SelectionStart.ToString
        txtSelLen.Text = txtOrig.SelectionLength.ToString
    End Sub

    ''' <summary>
    ''' If the editor text does not load as XML, a message is shown and the navigator keeps its
    ''' previous document.
    ''' </summary>
    Private Sub btnLoadNavigator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadNavigator.Click

        Dim xmlDocTemp As New BExXMLDoc
        Try
            xmlDocTemp.LoadXml(txtOrig.Text)
        Catch exc As Exception
            Message.MsgBox("no xml!")
            Return
        End Try
        ctlLoadNavigator.SetDocument(xmlDocTemp)
    End Sub

    ''' <summary>
    ''' The event gives a tag-location path. FindToken reparses, writes the path into txtTLPath
    ''' again after its Reload, and selects the match.
    ''' </summary>
    Private Sub ctlLoadNavigator_NavigateTo(ByVal sender As Object, ByVal e As WADMDItemTextNavigator.WADMDItemTextNavigatorEventArgs) Handles ctlLoadNavigator.NavigateTo
        txtTLPath.Text = e.TagLocation
        FindToken(e.TagLocation)
    End Sub
End Class
End Namespace
