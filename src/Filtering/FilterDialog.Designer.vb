Imports System.Windows.Forms

Namespace Filtering
Partial Class FilterDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (Not components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private cmdOK As System.Windows.Forms.Button
    Private cmdCancel As System.Windows.Forms.Button
    Private cmdReset As System.Windows.Forms.Button
    Private lblKeys As System.Windows.Forms.Label
    Private lstItems As System.Windows.Forms.ListBox
    Private txFilter As System.Windows.Forms.TextBox
    Private ttTips As System.Windows.Forms.ToolTip

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdReset = New System.Windows.Forms.Button()
        Me.lblKeys = New System.Windows.Forms.Label()
        Me.lstItems = New System.Windows.Forms.ListBox()
        Me.txFilter = New System.Windows.Forms.TextBox()
        Me.ttTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'OK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(155, 347)
        Me.cmdOK.Name = TextResources.StringTable.GetString57()
        Me.cmdOK.Size = New System.Drawing.Size(91, 34)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = TextResources.StringTable.GetString58()
        Me.cmdOK.UseVisualStyleBackColor = True
        AddHandler Me.cmdOK.Click, New System.EventHandler(AddressOf Me.OK_Click)
        ' Cancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(256, 348)
        Me.cmdCancel.Name = TextResources.StringTable.GetString59()
        Me.cmdCancel.Size = New System.Drawing.Size(91, 34)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = TextResources.StringTable.GetString60()
        Me.cmdCancel.UseVisualStyleBackColor = True
        AddHandler Me.cmdCancel.Click, New System.EventHandler(AddressOf Me.Cancel_Click)
        'additionnal buton
        '
        Me.cmdReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdReset.Location = New System.Drawing.Point(12, 349)
        Me.cmdReset.Name = TextResources.StringTable.GetString61()
        Me.cmdReset.Size = New System.Drawing.Size(114, 33)
        Me.cmdReset.TabIndex = 5
        Me.cmdReset.Text = TextResources.StringTable.GetString62()
        ttTips.SetToolTip(cmdReset, TextResources.StringTable.GetString63())
        Me.cmdReset.UseVisualStyleBackColor = True
        AddHandler Me.cmdReset.Click, New System.EventHandler(AddressOf Me.Reset_Click)
        'special text
        '
        Me.lblKeys.AutoSize = True
        Me.lblKeys.Location = New System.Drawing.Point(15, 321)
        Me.lblKeys.Name = TextResources.StringTable.GetString64()
        Me.lblKeys.Size = New System.Drawing.Size(225, 13)
        Me.lblKeys.TabIndex = 6
        Me.lblKeys.Text = TextResources.StringTable.GetString65()
        '
        'lstItems
        '
        Me.lstItems.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstItems.FormattingEnabled = True
        Me.lstItems.Location = New System.Drawing.Point(12, 36)
        Me.lstItems.Name = TextResources.StringTable.GetString66()
        Me.lstItems.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstItems.Size = New System.Drawing.Size(335, 277)
        Me.lstItems.TabIndex = 7
        ttTips.SetToolTip(lstItems, TextResources.StringTable.GetString67())
        '
        'txFilter
        '
        Me.txFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txFilter.Font = New System.Drawing.Font(TextResources.StringTable.GetString68(), 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txFilter.Location = New System.Drawing.Point(12, 12)
        Me.txFilter.Name = TextResources.StringTable.GetString69()
        Me.txFilter.Size = New System.Drawing.Size(335, 22)
        Me.txFilter.TabIndex = 8
        '
        'frmFilter
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(359, 397)
        Me.Controls.Add(Me.txFilter)
        Me.Controls.Add(Me.lstItems)
        Me.Controls.Add(Me.lblKeys)
        Me.Controls.Add(Me.cmdReset)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = TextResources.StringTable.GetString70()
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = TextResources.StringTable.GetString20()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
