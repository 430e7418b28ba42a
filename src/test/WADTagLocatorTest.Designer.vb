Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.ui.Forms

Namespace test
Partial Public Class WADTagLocatorTest
    Inherits com.sap.bi.et.wad.ui.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents txtFN As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtOrig As WADRTFISColorEditor
    Friend WithEvents Panel1 As com.sap.bi.et.wad.ui.Forms.Panel
    Friend WithEvents Splitter1 As com.sap.bi.et.wad.ui.Forms.Splitter
    Friend WithEvents txtCleansed As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtParseTree As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents Splitter2 As com.sap.bi.et.wad.ui.Forms.Splitter
    Friend WithEvents txtFNTLPath As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtTLPath As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents Panel2 As com.sap.bi.et.wad.ui.Forms.Panel
    Friend WithEvents btnLocate As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents txtEnd As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtStartOrig As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtEndOrig As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtStart As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents btnColor As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents Button1 As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents ctxt1 As com.sap.bi.et.wad.ui.Forms.ContextMenu
    Friend WithEvents ctxMnuItemHelp As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuItemDocu As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuParamHelp As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuParamDocu As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents ctxMnuItemProp As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents MenuItem6 As com.sap.bi.et.wad.ui.Forms.MenuItem
    Friend WithEvents txtSelPos As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents lblSelPos As com.sap.bi.et.wad.ui.Forms.Label
    Friend WithEvents Label1 As com.sap.bi.et.wad.ui.Forms.Label
    Friend WithEvents txtSelLen As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents GroupBox1 As com.sap.bi.et.wad.ui.Forms.GroupBox
    Friend WithEvents btnLoadNavigator As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents ctlLoadNavigator As WADMDItemTextNavigator
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtFN = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtOrig = New WADRTFISColorEditor()
        Me.Panel1 = New com.sap.bi.et.wad.ui.Forms.Panel()
        Me.txtCleansed = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.Splitter1 = New com.sap.bi.et.wad.ui.Forms.Splitter()
        Me.Splitter2 = New com.sap.bi.et.wad.ui.Forms.Splitter()
        Me.txtParseTree = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtTLPath = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtFNTLPath = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.Panel2 = New com.sap.bi.et.wad.ui.Forms.Panel()
        Me.txtSelLen = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.Label1 = New com.sap.bi.et.wad.ui.Forms.Label()
        Me.lblSelPos = New com.sap.bi.et.wad.ui.Forms.Label()
        Me.txtSelPos = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.Button1 = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnColor = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.txtEndOrig = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtStartOrig = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtEnd = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtStart = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.btnLocate = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.ctxt1 = New com.sap.bi.et.wad.ui.Forms.ContextMenu()
        Me.ctxMnuParamHelp = New com.sap.bi.et.wad.ui.Forms.MenuItem()
        Me.ctxMnuParamDocu = New com.sap.bi.et.wad.ui.Forms.MenuItem()
        Me.MenuItem6 = New com.sap.bi.et.wad.ui.Forms.MenuItem()
        Me.ctxMnuItemProp = New com.sap.bi.et.wad.ui.Forms.MenuItem()
        Me.ctxMnuItemHelp = New com.sap.bi.et.wad.ui.Forms.MenuItem()
        Me.ctxMnuItemDocu = New com.sap.bi.et.wad.ui.Forms.MenuItem()
        Me.GroupBox1 = New com.sap.bi.et.wad.ui.Forms.GroupBox()
        Me.btnLoadNavigator = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.ctlLoadNavigator = New WADMDItemTextNavigator()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtFN
        '
        Me.txtFN.Dock = System.Windows.Forms.DockStyle.Top
        Me.txtFN.Location = New System.Drawing.Point(0, 20)
        Me.txtFN.Name = "txtFN"
        Me.txtFN.Size = New System.Drawing.Size(792, 20)
        Me.txtFN.TabIndex = 0
        Me.txtFN.Text = "p:/dev/com.sap.bi.et.webapplicationdesigner/wadtaglocator/sample.html"
        '
        'txtOrig
        '
        Me.txtOrig.AcceptsTab = True
        Me.txtOrig.ChecksOff = False
        Me.txtOrig.Dock = System.Windows.Forms.DockStyle.Left
        Me.txtOrig.HideSelection = False
        Me.txtOrig.Location = New System.Drawing.Point(0, 0)
        Me.txtOrig.mdbgtxtEvents = Nothing
        Me.txtOrig.mdbgtxtState = Nothing
        Me.txtOrig.Name = "txtOrig"
        Me.txtOrig.Size = New System.Drawing.Size(200, 246)
        Me.txtOrig.TabIndex = 1
        Me.txtOrig.Text = "TextBox2"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.txtCleansed)
        Me.Panel1.Controls.Add(Me.Splitter1)
        Me.Panel1.Controls.Add(Me.txtOrig)
        Me.Panel1.Controls.Add(Me.Splitter2)
        Me.Panel1.Controls.Add(Me.txtParseTree)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 40)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(792, 449)
        Me.Panel1.TabIndex = 2
        '
        'txtCleansed
        '
        Me.txtCleansed.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCleansed.HideSelection = False
        Me.txtCleansed.Location = New System.Drawing.Point(203, 0)
        Me.txtCleansed.Multiline = True
        Me.txtCleansed.Name = "txtCleansed"
        Me.txtCleansed.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtCleansed.Size = New System.Drawing.Size(589, 246)
        Me.txtCleansed.TabIndex = 3
        Me.txtCleansed.Text = "TextBox3"
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(200, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(3, 246)
        Me.Splitter1.TabIndex = 2
        Me.Splitter1.TabStop = True
        '
        'Splitter2
        '
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter2.Location = New System.Drawing.Point(0, 246)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(792, 3)
        Me.Splitter2.TabIndex = 5
        Me.Splitter2.TabStop = True
        '
        'txtParseTree
        '
        Me.txtParseTree.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtParseTree.Location = New System.Drawing.Point(0, 249)
        Me.txtParseTree.Multiline = True
        Me.txtParseTree.Name = "txtParseTree"
        Me.txtParseTree.Size = New System.Drawing.Size(792, 200)
        Me.txtParseTree.TabIndex = 4
        Me.txtParseTree.Text = "txtParsetree"
        '
        'txtTLPath
        '
        Me.txtTLPath.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtTLPath.Location = New System.Drawing.Point(0, 489)
        Me.txtTLPath.Multiline = True
        Me.txtTLPath.Name = "txtTLPath"
        Me.txtTLPath.Size = New System.Drawing.Size(792, 34)
        Me.txtTLPath.TabIndex = 6
        Me.txtTLPath.Text = "TLPath"
        '
        'txtFNTLPath
        '
        Me.txtFNTLPath.Dock = System.Windows.Forms.DockStyle.Top
        Me.txtFNTLPath.Location = New System.Drawing.Point(0, 0)
        Me.txtFNTLPath.Name = "txtFNTLPath"
        Me.txtFNTLPath.Size = New System.Drawing.Size(792, 20)
        Me.txtFNTLPath.TabIndex = 3
        Me.txtFNTLPath.Text = "p:/dev/com.sap.bi.et.webapplicationdesigner/wadtaglocator/sample.tlp"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txtSelLen)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.lblSelPos)
        Me.Panel2.Controls.Add(Me.txtSelPos)
        Me.Panel2.Controls.Add(Me.Button1)
        Me.Panel2.Controls.Add(Me.btnColor)
        Me.Panel2.Controls.Add(Me.txtEndOrig)
        Me.Panel2.Controls.Add(Me.txtStartOrig)
        Me.Panel2.Controls.Add(Me.txtEnd)
        Me.Panel2.Controls.Add(Me.txtStart)
        Me.Panel2.Controls.Add(Me.btnLocate)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 523)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(792, 50)
        Me.Panel2.TabIndex = 6
        '
        'txtSelLen
        '
        Me.txtSelLen.Location = New System.Drawing.Point(500, 20)
        Me.txtSelLen.Name = "txtSelLen"
        Me.txtSelLen.Size = New System.Drawing.Size(50, 20)
        Me.txtSelLen.TabIndex = 12
        Me.txtSelLen.Text = "txtSelLen"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(450, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 20)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "SelLen"
        '
        'lblSelPos
        '
        Me.lblSelPos.Location = New System.Drawing.Point(450, 0)
        Me.lblSelPos.Name = "lblSelPos"
        Me.lblSelPos.Size = New System.Drawing.Size(40, 20)
        Me.lblSelPos.TabIndex = 10
        Me.lblSelPos.Text = "Selpos"
        '
        'txtSelPos
        '
        Me.txtSelPos.Location = New System.Drawing.Point(500, 0)
        Me.txtSelPos.Name = "txtSelPos"
        Me.txtSelPos.Size = New System.Drawing.Size(50, 20)
        Me.txtSelPos.TabIndex = 9
        Me.txtSelPos.Text = "txtSelPos"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(600, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(42, 23)
        Me.Button1.TabIndex = 8
        Me.Button1.Text = "RP1"
        '
        'btnColor
        '
        Me.btnColor.Location = New System.Drawing.Point(110, 2)
        Me.btnColor.Name = "btnColor"
        Me.btnColor.TabIndex = 7
        Me.btnColor.Text = "Color"
        '
        'txtEndOrig
        '
        Me.txtEndOrig.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtEndOrig.Location = New System.Drawing.Point(400, 25)
        Me.txtEndOrig.Name = "txtEndOrig"
        Me.txtEndOrig.Size = New System.Drawing.Size(30, 20)
        Me.txtEndOrig.TabIndex = 6
        Me.txtEndOrig.Text = "0"
        '
        'txtStartOrig
        '
        Me.txtStartOrig.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtStartOrig.Location = New System.Drawing.Point(400, 0)
        Me.txtStartOrig.Name = "txtStartOrig"
        Me.txtStartOrig.Size = New System.Drawing.Size(30, 20)
        Me.txtStartOrig.TabIndex = 5
        Me.txtStartOrig.Text = "0"
        '
        'txtEnd
        '
        Me.txtEnd.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtEnd.Location = New System.Drawing.Point(200, 25)
        Me.txtEnd.Name = "txtEnd"
        Me.txtEnd.Size = New System.Drawing.Size(30, 20)
        Me.txtEnd.TabIndex = 3
        Me.txtEnd.Text = "0"
        '
        'txtStart
        '
        Me.txtStart.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtStart.Location = New System.Drawing.Point(200, 0)
        Me.txtStart.Name = "txtStart"
        Me.txtStart.Size = New System.Drawing.Size(30, 20)
        Me.txtStart.TabIndex = 1
        Me.txtStart.Text = "0"
        '
        'btnLocate
        '
        Me.btnLocate.Location = New System.Drawing.Point(0, 0)
        Me.btnLocate.Name = "btnLocate"
        Me.btnLocate.TabIndex = 0
        Me.btnLocate.Text = "btnLocate"
        '
        'ctxt1
        '
        Me.ctxt1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.ctxMnuParamHelp, Me.ctxMnuParamDocu, Me.MenuItem6, Me.ctxMnuItemProp, Me.ctxMnuItemHelp, Me.ctxMnuItemDocu})
        '
        'ctxMnuParamHelp
        '
        Me.ctxMnuParamHelp.Index = 0
        Me.ctxMnuParamHelp.Text = "MDParam Help"
        '
        'ctxMnuParamDocu
        '
        Me.ctxMnuParamDocu.Index = 1
        Me.ctxMnuParamDocu.Text = "MDParam Docu"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 2
        Me.MenuItem6.Text = "-"
        '
        'ctxMnuItemProp
        '
        Me.ctxMnuItemProp.Index = 3
        Me.ctxMnuItemProp.MergeOrder = 1
        Me.ctxMnuItemProp.Text = "MDItemProp"
        '
        'ctxMnuItemHelp
        '
        Me.ctxMnuItemHelp.Index = 4
        Me.ctxMnuItemHelp.MergeOrder = 1
        Me.ctxMnuItemHelp.Text = "MDItem Help (F1)"
        '
        'ctxMnuItemDocu
        '
        Me.ctxMnuItemDocu.Index = 5
        Me.ctxMnuItemDocu.MergeOrder = 1
        Me.ctxMnuItemDocu.Text = "MDItem Docu"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ctlLoadNavigator)
        Me.GroupBox1.Controls.Add(Me.btnLoadNavigator)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(792, 50)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = True
        Me.GroupBox1.Text = "GroupBox1"
        '
        'btnLoadNavigator
        '
        Me.btnLoadNavigator.Location = New System.Drawing.Point(10, 20)
        Me.btnLoadNavigator.Name = "btnLoadNavigator"
        Me.btnLoadNavigator.Size = New System.Drawing.Size(70, 20)
        Me.btnLoadNavigator.TabIndex = 0
        Me.btnLoadNavigator.Text = "LoadNav"
        '
        'ctlLoadNavigator
        '
        Me.ctlLoadNavigator.Location = New System.Drawing.Point(100, 20)
        Me.ctlLoadNavigator.Name = "ctlLoadNavigator"
        Me.ctlLoadNavigator.Size = New System.Drawing.Size(280, 20)
        Me.ctlLoadNavigator.TabIndex = 1
        Me.ctlLoadNavigator.Text = "TextBox1"
        '
        'WADTagLocatorTest
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(792, 573)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtFN)
        Me.Controls.Add(Me.txtFNTLPath)
        Me.Controls.Add(Me.txtTLPath)
        Me.Controls.Add(Me.Panel2)
        Me.Name = "WADTagLocatorTest"
        Me.Text = "Form1"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
