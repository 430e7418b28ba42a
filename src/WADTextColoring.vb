' Applies syntax colors to markup in a rich text editor a short while after the user stops
' editing. Text changes and text-manipulation events put character positions into mColorQueue and
' restart a 2000 ms timer. When the timer ticks, the queued positions collapse to one range, and
' ExecColor widens its start back to the nearest "<". ColorRTF then runs several regex passes over
' a window of the text and colors each match through ColorSelection. While coloring runs, the
' Coloring flag makes both event handlers ignore the events the recoloring raises.
Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions
Imports com.sap.bi.et.wad.RTFIntellisense

Public Class WADTextColoring

    ''' <summary>
    ''' ExecColor sets this True only for the duration of ColorRTF, so edits caused by coloring
    ''' never enqueue more work.
    ''' </summary>
    Public Coloring As Boolean = False

    Private Shared cColorComment As Color = Color.DarkGray
    Private Shared cColorText As Color = Color.Green
    Private Shared cColorTagBI As Color = Color.Brown
    Private Shared cColorTagJSP As Color = Color.YellowGreen
    Private Shared cColorTagDefault As Color = Color.Black
    Private Shared cColorCDATA As Color = Color.Purple

    Private Shared cColorAttrName As Color = Color.Red
    Private Shared ccolorEQ As Color = Color.Black
    Private Shared cColorQuote As Color = Color.Black
    Private Shared cColorAttrVALUE As Color = Color.Blue

    ''' <summary>
    ''' Matches from the window start up to the first "--&gt;" that has no "&lt;!--" before it,
    ''' which means the window begins inside an unterminated comment.
    ''' </summary>
    Private Shared sRegExCommentTail As New Regex("^((?!<!--)(?!-->).)*-->")
    Private Shared sRegExComment As New Regex("<!--((?!<!--)(?!-->).)*-->")
    Private Shared sRegExText As New Regex(">([^<>]+)<")
    Private Shared sRegExCDATATail As New Regex("((?!<!\[CDATA\[)(?!\]\]>).)+\]\]>")
    ''' <summary>
    ''' Group 1 is "&lt;" or "&lt;/" plus the tag name and group 2 is the name alone. Group 3
    ''' repeats once per attribute, with groups 4-8 holding its name, "=", the opening quote, the
    ''' value and the closing quote. Group 9 is "&gt;" or "/&gt;".
    ''' </summary>
    Private Shared sRegExAttribute As New Regex("(<[/]?([A-Za-z_0-9:]+)\b)(\s+([A-Z0-9a-z:]+)(=)("")([^""]*)(""))*\s*([/]?>)")

    Public Sub New(ByVal iRTF As WADRTFISEditor)
        mRTF = iRTF
        mWADTextManip = iRTF.TextManip
        mTimer = New com.sap.bi.et.wad.ui.Forms.Timer
    End Sub

    Private WithEvents mRTF As WADRTFISEditor
    Private Sub mRTF_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mRTF.TextChanged
        If Coloring Then Exit Sub
        ColorRTFDelta()
    End Sub

    Private WithEvents mWADTextManip As WADRTFTextManip
    Private Sub mWADTextManip_TextManipulated(ByVal sender As Object, ByVal e As WADRTFTextManip.WADRTFTextManipEventArgs) Handles mWADTextManip.TextManipulated
        If Coloring Then Exit Sub
        Select Case e.Operation
            Case WADRTFTextManip.WADRTFTextManipEventArgs.ENUMTextManipOperationType.dalTextSet
                mColorQueue.Enqueue(e.StartPos)
            Case WADRTFTextManip.WADRTFTextManipEventArgs.ENUMTextManipOperationType.dalTextPaste, WADRTFTextManip.WADRTFTextManipEventArgs.ENUMTextManipOperationType.dalTextCut
                ' Enqueues one position every 10 characters, including StartPos itself. For
                ' example, Length 25 enqueues StartPos, StartPos+10 and StartPos+20. Only the
                ' smallest and largest positions matter at tick time.
                For i As Integer = 0 To e.Length Step 10
                    mColorQueue.Enqueue(e.StartPos + i)
                Next
        End Select
        ColorRTFDelta()
    End Sub

#Region "COLORING DELTA"

    Private Sub ColorRTFDelta()
        Dim iStart As Integer = mRTF.SelectionStart
        mColorQueue.Enqueue(iStart)

        ' Stopping and disabling first means every call restarts the full interval, so coloring
        ' waits until edits pause for cTicksColoring ms.
        mTimer.Stop()
        mTimer.Enabled = False

        If Not mTimer.Enabled Then
            mTimer.Interval = cTicksColoring
            mTimer.Enabled = True
            mTimer.Start()
        Else
            mTimer.Enabled = False
            mTimer.Stop()
            mTimer.Interval = cTicksColoring
            mTimer.Start()
        End If
    End Sub

    Private WithEvents mTimer As com.sap.bi.et.wad.ui.Forms.Timer
    Private Const cTicksColoring As Integer = 2000

    Private Sub mTimer_Tick(ByVal iSender As Object, ByVal iElapsed As System.EventArgs) Handles mTimer.Tick
        mTimer.Stop()
        ' Minimum starts at the text length and maximum at 0. A queue of 40, 12 and 55 yields the
        ' range 12..55. The queue is never empty here, because ColorRTFDelta enqueues before
        ' starting the timer.
        Dim iMinStartpos As Integer = mRTF.Text.Length
        Dim iMaxEndpos As Integer = 0
        Dim iPos As Integer
        While mColorQueue.Count > 0
            iPos = CInt(mColorQueue.Dequeue())
            iMinStartpos = Math.Min(iPos, iMinStartpos)
            iMaxEndpos = Math.Max(iMaxEndpos, iPos)
        End While
        ExecColor(iMinStartpos, iMaxEndpos)
    End Sub

    Private mColorQueue As Queue = New Queue

    Private Sub ExecColor(ByVal iStart As Integer, ByVal iEnd As Integer)
        ' Searches backward from iStart for the start of the enclosing tag. If none is found, it
        ' steps back 20 characters instead, so iStart 50 becomes 30 and iStart 8 becomes 0.
        Dim iStarttagIdxAt As Integer = mRTF.Text.LastIndexOf("<", iStart, iStart)
        If iStarttagIdxAt = -1 Then
            iStarttagIdxAt = Math.Max(0, iStart - 20)
        End If

        Coloring = True
        mRTF.ChecksOff = True
        ColorRTF(mRTF, iStarttagIdxAt, iEnd + 2)
        mRTF.ChecksOff = False
        Coloring = False
    End Sub

#End Region

    Friend Shared Sub ColorRTF(ByVal iRTF As RichTextBox, ByVal iStartpos As Integer, Optional ByVal iEndpos As Integer = -1)
        Dim iTxt As String = iRTF.Text
        If iEndpos = -1 Then iEndpos = iTxt.Length - iStartpos
        iRTF.SuspendLayout()
        Dim iRXMatch As Match
        Dim iFPaintOffOld As Boolean
        ' The window covers the range plus 100 characters, clipped at the end of the text. With
        ' start 30, end 57 and 200 characters of text, this gives 127. Matches must begin before
        ' iEndpos but may run into this extra margin.
        Dim iColorLen As Integer = iEndpos - iStartpos + 100
        If iStartpos + iColorLen > iTxt.Length Then
            iColorLen = iTxt.Length - iStartpos
        End If
        Dim iColor As Color
        Try
            ' Only a WADRTFISColorEditor has fPaintOff. For a plain RichTextBox the failed cast is
            ' caught and coloring proceeds without it.
            iFPaintOffOld = CType(iRTF, WADRTFISColorEditor).fPaintOff
            CType(iRTF, WADRTFISColorEditor).fPaintOff = True
        Catch ex As Exception
            ' DO NOTHING
        End Try

        ' Text between tags is colored first, so the comment and tag passes that follow overwrite
        ' any overlap.
        iRXMatch = sRegExText.Match(iTxt, iStartpos, iColorLen)
        While iRXMatch.Success And iRXMatch.Index < iEndpos
            ColorSelection(iRTF, iRXMatch.Groups(1).Index, iRXMatch.Groups(1).Length, cColorText)
            iRXMatch = iRXMatch.NextMatch()
        End While

        iRXMatch = sRegExCommentTail.Match(iTxt, iStartpos, iColorLen)
        ' When the window opens inside a comment, only that comment tail is colored and every
        ' later pass is skipped.
        If iRXMatch.Success And iRXMatch.Index < iEndpos Then
            ColorSelection(iRTF, iRXMatch.Index, iRXMatch.Length, cColorComment)
            GoTo RestorePaint
        End If

        iRXMatch = sRegExComment.Match(iTxt, iStartpos, iColorLen)
        While iRXMatch.Success And iRXMatch.Index < iEndpos
            ColorSelection(iRTF, iRXMatch.Index, iRXMatch.Length, cColorComment)
            iRXMatch = iRXMatch.NextMatch()
        End While

        iRXMatch = sRegExAttribute.Match(iTxt, iStartpos, iColorLen)
        While iRXMatch.Success And iRXMatch.Index < iEndpos
            ' The tag prefix picks one color, used for both the opening part and the closing
            ' bracket.
            If iRXMatch.Groups(2).Value.StartsWith("bi:") Then
                iColor = cColorTagBI
            ElseIf iRXMatch.Groups(2).Value.StartsWith("jsp:") Then
                iColor = cColorTagJSP
            Else
                iColor = cColorTagDefault
            End If
            ColorSelection(iRTF, iRXMatch.Groups(1).Index, iRXMatch.Groups(1).Length, iColor)
            ColorSelection(iRTF, iRXMatch.Groups(9).Index, iRXMatch.Groups(9).Length, iColor)
            ' Each repetition of group 3 captures groups 4-8 exactly once, so capture i of each
            ' group belongs to the same attribute.
            For i As Integer = 0 To iRXMatch.Groups(3).Captures.Count - 1
                ColorSelection(iRTF, iRXMatch.Groups(4).Captures(i).Index, iRXMatch.Groups(4).Captures(i).Length, cColorAttrName)
                ColorSelection(iRTF, iRXMatch.Groups(5).Captures(i).Index, iRXMatch.Groups(5).Captures(i).Length, ccolorEQ)
                ColorSelection(iRTF, iRXMatch.Groups(6).Captures(i).Index, iRXMatch.Groups(6).Captures(i).Length, cColorQuote)
                ColorSelection(iRTF, iRXMatch.Groups(7).Captures(i).Index, iRXMatch.Groups(7).Captures(i).Length, cColorAttrVALUE)
                ColorSelection(iRTF, iRXMatch.Groups(8).Captures(i).Index, iRXMatch.Groups(8).Captures(i).Length, cColorQuote)
            Next
            iRXMatch = iRXMatch.NextMatch()
        End While

' The normal path and the comment-tail jump both land here, so the paint flag and layout are
' restored in either case.
RestorePaint:
        Try
            CType(iRTF, WADRTFISColorEditor).fPaintOff = iFPaintOffOld
        Catch ex As Exception
            ' DO NOTHING
        End Try
        iRTF.ResumeLayout()
    End Sub

    Private Shared Sub ColorSelection(ByVal iRTF As RichTextBox, ByVal iColorStartpos As Integer, ByVal iColorLength As Integer, ByVal iColor As Color)
        ' The caller's caret and selection are saved and put back, so coloring does not move the
        ' user's cursor.
        Dim iOldSelepos As Integer = iRTF.SelectionStart
        Dim iOldSelelen As Integer = iRTF.SelectionLength
        iRTF.SelectionStart = iColorStartpos
        iRTF.SelectionLength = iColorLength
        iRTF.SelectionColor = iColor
        If iOldSelepos <> -1 Then iRTF.SelectionStart = iOldSelepos
        If iOldSelelen <> -1 Then iRTF.SelectionLength = iOldSelelen
    End Sub

End Class
