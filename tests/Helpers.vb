Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports com.sap.bi.et.wad.wadconst

''' <summary>
''' Runs once before every test: the short names from the shipped tag list, and an IndentingSpaces
''' setting of 2 in the registry, read when the pretty printer is first used.
''' </summary>
<SetUpFixture> Public Class Helpers
  Public Shared ReadOnly SamplePath As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "../../../../start/sample.html")
  Public Shared ReadOnly SampleText As String = IO.File.ReadAllText(SamplePath)
  Public Shared ReadOnly TagListPath As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "bitaglist.xml")

  <OneTimeSetUp> Public Sub Init()
    Dim lTagList As New XmlDocument
    lTagList.Load(TagListPath)
    WADShortNames.InitShortNames(lTagList, BINamespaceManager.xmlnsmgr)
    Registry.CurrentUser.CreateSubKey(com.sap.bi.et.common.BExRegistryServices.cKey & "WAD").SetValue("IndentingSpaces", 2)
  End Sub

  <OneTimeTearDown> Public Sub Done()
    Registry.CurrentUser.DeleteSubKeyTree(com.sap.bi.et.common.BExRegistryServices.cKey, False)
  End Sub

  Public Shared Function SampleDoc() As XmlDocument
    SampleDoc = New XmlDocument
    SampleDoc.LoadXml(SampleText)
  End Function

  ''' <summary>
  ''' The colour of the first run in the RTF that starts with iText.
  ''' </summary>
  Public Shared Function RunColor(ByVal iRtf As String, ByVal iText As String) As Color
    Dim lTable() As String = Regex.Match(iRtf, "\\colortbl ?([^}]*)}").Groups(1).Value.Split(";"c)
    Dim lRun As Match = Regex.Match(iRtf, "\\cf(\d+) " & Regex.Escape(iText))
    Assert.IsTrue(lRun.Success, iText & " starts no run of " & iRtf)
    Dim lRGB As Match = Regex.Match(lTable(CInt(lRun.Groups(1).Value)), "\\red(\d+)\\green(\d+)\\blue(\d+)")
    Return Color.FromArgb(CInt(lRGB.Groups(1).Value), CInt(lRGB.Groups(2).Value), CInt(lRGB.Groups(3).Value))
  End Function

  ''' <summary>
  ''' The original text from a token's start to the end of its first tag.
  ''' </summary>
  Friend Shared Function TagText(ByVal iText As String, ByVal iToken As WADTLSimpleParseToken) As String
    Dim lStart As Integer = iToken.TrueStartPos
    Return iText.Substring(lStart, iText.IndexOf(">", lStart) - lStart + 1)
  End Function
End Class

Public Module Ui
  ''' <summary>
  ''' Runs the message loop for a while, so timers can tick.
  ''' </summary>
  Public Sub Pump(ByVal iSeconds As Double)
    Dim lEnd As Date = Date.Now.AddSeconds(iSeconds)
    While Date.Now < lEnd
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    End While
  End Sub
End Module
