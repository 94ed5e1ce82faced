Option Strict On

Partial Class frmHWCheck
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents buttonCheck As System.Windows.Forms.Button
    Friend WithEvents buttonCopy As System.Windows.Forms.Button
    Friend WithEvents txtGenotypes As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents buttonClear As System.Windows.Forms.Button
    Friend WithEvents txtOutput As System.Windows.Forms.RichTextBox
    Friend WithEvents buttonSimulate As System.Windows.Forms.Button


#Region " Windows Form Designer generated code "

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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtOutput = New System.Windows.Forms.RichTextBox
        Me.buttonCheck = New System.Windows.Forms.Button
        Me.txtGenotypes = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.buttonClear = New System.Windows.Forms.Button
        Me.buttonCopy = New System.Windows.Forms.Button
        Me.buttonSimulate = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'txtOutput
        '
        Me.txtOutput.AllowDrop = True
        Me.txtOutput.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOutput.AutoWordSelection = True
        Me.txtOutput.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOutput.Location = New System.Drawing.Point(168, 104)
        Me.txtOutput.Name = "txtOutput"
        Me.txtOutput.Size = New System.Drawing.Size(512, 360)
        Me.txtOutput.TabIndex = 0
        Me.txtOutput.Text = ""
        Me.txtOutput.WordWrap = False
        '
        'buttonCheck
        '
        Me.buttonCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonCheck.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.buttonCheck.Location = New System.Drawing.Point(368, 24)
        Me.buttonCheck.Name = "buttonCheck"
        Me.buttonCheck.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.buttonCheck.Size = New System.Drawing.Size(88, 48)
        Me.buttonCheck.TabIndex = 2
        Me.buttonCheck.Text = "HW Test"
        '
        'txtGenotypes
        '
        Me.txtGenotypes.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtGenotypes.AutoSize = False
        Me.txtGenotypes.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGenotypes.Location = New System.Drawing.Point(16, 104)
        Me.txtGenotypes.Multiline = True
        Me.txtGenotypes.Name = "txtGenotypes"
        Me.txtGenotypes.Size = New System.Drawing.Size(120, 360)
        Me.txtGenotypes.TabIndex = 3
        Me.txtGenotypes.Text = ""
        Me.txtGenotypes.WordWrap = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(24, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(264, 48)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "DIRECTIONS:  Paste a list of genotypes into the textbox labeled 'Input' and then " & _
        "click the 'HW Test' button."
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(16, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Input"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(168, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 16)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Output"
        '
        'buttonClear
        '
        Me.buttonClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonClear.Location = New System.Drawing.Point(592, 24)
        Me.buttonClear.Name = "buttonClear"
        Me.buttonClear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.buttonClear.Size = New System.Drawing.Size(88, 48)
        Me.buttonClear.TabIndex = 7
        Me.buttonClear.Text = "Clear"
        '
        'buttonCopy
        '
        Me.buttonCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonCopy.Location = New System.Drawing.Point(480, 24)
        Me.buttonCopy.Name = "buttonCopy"
        Me.buttonCopy.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.buttonCopy.Size = New System.Drawing.Size(88, 48)
        Me.buttonCopy.TabIndex = 8
        Me.buttonCopy.Text = "Copy"
        '
        'buttonSimulate
        '
        Me.buttonSimulate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonSimulate.Location = New System.Drawing.Point(480, 76)
        Me.buttonSimulate.Name = "buttonSimulate"
        Me.buttonSimulate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.buttonSimulate.Size = New System.Drawing.Size(200, 24)
        Me.buttonSimulate.TabIndex = 9
        Me.buttonSimulate.Text = "Check probabilities by simulation"
        '
        'frmHWCheck
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(696, 485)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.buttonSimulate, Me.buttonCopy, Me.buttonClear, Me.Label3, Me.Label2, Me.Label1, Me.txtGenotypes, Me.buttonCheck, Me.txtOutput})
        Me.MinimumSize = New System.Drawing.Size(650, 400)
        Me.Name = "frmHWCheck"
        Me.Text = "HW-QuickCheck"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
