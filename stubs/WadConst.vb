' Stand-in for the larger program's constants and resources (com.sap.bi.et.wad.wadconst), which are
' not here. Written from this project's callers: message boxes, menu texts without a text pool, the
' bi namespace manager, the short bi tag names read from a tag list, and item images.
Imports System.Xml

Namespace com.sap.bi.et.wad.wadconst
  Public Class Message
    Public Shared Function MsgBox(ByVal iPrompt As Object, Optional ByVal iStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal iTitle As Object = Nothing) As MsgBoxResult
      Return Interaction.MsgBox(iPrompt, iStyle, iTitle)
    End Function
  End Class

  Public Class WADR3Text
    Public Const cCOPY As String = "Copy"
    Public Const cCUT As String = "Cut"
    Public Const cPASTE As String = "Paste"

    ''' <summary>
    ''' There is no text pool here: the default text with &amp;1, &amp;2 ... replaced by the arguments.
    ''' </summary>
    Public Shared Function WADText(ByVal iNumber As String, ByVal iDefault As String, ByVal ParamArray iArgs() As Object) As String
      Dim lText As String = iDefault
      For lIndex As Integer = iArgs.Length To 1 Step -1
        lText = lText.Replace("&" & lIndex.ToString, CStr(iArgs(lIndex - 1)))
      Next
      Return lText
    End Function
  End Class

  Public Class BINamespaceManager
    Public Const cBINamespace As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
    Public Shared ReadOnly xmlnsmgr As XmlNamespaceManager = CreateManager()

    Private Shared Function CreateManager() As XmlNamespaceManager
      Dim lManager As New XmlNamespaceManager(New NameTable)
      lManager.AddNamespace("bi", cBINamespace)
      Return lManager
    End Function
  End Class

  ''' <summary>
  ''' def maps a short bi tag name to the tag it stands for. A tag list holds one
  ''' &lt;bi:tag short="..." name="..."/&gt; an entry.
  ''' </summary>
  Public Class WADShortNames
    Public Shared def As New Dictionary(Of String, String)

    Public Shared Sub InitShortNames(ByVal iTagList As XmlDocument, ByVal iNamespaceManager As XmlNamespaceManager)
      def.Clear()
      For Each lTag As XmlElement In iTagList.SelectNodes("//bi:tag", iNamespaceManager)
        def(lTag.GetAttribute("short")) = lTag.GetAttribute("name")
      Next
    End Sub
  End Class
End Namespace

Namespace com.sap.bi.et.wad.wadconst.Resources
  Public Class WADImages
    ''' <summary>
    ''' There is no art here: a blank placeholder image for every category and type.
    ''' </summary>
    Public Shared Function WADMDImage(ByVal iCategory As String, ByVal iType As String) As Image
      Return New Bitmap(16, 16)
    End Function
  End Class
End Namespace
