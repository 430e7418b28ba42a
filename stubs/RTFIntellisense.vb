' Stand-in for the larger program's intellisense editor (com.sap.bi.et.wad.RTFIntellisense), which is
' not here. Written from this project's callers: a rich-text box whose cut and paste report the changed
' span through TextManip. Its intellisense is not rebuilt: InitDTSIntellisense only keeps its arguments.
Namespace com.sap.bi.et.wad.RTFIntellisense
  Public Class WADRTFTextManip
    Public Class WADRTFTextManipEventArgs
      Inherits EventArgs
      Public Enum ENUMTextManipOperationType
        dalTextSet
        dalTextPaste
        dalTextCut
      End Enum
      Public Operation As ENUMTextManipOperationType
      Public StartPos As Integer
      Public Length As Integer
    End Class

    Public Event TextManipulated(ByVal sender As Object, ByVal e As WADRTFTextManipEventArgs)

    Friend Sub RaiseTextManipulated(ByVal iOperation As WADRTFTextManipEventArgs.ENUMTextManipOperationType, ByVal iStartPos As Integer, ByVal iLength As Integer)
      RaiseEvent TextManipulated(Me, New WADRTFTextManipEventArgs With {.Operation = iOperation, .StartPos = iStartPos, .Length = iLength})
    End Sub
  End Class

  Public Class WADRTFISEditor
    Inherits com.sap.bi.et.wad.ui.Forms.RichTextBox
    Public ChecksOff As Boolean
    Public ReadOnly TextManip As New WADRTFTextManip
    Public mdbgtxtEvents As Object
    Public mdbgtxtState As Object
    Private mIntellisenseControl As Object
    Private mIntellisenseFile As String

    Public Sub InitDTSIntellisense(ByVal iControl As Object, ByVal iFile As String)
      mIntellisenseControl = iControl
      mIntellisenseFile = iFile
    End Sub

    ''' <summary>
    ''' Leaves only the clipboard's text on it, as plain text.
    ''' </summary>
    Public Shared Sub RectifyClipboardXMP()
      If Clipboard.ContainsText() Then Clipboard.SetText(Clipboard.GetText())
    End Sub

    Public Shadows Sub Cut()
      Dim lStart As Integer = SelectionStart
      Dim lLength As Integer = SelectionLength
      MyBase.Cut()
      TextManip.RaiseTextManipulated(WADRTFTextManip.WADRTFTextManipEventArgs.ENUMTextManipOperationType.dalTextCut, lStart, lLength)
    End Sub

    Public Shadows Sub Paste()
      Dim lStart As Integer = SelectionStart
      Dim lOldLength As Integer = TextLength - SelectionLength
      MyBase.Paste()
      TextManip.RaiseTextManipulated(WADRTFTextManip.WADRTFTextManipEventArgs.ENUMTextManipOperationType.dalTextPaste, lStart, TextLength - lOldLength)
    End Sub
  End Class
End Namespace
