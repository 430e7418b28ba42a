' Test helpers for reverse parsing and text coloring. wadREVERSPARSETEST sets the short names from
' a tag list and parses an HTML file. It writes the HTML with a marker inserted at the given
' position, then lets a context menu write its reverse-parse output for that position.
' TESTTextColoring returns the RTF of coloured text.
Namespace test
Public Class WADREVERSEPARSETEST
  Shared Sub wadREVERSPARSETEST(ByVal iFileHTML As String, ByVal iFileOut As String, ByVal ipos As Integer, ByVal iTagListFile As String)
    Dim libdoc As New Xml.XmlDocument
    libdoc.Load(iTagListFile)
    WADConst.WADShortNames.InitShortNames(libdoc, WADConst.BINamespaceManager.xmlnsmgr)
    Dim sHTML As String = com.sap.bi.et.common.BExFileServices.FileToStringFN(iFileHTML)
    WADTLSimpleParse.BuildTree(sHTML)
    Using sw As IO.StreamWriter = New IO.StreamWriter(iFileOut)
    sw.WriteLine(sHTML.Insert(ipos, "<!HERE!>"))
    Dim wadrtf As New WADRTFISColorEditor
    CType(wadrtf, wad.ui.Forms.RichTextBox).Text = sHTML
    Dim lContextMenu As New WADTLContextMenu(wadrtf)
    lContextMenu.TestReverseParsing(ipos, sHTML, sw)
    sw.Flush()
    sw.Close()
    End Using
  End Sub

  Shared Function TESTTextColoring(ByVal iText As String, Optional ByVal iStartpos As Integer = -1, Optional ByVal iEndpos As Integer = -1) As String
    Dim wadrtf As New Windows.Forms.RichTextBox
    wadrtf.Text = iText
    ' A start of -1 means the beginning of the text; the end is passed on unchanged.
    If iStartpos = -1 Then iStartpos = 0
    WADTextColoring.ColorRTF(wadrtf, iStartpos, iEndpos)
    Return wadrtf.Rtf
  End Function

End Class
End Namespace
