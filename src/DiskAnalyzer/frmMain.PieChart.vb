Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charts
Imports WMPCL.VolumeFilesystemScanner
Namespace DiskAnalyzer

Partial Public Class frmMain
    Inherits Form

    ' Store the complete scan results for filtering

    Private Sub PieChartInitialize()
        chartControl1 = New ChartControl() With {
            .LicenseKey = DotNetBarLicenseKey,
            .Size = New Size(300, 300), ' Default size
            .Dock = DockStyle.Fill
        }

        ' Create a PieChart and add it as a ChartContainer
        pieChart = New PieChart() With {
                .Name = "PieChart1",
                .MouseClickSliceAction = MouseClickSliceAction.Select
            }

        ' Legend text follows the system colour so it stays readable under the Windows theme.
        pieChart.Legend.ChartLegendItemVisualStyles.Default.TextColor = SystemColors.ControlText
        pieChart.Legend.ChartLegendItemVisualStyles.MouseOver.TextColor = SystemColors.ControlText

        ' Create the Chartseries for the first view
        chartSeries = New ChartSeries("Folder Sizes", SeriesType.Pie)


        ' Add the pie chart to the ChartPanel container of the ChartControl
        chartControl1.ChartPanel.ChartContainers.Add(pieChart)

        ' Add the ChartControl to the chart panel
        pnlChart.Controls.Add(chartControl1)

        ' Handlers are attached on each call, so calling PieChartInitialize twice would fire them
        ' twice.
        AddHandler chartControl1.PieSelectionChanged, AddressOf chartControl1_PieSelectionChanged
        AddHandler chartControl1.MouseClick, AddressOf chartControl1_MouseClick

        ' Initialize the context menu
        InitPieContextMenu()

    End Sub

    Private Sub InitPieContextMenu()
        ' This guard makes repeated calls add no second menu bar.
        If _pieContextMenuBar IsNot Nothing Then Return

        _pieContextMenuBar = New ContextMenuBar() With {
        .Style = eDotNetBarStyle.OfficeMobile2014,
        .Font = WMPCL.FormSetting.GetNewFont(Font) ' Inherit global font
      }
        _pieContextRoot = New ButtonItem() With {.Name = "biPieContextRoot"}
        _pieContextMenuBar.Items.Add(_pieContextRoot)


        Controls.Add(_pieContextMenuBar)
        _pieContextMenuBar.BringToFront()
    End Sub


    Private Sub ShowPieContextMenuIfAny()
        If _pieContextRoot Is Nothing Then Return ' nothing to show

        ' Rescan is recomputed after the shared update, so it is enabled when either the clicked
        ' slice or the tree selection can be rescanned.
        UpdateContextButtonsEnabled() ' do this just in case this function is called with pieChartTag currently Nothing

        biRescanBranch.Enabled = CanRescanPieSlice(pieChartTag) OrElse CanRescanBranch(atDirectory.SelectedNode)

        ' The menu is rebuilt on every popup, so items from the previous one are dropped.
        _pieContextRoot.SubItems.Clear()

        ' Add action items that are visible
        Dim actionButtons() As ButtonItem = {biOpenFolder, biExploreFolder, biRescanBranch}
        For Each btn In actionButtons
            If btn Is Nothing Then Continue For
            ' Hidden or disabled actions are left out entirely rather than shown greyed.
            If Not btn.Visible OrElse Not btn.Enabled Then Continue For
            ' The menu gets copies, so the size reset and tooltip change below only affect the
            ' menu entries.
            Dim copied = TryCast(btn.Copy(), ButtonItem)
            If copied Is Nothing Then Continue For

            copied.ResetFixedSize()
            copied.Tooltip = ""
            _pieContextRoot.SubItems.Add(copied)
        Next

        ' Show the menu only if we have items to show
        If _pieContextRoot.SubItems.Count > 0 Then
            ' Control.MousePosition is in screen coordinates.
            _pieContextRoot.PopupMenu(Control.MousePosition)
        End If
    End Sub

    Private Sub UpdateChartWithSeries(pieChart As PieChart, points As List(Of PieSeriesPoint))
        ' Clearing first keeps exactly one series on the chart.
        pieChart.ChartSeries.Clear()

        Dim pieSeries As New PieSeries() With {
        .Name = "Disk Analysis"
    }

        For Each pt In points
            pieSeries.SeriesPoints.Add(pt)
        Next

        ' Apply explicit slice colors with forced contrasting colors
        For i As Integer = 0 To pieSeries.SeriesPoints.Count - 1
            ' The loop index is the palette index, so the incoming point order decides each
            ' slice's colour.
            ApplyPieSliceContrastStyling(pieSeries.SeriesPoints(i), pieChart, i)
        Next

        pieChart.ChartSeries.Add(pieSeries)
    End Sub

    Private Shared Function ContrastingTextColorAndLuminance(fill As Color, ByRef luminance As Single) As Color
        Dim r As Double = fill.R / 255.0R
        Dim g As Double = fill.G / 255.0R
        Dim b As Double = fill.B / 255.0R

        ' sRGB channel linearisation from the WCAG relative-luminance formula. Values at or below
        ' 0.03928 are divided by 12.92; the rest use ((c + 0.055) / 1.055) ^ 2.4. For mid grey
        ' 128, c = 0.502 becomes about 0.216.
        r = If(r <= 0.03928F, r / 12.92F, CSng(((r + 0.055F) / 1.055F) ^ 2.4))
        g = If(g <= 0.03928F, g / 12.92F, CSng(((g + 0.055F) / 1.055F) ^ 2.4))
        b = If(b <= 0.03928F, b / 12.92F, CSng(((b + 0.055F) / 1.055F) ^ 2.4))

        ' Rec. 709 weights, so green dominates. White gives 1.0 and black text; pure red gives
        ' 0.2126 and white text.
        luminance = CSng((0.2126F * r + 0.7152F * g + 0.0722F * b))

        ' This 0.45 threshold is repeated in the inner label backgrounds below, so change them
        ' together.
        Return If(luminance > 0.45F, Color.Black, Color.White)
    End Function

    Private Shared Sub ApplyPieSliceContrastStyling(pt As PieSeriesPoint, pieChart As PieChart, paletteIndex As Integer)

        ' Force a solid fill for each slice (no gradients/stacked styles)
        Dim fill = pieChart.GetPaletteColor(paletteIndex)
        ' A solid fill makes the contrast calculation below match the colour actually drawn.
        pt.SliceVisualStyles.Default.Background = New Style.Background(fill)

        ' Make the hover highlight more visible while keeping the fixed slice color.
        Dim hover = Color.FromArgb(220, fill)
        pt.SliceVisualStyles.MouseOver.Background = New Style.Background(hover)

        ' Always compute contrast text color based on the actual rendered fill
        Dim defaultLum As Single
        Dim defaultText = ContrastingTextColorAndLuminance(fill, defaultLum)

        Dim hoverLum As Single
        ' Alpha is forced back to 255, so the luminance uses only the RGB channels, which are the
        ' same as fill's.
        Dim hoverText = ContrastingTextColorAndLuminance(Color.FromArgb(255, hover.R, hover.G, hover.B), hoverLum)

        ' Default text
        pt.SliceVisualStyles.Default.SliceInnerLabelStyle.TextColor = defaultText
        pt.SliceVisualStyles.MouseOver.SliceInnerLabelStyle.TextColor = hoverText

        ' Add a subtle background to inner labels when needed.
        Dim innerDefaultBg As Color = If(defaultLum > 0.45F, Color.FromArgb(110, 255, 255, 255), Color.FromArgb(110, 0, 0, 0))
        Dim innerHoverBg As Color = If(hoverLum > 0.45F, Color.FromArgb(110, 255, 255, 255), Color.FromArgb(110, 0, 0, 0))

        pt.SliceVisualStyles.Default.SliceInnerLabelStyle.Background = New Style.Background(innerDefaultBg)
        pt.SliceVisualStyles.MouseOver.SliceInnerLabelStyle.Background = New Style.Background(innerHoverBg)

        ' Always make outer label blend to background, with a very light background and thin border
        Dim outerTextColor As Color = SystemColors.ControlText
        Dim outerBg As Color = Color.FromArgb(252, 252, 252) ' very light gray background
        Dim outerBorderColor As Color = Color.FromArgb(180, 90, 90, 90) ' subtle gray border

        Dim outerDefault As Style.SliceOuterLabelVisualStyle = pt.SliceVisualStyles.Default.SliceOuterLabelStyle
        outerDefault.TextColor = outerTextColor
        outerDefault.Background = New Style.Background(outerBg)
        outerDefault.Border.LineWidth = 1
        outerDefault.Border.LinePattern = Style.LinePattern.Solid
        outerDefault.Border.LineColor = outerBorderColor
        outerDefault.Padding = New Style.Padding(2)

        Dim outerHover As Style.SliceOuterLabelVisualStyle = pt.SliceVisualStyles.MouseOver.SliceOuterLabelStyle
        outerHover.TextColor = outerTextColor
        outerHover.Background = New Style.Background(outerBg)
        outerHover.Border.LineWidth = 1
        outerHover.Border.LinePattern = Style.LinePattern.Solid
        outerHover.Border.LineColor = outerBorderColor
        outerHover.Padding = New Style.Padding(2)

        ' Keep the legend readable.
        pt.LegendItem.ChartLegendItemVisualStyles.Default.TextColor = outerTextColor
        pt.LegendItem.ChartLegendItemVisualStyles.MouseOver.TextColor = outerTextColor
    End Sub

    ''' <summary>
    ''' Only positive sizes are added; missing or zero sizes are skipped. Existing keys are
    ''' overwritten.
    ''' </summary>
    Private Sub UpdatePieChartDataForNode(node As Node, folderSizes As Dictionary(Of String, Long))
        Dim size As Long = 0
        Dim path As String = TryCast(node.Tag, String)
        If path IsNot Nothing AndAlso Not IsFilesNode(node) Then
            ' Add this node if it has a valid size
            If folderSizes.TryGetValue(path, size) AndAlso size > 0 Then
                pieChartData(path) = size
            End If
        End If
        ' Recurse into children if they're not loading nodes and not FilesNode
        For Each child As Node In node.Nodes
            ' Files nodes and children still holding the strLoading placeholder are not descended
            ' into, since their sizes are not known yet.
            If Not IsFilesNode(child) Then
                Dim isLoading As Boolean = False
                For Each grandChild As Node In child.Nodes
                    ' Object.Equals also copes with a Nothing Text.
                    If Object.Equals(grandChild.Text, strLoading) Then
                        isLoading = True
                        Exit For
                    End If
                Next
                If Not isLoading Then
                    UpdatePieChartDataForNode(child, folderSizes)
                End If
            End If
        Next
    End Sub

    Private Function SliceToNode(sliceOrdinalValue As Integer) As Node
        Dim n As Node = Nothing
        ' With nothing selected, the first root is used. On an empty tree n stays Nothing and the
        ' method returns Nothing.
        If atDirectory.SelectedNode Is Nothing Then
            ' starting folder
            Try
                n = atDirectory.Nodes(0)
            Catch ex As Exception

            End Try
        Else
            n = atDirectory.SelectedNode
        End If

        Try
            If IsFilesNode(n) Then
                If sliceOrdinalValue >= 0 AndAlso sliceOrdinalValue < n.Nodes.Count Then
                    ' For a files node the ordinal walks forward through siblings; ordinal 0
                    ' leaves n unchanged.
                    For i = 1 To sliceOrdinalValue
                        n = n.NextNode
                    Next
                End If
            Else
                ' An ordinal out of range returns the selected node itself rather than a child.
                If sliceOrdinalValue >= 0 AndAlso sliceOrdinalValue < n.Nodes.Count Then
                    n = n.Nodes(sliceOrdinalValue)
                End If
            End If
        Catch ex As Exception

        End Try
        Return n
    End Function

    ''' <summary>
    ''' Depth-first, pre-order search where the first match wins. Comparison is on Tag text, exact
    ''' and case-sensitive, and it walks the whole tree on each call.
    ''' </summary>
    Private Function FindNodeByPath(ByVal nodes As NodeCollection, ByVal path As String) As Node
        Dim found As Node = Nothing
        For Each node As DevComponents.AdvTree.Node In nodes
            If Object.Equals(node.Tag?.ToString, path) Then
                Return node
            End If
            If node.Nodes.Count > 0 Then
                found = FindNodeByPath(node.Nodes, path)
                If found IsNot Nothing Then
                    Return found
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub ExpandParentNodes(ByVal node As Node)
        ' Every ancestor up to the root is expanded, with its icon synced, before EnsureVisible so
        ' the node can actually be scrolled into view.
        Dim currentNode As Node = node.Parent
        While currentNode IsNot Nothing
            currentNode.Expanded = True
            SyncFolderNodeIconForExpandState(currentNode)
            currentNode = currentNode.Parent
        End While
        node.EnsureVisible()
    End Sub

    Private Sub TriggerPieSelectionChangedEvent(psp As PieSeriesPoint)
        Try
            ' Ensure PieSelectionChanged event is triggered
            Dim selectedPoints As New List(Of PieSeriesPoint) From {psp}

            If selectedPoints?.Count > 0 Then
                Dim selectedPoint = selectedPoints(0)

                pieChartTag = selectedPoint.Tag?.ToString

                ' if this is highlight of middle or outer ring must set scanNode so that tree
                ' selection is synched (chart now doing middle ring and outer ring)
                If Not String.IsNullOrEmpty(RemoveFilesFromPath(pieChartTag)) Then
                    scanNode = FindNodeByPath(atDirectory.Nodes, pieChartTag)
                End If

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub chartControl1_MouseClick(sender As Object, e As MouseEventArgs)
        'Only RIGHT click goes on
        If e.Button <> MouseButtons.Right Then Return

        ' This is set on every right click, including clicks that miss a slice.
        isMenuFromPieChart = True

        ' Resolve the clicked slice ONCE and keep state consistent:
        ' - pieChartTag is used for enable/disable logic (Rescan Pie Slice, etc.)
        ' - _PieSelectedNode drives Open/Explore actions
        Dim psp As PieSeriesPoint = If(pieChart Is Nothing, Nothing, pieChart.GetPspFromPoint(e.Location))
        ' A click off any slice clears both fields, so menu actions never use a stale slice.
        If psp Is Nothing Then
            _PieSelectedNode = Nothing
            pieChartTag = Nothing
        Else
            pieChartTag = psp.Tag?.ToString
            Dim resolvedPath As String = ResolveEffectivePath(Nothing, pieChartTag, False)
            ' Only a Nothing path skips the lookup; any string, empty or not, is searched for.
            _PieSelectedNode = If(Not Object.Equals(resolvedPath, Nothing), FindNodeByPath(atDirectory.Nodes, resolvedPath), Nothing)
        End If

        ShowPieContextMenuIfAny()
    End Sub

    Public Function IsValidAndExists(path As String) As Boolean
        Try
            ' A Nothing or malformed path throws here and ends up as False.
            Dim fullPath As String = IO.Path.GetFullPath(path) ' Throws if path is invalid format
            Return IO.File.Exists(fullPath) OrElse IO.Directory.Exists(fullPath)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' path must not be Nothing, because EndsWith is called on it directly.
    ''' </summary>
    Public Function RemoveFilesFromPath(path As String) As String
        If path.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
            ' 7 is the length of "[Files]".
            path = path.Substring(0, path.Length - 7) ' Remove last 7 characters
        End If
        Return path
    End Function

    ''' <summary>
    ''' True for the path of a folder directly inside parentPath, or for parentPath's own
    ''' "[Files]" entry; a child folder's "[Files]" entry is not a direct child.
    ''' </summary>
    Private Shared Function IsDirectChildOrFilesNode(key As String, parentPath As String) As Boolean
        If key.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
            Return String.Equals(key, parentPath & "[Files]", StringComparison.OrdinalIgnoreCase)
        End If
        Return String.Equals(IO.Path.GetDirectoryName(key), parentPath, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ComputePieChartPoints(selectedNode As Node, selectedNodePath As String) As List(Of PieSeriesPoint)
        Dim newPoints As New List(Of PieSeriesPoint)

        ' Clean existing pieChartData first
        If selectedNode Is Nothing OrElse String.IsNullOrEmpty(selectedNodePath) Then
            Return newPoints
        End If

        ' Remove any children that are not direct children of the selected path
        Dim keysToRemove = pieChartData.ToArray().
                                   Where(Function(kvp) Not IsDirectChildOrFilesNode(kvp.Key, selectedNodePath)).
                                   Select(Function(kvp) kvp.Key).ToList()

        Dim value As Long
        For Each key In keysToRemove
            pieChartData.TryRemove(key, value)
        Next

        ' At the root of a drive, or for a path without a separator, populate pieChartData from the folder sizes
        If IsRootPath(selectedNodePath) OrElse Not selectedNodePath.Contains(IO.Path.DirectorySeparatorChar) Then
            If _currentAllNodes IsNot Nothing AndAlso _currentFolderSizes IsNot Nothing Then
                Dim filteredFolderSizes = GetImmediateChildrenForPath(selectedNodePath, _currentFolderSizes)
                For Each kvp In filteredFolderSizes
                    pieChartData(kvp.Key) = kvp.Value
                Next
            End If
        End If

        ' Get all direct children 
        ' Identify direct children and add to the pieChartData
        Dim allDirectChildren = pieChartData.Where(Function(kvp) IsDirectChildOrFilesNode(kvp.Key, selectedNodePath)).ToList()

        ' If we have no direct children from pieChartData, try to populate from current file system
        If allDirectChildren.Count = 0 AndAlso _currentAllNodes IsNot Nothing AndAlso _currentFolderSizes IsNot Nothing Then
            ' Filter folder sizes to only immediate children of the selected path
            Dim filteredFolderSizes = GetImmediateChildrenForPath(selectedNodePath, _currentFolderSizes)
            ' This is a fallback when nothing matched. Entries are also written back so the next
            ' call finds them in pieChartData.
            For Each kvp In filteredFolderSizes
                allDirectChildren.Add(kvp)
                pieChartData(kvp.Key) = kvp.Value ' Add to pieChartData
            Next
        End If

        '         lets sort by size
        ' Largest first, so the biggest slice gets palette colour 0.
        Dim allDirectChildrenBySize = (From kvp In allDirectChildren Order By kvp.Value Descending).ToList

        ' Now scale
        Dim maxVal As Double = ComputePieChartYScale(allDirectChildrenBySize.Select(Function(kvp) kvp.Value))

        ' just to build newPoints to feed the pie chart, scaling the values which are being dumped into pie chart.
        For Each kvp In allDirectChildrenBySize

            ' Display logic for label
            Dim displayLabel As String
            If kvp.Key.EndsWith("[Files]") Then
                displayLabel = FilesLabel()
            Else
                ' The selected path prefix and leading separators are stripped, then the last
                ' segment is kept. Selected "C:\Data" with key "C:\Data\Logs" gives "Logs".
                displayLabel = IO.Path.GetFileName(kvp.Key.Substring(selectedNodePath.Length).TrimStart(IO.Path.DirectorySeparatorChar))
            End If

            Dim sizeLabel = FormatSize(kvp.Value)
            ' Only the slice value is scaled; the label keeps the real size from FormatSize.
            Dim displayValue = ScalePieChartYValue(kvp.Value, maxVal)

            ' The full key is stored in Tag, and the click and selection handlers read it back to
            ' find the tree node.
            Dim point As New PieSeriesPoint($"{displayLabel} ({sizeLabel})", displayValue) With {
                .Tag = kvp.Key
            }
            newPoints.Add(point)
        Next

        Return newPoints
    End Function

End Class

End Namespace
