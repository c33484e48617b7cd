#Region "Imports"

Imports System.IO
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.Charts
Imports DevComponents.DotNetBar.Charts.Utilities
Imports System.ComponentModel
Imports Microsoft.VisualBasic.FileIO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text


#End Region

Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pads/truncates to fixed width so column boundaries stay aligned
    ''' with the header. Uses "…" to signal an actual cut-off.
    ''' </summary>
    Private Shared Function PadOrTruncate(ByVal s As String, ByVal width As Integer) As String
        If s Is Nothing Then s = String.Empty
        If s.Length > width Then
            If width > 1 Then
                ' Keeping width - 1 characters plus the ellipsis holds the result at exactly
                ' width, e.g. "Documents" at width 5 becomes "Docu…".
                Return s.Substring(0, width - 1) & "…"
            Else
                ' With width 1 or 0 there is no room for the ellipsis, so the text is simply cut.
                Return s.Substring(0, width)
            End If
        End If
        ' Shorter values are padded with spaces, so every return is exactly width characters long.
        Return s.PadRight(width)
    End Function

    Private Shared Function SanitizeForTxt(ByVal s As String) As String
        ' Fast path: skip the StringBuilder when the value is already clean.
        ' IndexOfAny is O(n) with a tiny constant; the StringBuilder allocation
        ' in the dirty path is worth it for correctness.
        If String.IsNullOrEmpty(s) Then Return String.Empty
        If s.IndexOfAny(_txtBadChars) < 0 Then Return s
        Dim sb As New System.Text.StringBuilder(s.Length)
        For Each c As Char In s
            Select Case c
                ' One space per control character keeps the length and stops a value from breaking
                ' a line in the text export.
                Case vbCr, vbLf, vbTab : sb.Append(" "c)
                Case Else : sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function


#Region "Component Designer generated code"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Owned components are released only when disposing is True; the base call runs either
        ' way.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.BarStatusbar = New DevComponents.DotNetBar.Bar
        Me.liStatus = New DevComponents.DotNetBar.LabelItem
        Me.Bar1 = New DevComponents.DotNetBar.Bar
        Me.biAnalyzeDrives = New DevComponents.DotNetBar.ButtonItem
        Me.biAnalyzeFolder = New DevComponents.DotNetBar.ButtonItem
        Me.biRescanBranch = New DevComponents.DotNetBar.ButtonItem
        Me.biOpenFolder = New DevComponents.DotNetBar.ButtonItem
        Me.biExploreFolder = New DevComponents.DotNetBar.ButtonItem
        Me.biUnit = New DevComponents.DotNetBar.ButtonItem
        Me.biUnitAuto = New DevComponents.DotNetBar.ButtonItem
        Me.biUnitGB = New DevComponents.DotNetBar.ButtonItem
        Me.biUnitMB = New DevComponents.DotNetBar.ButtonItem
        Me.biUnitKB = New DevComponents.DotNetBar.ButtonItem
        Me.biUnitBytes = New DevComponents.DotNetBar.ButtonItem
        Me.biExport = New DevComponents.DotNetBar.ButtonItem
        Me.biExportToCSV = New DevComponents.DotNetBar.ButtonItem
        Me.biExportTreeStructureToTxt = New DevComponents.DotNetBar.ButtonItem
        Me.biClose = New DevComponents.DotNetBar.ButtonItem
        Me.panLeft = New System.Windows.Forms.Panel
        Me.atDirectory = New DevComponents.AdvTree.AdvTree
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle
        Me.elementStyle3 = New DevComponents.DotNetBar.ElementStyle
        Me.elementStyle2 = New DevComponents.DotNetBar.ElementStyle
        Me.ExpandableSplitter1 = New DevComponents.DotNetBar.ExpandableSplitter
        Me.peUP = New DevComponents.DotNetBar.PanelEx
        Me.btnxFolderUp = New DevComponents.DotNetBar.ButtonX
        Me.pnlChart = New System.Windows.Forms.Panel
        Me.cbiAddToCM = New DevComponents.DotNetBar.CheckBoxItem
        CType(Me.BarStatusbar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panLeft.SuspendLayout()
        CType(Me.atDirectory, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.peUP.SuspendLayout()
        Me.SuspendLayout()
        '
        'BarStatusbar
        '
        Me.BarStatusbar.BarType = DevComponents.DotNetBar.eBarType.StatusBar
        Me.BarStatusbar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BarStatusbar.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.BarStatusbar.IsMaximized = False
        Me.BarStatusbar.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.liStatus, Me.cbiAddToCM})
        Me.BarStatusbar.Location = New System.Drawing.Point(0, 568)
        Me.BarStatusbar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.BarStatusbar.Name = "BarStatusbar"
        Me.BarStatusbar.Size = New System.Drawing.Size(944, 28)
        Me.BarStatusbar.Stretch = True
        Me.BarStatusbar.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.BarStatusbar.TabIndex = 3
        Me.BarStatusbar.TabStop = False
        '
        'liStatus
        '
        Me.liStatus.Name = "liStatus"
        Me.liStatus.Stretch = True
        '
        'Bar1
        '
        Me.Bar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Bar1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Bar1.IsMaximized = False
        Me.Bar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.biAnalyzeDrives, Me.biAnalyzeFolder, Me.biRescanBranch, Me.biOpenFolder, Me.biExploreFolder, Me.biUnit, Me.biExport, Me.biClose})
        Me.Bar1.Location = New System.Drawing.Point(0, 0)
        Me.Bar1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Bar1.Name = "Bar1"
        Me.Bar1.Size = New System.Drawing.Size(944, 53)
        Me.Bar1.Stretch = True
        Me.Bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Bar1.TabIndex = 4
        Me.Bar1.TabStop = False
        '
        'biAnalyzeDrives
        '
        Me.biAnalyzeDrives.AutoExpandOnClick = True
        Me.biAnalyzeDrives.BeginGroup = True
        Me.biAnalyzeDrives.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biAnalyzeDrives.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biAnalyzeDrives.Name = "biAnalyzeDrives"
        Me.biAnalyzeDrives.Symbol = DriveSymbolDefault
        Me.biAnalyzeDrives.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biAnalyzeDrives.Text = "Analyze Drives"
        '
        'biAnalyzeFolder
        '
        Me.biAnalyzeFolder.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biAnalyzeFolder.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biAnalyzeFolder.Name = "biAnalyzeFolder"
        Me.biAnalyzeFolder.Symbol = "59552"
        Me.biAnalyzeFolder.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biAnalyzeFolder.Text = "Analyze Folder"
        '
        'biRescanBranch
        '
        Me.biRescanBranch.BeginGroup = True
        Me.biRescanBranch.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biRescanBranch.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biRescanBranch.Name = "biRescanBranch"
        Me.biRescanBranch.Symbol = "58837"
        Me.biRescanBranch.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biRescanBranch.Text = "Rescan Branch"
        '
        'biOpenFolder
        '
        Me.biOpenFolder.BeginGroup = True
        Me.biOpenFolder.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biOpenFolder.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biOpenFolder.Name = "biOpenFolder"
        Me.biOpenFolder.Symbol = "58055"
        Me.biOpenFolder.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biOpenFolder.Text = "Open Folder"
        '
        'biExploreFolder
        '
        Me.biExploreFolder.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biExploreFolder.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biExploreFolder.Name = "biExploreFolder"
        Me.biExploreFolder.Symbol = "58056"
        Me.biExploreFolder.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biExploreFolder.Text = "Explore Folder"
        '
        'biUnit
        '
        Me.biUnit.AutoExpandOnClick = True
        Me.biUnit.BeginGroup = True
        Me.biUnit.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biUnit.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biUnit.Name = "biUnit"
        Me.biUnit.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.biUnitAuto, Me.biUnitGB, Me.biUnitMB, Me.biUnitKB, Me.biUnitBytes})
        Me.biUnit.Symbol = "58127"
        Me.biUnit.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biUnit.Text = "Unit"
        '
        'biUnitAuto
        '
        Me.biUnitAuto.Checked = True
        Me.biUnitAuto.Name = "biUnitAuto"
        Me.biUnitAuto.OptionGroup = "unit"
        Me.biUnitAuto.Symbol = "57703"
        Me.biUnitAuto.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biUnitAuto.Text = "Automatic"
        '
        'biUnitGB
        '
        Me.biUnitGB.Name = "biUnitGB"
        Me.biUnitGB.OptionGroup = "unit"
        Me.biUnitGB.Symbol = "58368"
        Me.biUnitGB.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biUnitGB.Text = "GB"
        '
        'biUnitMB
        '
        Me.biUnitMB.Name = "biUnitMB"
        Me.biUnitMB.OptionGroup = "unit"
        Me.biUnitMB.Symbol = "58369"
        Me.biUnitMB.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biUnitMB.Text = "MB"
        '
        'biUnitKB
        '
        Me.biUnitKB.Name = "biUnitKB"
        Me.biUnitKB.OptionGroup = "unit"
        Me.biUnitKB.Symbol = "58363"
        Me.biUnitKB.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biUnitKB.Text = "KB"
        '
        'biUnitBytes
        '
        Me.biUnitBytes.Name = "biUnitBytes"
        Me.biUnitBytes.OptionGroup = "unit"
        Me.biUnitBytes.Symbol = "58365"
        Me.biUnitBytes.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biUnitBytes.Text = "Bytes"
        '
        'biExport
        '
        Me.biExport.AutoExpandOnClick = True
        Me.biExport.BeginGroup = True
        Me.biExport.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biExport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biExport.Name = "biExport"
        Me.biExport.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.biExportToCSV, Me.biExportTreeStructureToTxt})
        Me.biExport.Symbol = "59536"
        Me.biExport.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biExport.Text = "Export"
        '
        'biExportToCSV
        '
        Me.biExportToCSV.Name = "biExportToCSV"
        Me.biExportToCSV.Symbol = "58834"
        Me.biExportToCSV.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biExportToCSV.Text = "Export to CSV"
        '
        'biExportTreeStructureToTxt
        '
        Me.biExportTreeStructureToTxt.Name = "biExportTreeStructureToTxt"
        Me.biExportTreeStructureToTxt.Symbol = "57700"
        Me.biExportTreeStructureToTxt.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biExportTreeStructureToTxt.Text = "Export Tree Structure to TXT"
        '
        'biClose
        '
        Me.biClose.BeginGroup = True
        Me.biClose.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biClose.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.biClose.Name = "biClose"
        Me.biClose.Symbol = "58825"
        Me.biClose.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.biClose.Text = "Close"
        '
        'panLeft
        '
        Me.panLeft.Controls.Add(Me.atDirectory)
        Me.panLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.panLeft.Location = New System.Drawing.Point(0, 53)
        Me.panLeft.Name = "panLeft"
        Me.panLeft.Size = New System.Drawing.Size(294, 515)
        Me.panLeft.TabIndex = 6
        '
        'atDirectory
        '
        Me.atDirectory.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.atDirectory.BackColor = System.Drawing.SystemColors.Window
        Me.atDirectory.BackgroundStyle.Class = "TreeBorderKey"
        Me.atDirectory.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.atDirectory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.atDirectory.ExpandButtonSize = New System.Drawing.Size(0, 0)
        Me.atDirectory.ExpandButtonType = DevComponents.AdvTree.eExpandButtonType.Triangle
        Me.atDirectory.LicenseKey = DotNetBarLicenseKey
        Me.atDirectory.Location = New System.Drawing.Point(0, 0)
        Me.atDirectory.Name = "atDirectory"
        Me.atDirectory.NodeHorizontalSpacing = 16
        Me.atDirectory.NodesConnector = Me.NodeConnector1
        Me.atDirectory.NodeSpacing = 10
        Me.atDirectory.NodeStyle = Me.ElementStyle1
        Me.atDirectory.NodeStyleSelected = Me.elementStyle3
        Me.atDirectory.PathSeparator = ";"
        Me.atDirectory.Size = New System.Drawing.Size(294, 515)
        Me.atDirectory.Styles.Add(Me.ElementStyle1)
        Me.atDirectory.Styles.Add(Me.elementStyle2)
        Me.atDirectory.Styles.Add(Me.elementStyle3)
        Me.atDirectory.TabIndex = 3
        '
        'NodeConnector1
        '
        Me.NodeConnector1.DashStyle = System.Drawing.Drawing2D.DashStyle.Custom
        Me.NodeConnector1.LineColor = System.Drawing.Color.Empty
        Me.NodeConnector1.LineWidth = 0
        '
        'ElementStyle1
        '
        Me.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.SystemColors.WindowText
        '
        'elementStyle3
        '
        Me.elementStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(217, Byte), Integer), CType(CType(108, Byte), Integer))
        Me.elementStyle3.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(217, Byte), Integer), CType(CType(108, Byte), Integer))
        Me.elementStyle3.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.elementStyle3.Name = "elementStyle3"
        '
        'elementStyle2
        '
        Me.elementStyle2.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.elementStyle2.Name = "elementStyle2"
        '
        'ExpandableSplitter1
        '
        Me.ExpandableSplitter1.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.ExpandableSplitter1.ExpandFillColor = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.ExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.ExpandLineColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ExpandableSplitter1.ExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.ExpandableSplitter1.GripDarkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ExpandableSplitter1.GripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.ExpandableSplitter1.GripLightColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExpandableSplitter1.GripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.ExpandableSplitter1.HotBackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(151, Byte), Integer), CType(CType(61, Byte), Integer))
        Me.ExpandableSplitter1.HotBackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.ExpandableSplitter1.HotBackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground2
        Me.ExpandableSplitter1.HotBackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
        Me.ExpandableSplitter1.HotExpandFillColor = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.HotExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.HotExpandLineColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ExpandableSplitter1.HotExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.ExpandableSplitter1.HotGripDarkColor = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.HotGripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.HotGripLightColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExpandableSplitter1.HotGripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.ExpandableSplitter1.Location = New System.Drawing.Point(294, 53)
        Me.ExpandableSplitter1.Name = "ExpandableSplitter1"
        Me.ExpandableSplitter1.Size = New System.Drawing.Size(3, 515)
        Me.ExpandableSplitter1.Style = DevComponents.DotNetBar.eSplitterStyle.Office2007
        Me.ExpandableSplitter1.TabIndex = 9
        Me.ExpandableSplitter1.TabStop = False
        '
        'peUP
        '
        Me.peUP.CanvasColor = System.Drawing.SystemColors.Control
        Me.peUP.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.peUP.Controls.Add(Me.btnxFolderUp)
        Me.peUP.DisabledBackColor = System.Drawing.Color.Empty
        Me.peUP.Dock = System.Windows.Forms.DockStyle.Top
        Me.peUP.Location = New System.Drawing.Point(297, 53)
        Me.peUP.Name = "peUP"
        Me.peUP.Size = New System.Drawing.Size(647, 28)
        Me.peUP.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.peUP.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.peUP.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.peUP.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.peUP.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.peUP.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.peUP.Style.GradientAngle = 90
        Me.peUP.TabIndex = 16
        '
        'btnxFolderUp
        '
        Me.btnxFolderUp.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnxFolderUp.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnxFolderUp.Location = New System.Drawing.Point(3, 3)
        Me.btnxFolderUp.Name = "btnxFolderUp"
        Me.btnxFolderUp.Size = New System.Drawing.Size(28, 22)
        Me.btnxFolderUp.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnxFolderUp.Symbol = "57523"
        Me.btnxFolderUp.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnxFolderUp.TabIndex = 2
        '
        'pnlChart
        '
        Me.pnlChart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlChart.Location = New System.Drawing.Point(297, 81)
        Me.pnlChart.Name = "pnlChart"
        Me.pnlChart.Size = New System.Drawing.Size(647, 487)
        Me.pnlChart.TabIndex = 17
        '
        'cbiAddToCM
        '
        Me.cbiAddToCM.Name = "cbiAddToCM"
        Me.cbiAddToCM.Text = "Add to Context Menu"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(944, 596)
        Me.Controls.Add(Me.pnlChart)
        Me.Controls.Add(Me.peUP)
        Me.Controls.Add(Me.ExpandableSplitter1)
        Me.Controls.Add(Me.panLeft)
        Me.Controls.Add(Me.Bar1)
        Me.Controls.Add(Me.BarStatusbar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Disk Analyzer"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.BarStatusbar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panLeft.ResumeLayout(False)
        CType(Me.atDirectory, System.ComponentModel.ISupportInitialize).EndInit()
        Me.peUP.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
