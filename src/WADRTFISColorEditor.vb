' Rich-text editor that fills itself with pretty-printed, coloured XML. SetXMLDocColoredText turns
' on fPaintOff and ChecksOff while WADXMLPrettyPrint writes into the box. While fPaintOff is set,
' WndProc drops four fixed window messages.
Imports com.sap.bi.et.wad.RTFIntellisense

Public Class WADRTFISColorEditor
  Inherits WADRTFISEditor
#Region "RTF-Doc"
  Private mWTC As WADTextColoring = New WADTextColoring(Me)
  Friend fPaintOff As Boolean
#End Region

  Protected Shadows Property Text() As String
    Set(ByVal value As String)
      MyBase.Text = value
      MyBase.Select(0, 0)
    End Set
    Get
      Return MyBase.Text
    End Get
  End Property

  Sub SetXMLDocColoredText(ByVal iXMLDoc As Xml.XmlDocument)
    ' The earlier flag values are restored rather than cleared, so a caller that had already set
    ' them keeps its state.
    Dim lPaintOffOld As Boolean = fPaintOff
    Dim lChecksOffOld As Boolean = ChecksOff
    fPaintOff = True
    ChecksOff = True
    WADXMLPrettyPrint.FormatXMLInRTFBOX(iXMLDoc, Me)
    MyBase.Select(0, 0)
    ChecksOff = lChecksOffOld
    fPaintOff = lPaintOffOld
  End Sub

#Region "Overrides"
  Protected Overloads Overrides Sub WndProc(ByRef m As Message)
    If fPaintOff AndAlso (m.Msg = &H2111 OrElse m.Msg = &HF OrElse _
    m.Msg = &H14 OrElse m.Msg = &H204E) Then
    Else
      MyBase.WndProc(m)
    End If
  End Sub
#End Region

End Class
