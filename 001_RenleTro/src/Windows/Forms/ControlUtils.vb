' Builds copies of WinForms controls and menu items by creating a new instance of the same type
' and setting its properties from the source one by one. CloneControl and CloneToolStripItem
' choose what to build from the exact runtime type name, and both throw for any type they do not
' handle. Both first call a shared copier for the common Control or ToolStripItem properties, then
' add type-specific ones. Menus are cloned in three levels: CloneControl hands a MenuStrip to
' CloneMenuStrip, which clones each top item through CloneToolStripItem, which recurses into
' drop-down items. FindDescendant looks up a nested control by name.
Imports System.Runtime.CompilerServices

Namespace Windows.Forms
<HideModuleName()> _
Public Module ControlUtils
    ''' <summary>Copy properties shared by Control objects from a source to a destination</summary>
    ''' <param name="srcCtrl">Source control object</param>
    ''' <param name="dstCtrl">Destination control object</param>
    ''' <param name="nameSuffix">Name of the class instance relative to the source object</param>
    Sub CopyControlProperties(ByVal srcCtrl As Control, ByVal dstCtrl As Control, ByVal nameSuffix As String)
        dstCtrl.AllowDrop = srcCtrl.AllowDrop
        dstCtrl.Anchor = srcCtrl.Anchor
        dstCtrl.AutoSize = srcCtrl.AutoSize
        dstCtrl.AutoScrollOffset = srcCtrl.AutoScrollOffset
        dstCtrl.BackColor = srcCtrl.BackColor
        dstCtrl.BackgroundImage = srcCtrl.BackgroundImage
        dstCtrl.BackgroundImageLayout = srcCtrl.BackgroundImageLayout
        dstCtrl.CausesValidation = srcCtrl.CausesValidation
        dstCtrl.Dock = srcCtrl.Dock
        dstCtrl.Enabled = srcCtrl.Enabled
        dstCtrl.Font = srcCtrl.Font
        dstCtrl.ForeColor = srcCtrl.ForeColor
        dstCtrl.Location = srcCtrl.Location
        dstCtrl.Margin = srcCtrl.Margin
        dstCtrl.MaximumSize = srcCtrl.MaximumSize
        dstCtrl.MinimumSize = srcCtrl.MinimumSize
        ' The only property changed on the way: the suffix is joined with an underscore, so source
        ' "btnSave" with suffix "2" gives "btnSave_2". This keeps sibling copies distinguishable,
        ' and FindDescendant can then reach them by that name.
        dstCtrl.Name = srcCtrl.Name & "_" & nameSuffix
        dstCtrl.Padding = srcCtrl.Padding
        dstCtrl.RightToLeft = srcCtrl.RightToLeft
        dstCtrl.Size = srcCtrl.Size
        dstCtrl.TabIndex = srcCtrl.TabIndex
        dstCtrl.TabStop = srcCtrl.TabStop
        dstCtrl.Tag = srcCtrl.Tag
        dstCtrl.Text = srcCtrl.Text
        dstCtrl.UseWaitCursor = srcCtrl.UseWaitCursor
        dstCtrl.Visible = srcCtrl.Visible
    End Sub
    ''' <summary>Clone a Control object</summary>
    ''' <param name="srcCtrl">Object to clone</param>
    ''' <param name="nameSuffix">Suffix which distinguishes the clone from the source</param>
    ''' <param name="cloneChildren">Specifies whether child elements should also be cloned</param>
    Public Function CloneControl(ByVal srcCtrl As Control, ByVal nameSuffix As String, ByVal cloneChildren As Boolean) As Control
        ' This stays Nothing only until one of the Select branches assigns it. Case Else throws,
        ' so a Nothing value is never returned.
        Dim clone As Control = Nothing

        ' This matches the simple type name exactly, so a class derived from Label or Panel does
        ' not match its base case. It falls through to Case Else and throws.
        Select Case srcCtrl.GetType.Name
            Case "Label"
                ' A Label-specific reference to the source is needed to read the properties that
                ' Control does not expose. The common properties are copied before the
                ' label-specific ones.
                Dim lblClone As New Label, srcLabel As Label = srcCtrl
                CopyControlProperties(srcCtrl, lblClone, nameSuffix)
                lblClone.AutoEllipsis = srcLabel.AutoEllipsis
                lblClone.BorderStyle = srcLabel.BorderStyle
                lblClone.FlatStyle = srcLabel.FlatStyle
                lblClone.TextAlign = srcLabel.TextAlign
                lblClone.UseMnemonic = srcLabel.UseMnemonic
                clone = lblClone
            Case "CheckBox"
                Dim cbxClone As New CheckBox, srcCheckBox As CheckBox = srcCtrl
                CopyControlProperties(srcCtrl, cbxClone, nameSuffix)
                cbxClone.Appearance = srcCheckBox.Appearance
                cbxClone.AutoCheck = srcCheckBox.AutoCheck
                cbxClone.AutoEllipsis = srcCheckBox.AutoEllipsis
                cbxClone.CheckAlign = srcCheckBox.CheckAlign
                cbxClone.Checked = srcCheckBox.Checked
                ' CheckState is set after Checked, so it has the final say. An Indeterminate
                ' source stays Indeterminate instead of becoming plain Checked.
                cbxClone.CheckState = srcCheckBox.CheckState
                cbxClone.FlatStyle = srcCheckBox.FlatStyle
                cbxClone.TextAlign = srcCheckBox.TextAlign
                cbxClone.TextImageRelation = srcCheckBox.TextImageRelation
                cbxClone.ThreeState = srcCheckBox.ThreeState
                cbxClone.UseMnemonic = srcCheckBox.UseMnemonic
                cbxClone.UseVisualStyleBackColor = srcCheckBox.UseVisualStyleBackColor
                clone = cbxClone
            Case "DataGridView"
                Dim dgvClone As New DataGridView, srcGrid As DataGridView = srcCtrl
                CopyControlProperties(srcCtrl, dgvClone, nameSuffix)
                dgvClone.AllowUserToAddRows = srcGrid.AllowUserToAddRows
                dgvClone.AllowUserToDeleteRows = srcGrid.AllowUserToDeleteRows
                dgvClone.AllowUserToOrderColumns = srcGrid.AllowUserToOrderColumns
                dgvClone.AllowUserToResizeColumns = srcGrid.AllowUserToResizeColumns
                dgvClone.AllowUserToResizeRows = srcGrid.AllowUserToResizeRows
                dgvClone.AlternatingRowsDefaultCellStyle = srcGrid.AlternatingRowsDefaultCellStyle
                dgvClone.AutoGenerateColumns = srcGrid.AutoGenerateColumns
                dgvClone.AutoSizeColumnsMode = srcGrid.AutoSizeColumnsMode
                dgvClone.AutoSizeRowsMode = srcGrid.AutoSizeRowsMode
                dgvClone.BackgroundColor = srcGrid.BackgroundColor
                dgvClone.BorderStyle = srcGrid.BorderStyle
                dgvClone.CellBorderStyle = srcGrid.CellBorderStyle
                dgvClone.ClipboardCopyMode = srcGrid.ClipboardCopyMode
                dgvClone.ColumnHeadersBorderStyle = srcGrid.ColumnHeadersBorderStyle
                dgvClone.ColumnHeadersDefaultCellStyle = srcGrid.ColumnHeadersDefaultCellStyle
                dgvClone.ColumnHeadersHeight = srcGrid.ColumnHeadersHeight
                dgvClone.ColumnHeadersHeightSizeMode = srcGrid.ColumnHeadersHeightSizeMode
                dgvClone.ColumnHeadersVisible = srcGrid.ColumnHeadersVisible
                ' Each source column is cloned, not shared, because a column object can belong to
                ' only one grid. The clones are added in source order, so column indexes line up
                ' with the source.
                For Each srcCol As DataGridViewColumn In srcGrid.Columns
                    dgvClone.Columns.Add(TryCast(srcCol.Clone, DataGridViewColumn))
                Next
                dgvClone.EditMode = srcGrid.EditMode
                dgvClone.EnableHeadersVisualStyles = srcGrid.EnableHeadersVisualStyles
                dgvClone.GridColor = srcGrid.GridColor
                dgvClone.HorizontalScrollingOffset = srcGrid.HorizontalScrollingOffset
                dgvClone.MultiSelect = srcGrid.MultiSelect
                dgvClone.ReadOnly = srcGrid.ReadOnly
                ' Only the number of rows is reproduced. The shown code copies no cell values, so
                ' the clone gets that many rows with empty cells.
                dgvClone.RowCount = srcGrid.RowCount
                dgvClone.RowHeadersBorderStyle = srcGrid.RowHeadersBorderStyle
                dgvClone.RowHeadersDefaultCellStyle = srcGrid.RowHeadersDefaultCellStyle
                dgvClone.RowHeadersVisible = srcGrid.RowHeadersVisible
                dgvClone.RowHeadersWidth = srcGrid.RowHeadersWidth
                dgvClone.RowHeadersWidthSizeMode = srcGrid.RowHeadersWidthSizeMode
                dgvClone.RowsDefaultCellStyle = srcGrid.RowsDefaultCellStyle
                dgvClone.RowTemplate = srcGrid.RowTemplate
                dgvClone.ScrollBars = srcGrid.ScrollBars
                dgvClone.SelectionMode = srcGrid.SelectionMode
                dgvClone.ShowCellErrors = srcGrid.ShowCellErrors
                dgvClone.ShowCellToolTips = srcGrid.ShowCellToolTips
                dgvClone.ShowEditingIcon = srcGrid.ShowEditingIcon
                dgvClone.ShowRowErrors = srcGrid.ShowRowErrors
                dgvClone.StandardTab = srcGrid.StandardTab
                dgvClone.TopLeftHeaderCell = srcGrid.TopLeftHeaderCell
                dgvClone.VirtualMode = srcGrid.VirtualMode

                clone = dgvClone
                ' A grid's own Controls collection is not walked. Anything it contains that this
                ' Select does not handle would otherwise throw. Because the parameter is ByVal,
                ' this affects only this call, and sibling controls of the grid are still cloned.
                cloneChildren = False
            Case "GroupBox"
                ' GroupBox gets only the common properties. Its child controls are added by the
                ' recursion below when cloneChildren is True.
                Dim gbxClone As New GroupBox
                CopyControlProperties(srcCtrl, gbxClone, nameSuffix)
                clone = gbxClone
            Case "Panel"
                Dim pnlClone As New Panel, srcPanel As Panel = srcCtrl
                CopyControlProperties(srcCtrl, pnlClone, nameSuffix)
                pnlClone.BorderStyle = srcPanel.BorderStyle
                clone = pnlClone
            Case "MenuStrip"
                Dim srcMenuStrip As MenuStrip = srcCtrl
                ' The MenuStrip branch builds its items through CloneMenuStrip rather than through
                ' the child-control loop below.
                clone = CloneMenuStrip(srcMenuStrip, nameSuffix)
            Case Else
                ' The type and name are written to the console before the exception, because the
                ' ArgumentException carries no message of its own.
                Console.WriteLine(srcCtrl.GetType.Name)
                Console.WriteLine(srcCtrl.Name)
                Throw New System.ArgumentException
        End Select

        ' Recursion goes depth-first through the source's child controls and passes the same
        ' suffix down. For example, a Panel "pnl" holding a Label "lbl", with suffix "x", gives
        ' "pnl_x" containing "lbl_x". An unsupported child anywhere in the tree aborts the whole
        ' clone with that child's exception.
        If cloneChildren Then
            For Each srcChildCtrl As Control In srcCtrl.Controls
                Dim dstChildCtrl As Control = CloneControl(srcChildCtrl, nameSuffix, cloneChildren)
                If dstChildCtrl IsNot Nothing Then clone.Controls.Add(dstChildCtrl)
            Next
        End If

        Return clone
    End Function
    ''' <summary>Copy properties shared by ToolStripItem objects from a source to a destination</summary>
    ''' <param name="srcTSI">Source </param>
    Sub CopyToolStripItemProperties(ByVal srcTSI As ToolStripItem, ByVal dstTSI As ToolStripItem, ByVal nameSuffix As String)
        ' Properties are copied in this fixed order. Visible is assigned last.
        dstTSI.Alignment = srcTSI.Alignment
        dstTSI.AllowDrop = srcTSI.AllowDrop
        dstTSI.Anchor = srcTSI.Anchor
        dstTSI.AutoSize = srcTSI.AutoSize
        dstTSI.AutoToolTip = srcTSI.AutoToolTip
        dstTSI.Available = srcTSI.Available
        dstTSI.BackColor = srcTSI.BackColor
        dstTSI.BackgroundImage = srcTSI.BackgroundImage
        dstTSI.BackgroundImageLayout = srcTSI.BackgroundImageLayout
        dstTSI.DisplayStyle = srcTSI.DisplayStyle
        dstTSI.Dock = srcTSI.Dock
        dstTSI.DoubleClickEnabled = srcTSI.DoubleClickEnabled
        dstTSI.Enabled = srcTSI.Enabled
        dstTSI.Font = srcTSI.Font
        dstTSI.ForeColor = srcTSI.ForeColor
        dstTSI.Image = srcTSI.Image
        dstTSI.ImageAlign = srcTSI.ImageAlign
        dstTSI.ImageIndex = srcTSI.ImageIndex
        dstTSI.ImageKey = srcTSI.ImageKey
        dstTSI.ImageScaling = srcTSI.ImageScaling
        dstTSI.ImageTransparentColor = srcTSI.ImageTransparentColor
        dstTSI.Margin = srcTSI.Margin
        dstTSI.MergeAction = srcTSI.MergeAction
        dstTSI.MergeIndex = srcTSI.MergeIndex
        ' Items are renamed the same way as controls: source name, an underscore, then the suffix.
        dstTSI.Name = srcTSI.Name & "_" & nameSuffix
        dstTSI.Overflow = srcTSI.Overflow
        dstTSI.Padding = srcTSI.Padding
        dstTSI.RightToLeft = srcTSI.RightToLeft
        dstTSI.RightToLeftAutoMirrorImage = srcTSI.RightToLeftAutoMirrorImage
        dstTSI.Size = srcTSI.Size
        dstTSI.Tag = srcTSI.Tag
        dstTSI.Text = srcTSI.Text
        dstTSI.TextAlign = srcTSI.TextAlign
        dstTSI.TextDirection = srcTSI.TextDirection
        dstTSI.TextImageRelation = srcTSI.TextImageRelation
        dstTSI.ToolTipText = srcTSI.ToolTipText
        dstTSI.Visible = srcTSI.Visible
    End Sub
    ''' <summary>Clone a ToolStripItem</summary>
    ''' <param name="srcTSI">Object to clone</param>
    ''' <param name="nameSuffix">Suffix which distinguishes the clone from the source</param>
    Public Function CloneToolStripItem(ByVal srcTSI As ToolStripItem, ByVal nameSuffix As String) As ToolStripItem
        Dim clone As ToolStripItem

        ' As in CloneControl, only these exact type names are handled. Text boxes, combo boxes and
        ' derived item classes all reach Case Else.
        Select Case srcTSI.GetType.Name
            Case "ToolStripButton"
                ' The constructor already receives the text, and the shared copier assigns Text
                ' again along with the rest.
                Dim dstTSB As New ToolStripButton(srcTSI.Text)
                CopyToolStripItemProperties(srcTSI, dstTSB, nameSuffix)
                clone = dstTSB
            Case "ToolStripLabel"
                Dim dstTSL As New ToolStripLabel(srcTSI.Text)
                CopyToolStripItemProperties(srcTSI, dstTSL, nameSuffix)
                clone = dstTSL
            Case "ToolStripSeparator"
                Dim dstTSSep As New ToolStripSeparator()
                CopyToolStripItemProperties(srcTSI, dstTSSep, nameSuffix)
                clone = dstTSSep
            Case "ToolStripMenuItem"
                Dim dstTSMI As New ToolStripMenuItem(srcTSI.Text)
                Dim cloneTSMI As ToolStripItem
                CopyToolStripItemProperties(srcTSI, dstTSMI, nameSuffix)
                ' The source is cast only after its common properties are copied. The cast is
                ' needed to reach DropDownItems and the check and shortcut settings.
                Dim srcTSMI As ToolStripMenuItem = srcTSI
                ' Children are cloned recursively and appended in source order, so nested submenus
                ' are rebuilt to any depth with the same suffix.
                For Each childTSI As ToolStripItem In srcTSMI.DropDownItems
                    cloneTSMI = CloneToolStripItem(childTSI, nameSuffix)
                    If cloneTSMI IsNot Nothing Then
                        dstTSMI.DropDownItems.Add(cloneTSMI)
                        ' A drop-down item's Visible reads False while its drop-down is closed, so
                        ' the copied value would hide the copy; the source's Available value is
                        ' applied after being added.
                        cloneTSMI.Available = childTSI.Available
                    End If
                Next
                dstTSMI.Checked = srcTSMI.Checked
                dstTSMI.CheckOnClick = srcTSMI.CheckOnClick
                ' CheckState is set after Checked, so an Indeterminate state on the source
                ' survives the copy.
                dstTSMI.CheckState = srcTSMI.CheckState
                dstTSMI.DropDownDirection = srcTSMI.DropDownDirection
                dstTSMI.ShortcutKeyDisplayString = srcTSMI.ShortcutKeyDisplayString
                dstTSMI.ShortcutKeys = srcTSMI.ShortcutKeys
                dstTSMI.ShowShortcutKeys = srcTSMI.ShowShortcutKeys
                clone = dstTSMI
            Case Else
                Console.WriteLine(srcTSI.GetType.Name)
                Console.WriteLine(srcTSI.Name)
                Throw New System.ArgumentException
        End Select
        Return clone
    End Function
    ''' <summary>
    ''' Copies the strip's common and strip-specific properties, then rebuilds its items. This
    ''' function is called both from CloneControl and directly.
    ''' </summary>
    Public Function CloneMenuStrip(ByVal srcMenuStrip As MenuStrip, ByVal nameSuffix As String) As MenuStrip
        Dim clone As MenuStrip
        ' A missing strip yields Nothing instead of throwing. That is the only path in this module
        ' that returns Nothing.
        If (srcMenuStrip Is Nothing) Then Return Nothing

        clone = New MenuStrip()
        CopyControlProperties(srcMenuStrip, clone, nameSuffix)
        clone.AllowItemReorder = srcMenuStrip.AllowItemReorder
        clone.AllowMerge = srcMenuStrip.AllowMerge
        ' The context menus are deliberately cleared rather than copied, so the clone has none.
        clone.ContextMenu = Nothing
        clone.ContextMenuStrip = Nothing
        clone.GripMargin = srcMenuStrip.GripMargin
        clone.GripStyle = srcMenuStrip.GripStyle
        clone.ImageList = srcMenuStrip.ImageList
        clone.ImageScalingSize = srcMenuStrip.ImageScalingSize
        clone.LayoutSettings = srcMenuStrip.LayoutSettings
        clone.LayoutStyle = srcMenuStrip.LayoutStyle
        clone.Renderer = srcMenuStrip.Renderer
        clone.RenderMode = srcMenuStrip.RenderMode
        clone.ShowItemToolTips = srcMenuStrip.ShowItemToolTips
        clone.Stretch = srcMenuStrip.Stretch
        clone.TextDirection = srcMenuStrip.TextDirection

        Dim newItem As ToolStripItem
        ' Top-level items are cloned one by one and appended in their original order. An
        ' unsupported item type stops the copy by throwing from CloneToolStripItem.
        For Each item As ToolStripItem In srcMenuStrip.Items
            newItem = CloneToolStripItem(item, nameSuffix)
            If newItem IsNot Nothing Then clone.Items.Add(newItem)
        Next

        Return clone
    End Function
    ''' <summary>Performs a depth-first search for a child of the supplied control</summary>
    ''' <returns>Child Control object</returns>
    ''' <remarks>Consider using in combination with My.Forms functionality:
    ''' 
    '''     Dim form As Form = My.Application.OpenForms.item("frmClientsDge")
    '''     Dim ctrl As Control = ControlUtils.FindDescendant(form, "cmdPerson_save")
    '''     Dim text As String = CType(ctrl, Button).Text()
    ''' 
    ''' to get controls whose names are not known at compile-time.
    ''' </remarks>
    Function FindDescendant(ByVal ctrl As Control, ByVal name As String) As Control
        ' First pass: only the direct children are checked, so a direct child always wins over a
        ' deeper match with the same name. The control passed in is never compared itself.
        For Each childCtrl As Control In ctrl.Controls
            If childCtrl.Name = name Then
                Return childCtrl
            End If
        Next
        ' Second pass: the search descends into each child in turn and returns the first hit. If
        ' the first child's subtree holds a match two levels down, it is returned before a second
        ' child's direct child of the same name is ever reached.
        For Each childCtrl As Control In ctrl.Controls
            Dim result As Control = FindDescendant(childCtrl, name)
            If result IsNot Nothing Then
                Return result
            End If
        Next
        ' Nothing means no control anywhere below this one has that name. Callers must check for
        ' it before casting, as in the example above.
        Return Nothing
    End Function
End Module
End Namespace
