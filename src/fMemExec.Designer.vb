<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fMemExec
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponents()
    End Sub
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub InitializeComponents()
        Me.ObjectIsInitializing = True
        InitializeComponent()
        Me.ObjectIsInitializing = False
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public WithEvents List1 As VBLibrary.VB6ListBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fMemExec))
        Me.List1 = New VBLibrary.VB6ListBox()
        Me.SuspendLayout()
        '
        'List1
        '
        Me.List1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.List1.Location = New System.Drawing.Point(0, 0)
        Me.List1.Name = "List1"
        Me.List1.Size = New System.Drawing.Size(409, 264)
        Me.List1.TabIndex = 0
        '
        'fMemExec
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Caption = "Imagem do Código Executável na Memória"
        Me.ClientSize = New System.Drawing.Size(412, 268)
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(84, 98)
        Me.MaxButton = False
        Me.MinButton = False
        Me.Name = "fMemExec"
        Me.StartUpPosition = VBLibrary.VBRUN.StartUpPositionConstants.vbStartUpManual
        Me.Controls.Add(Me.List1)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
