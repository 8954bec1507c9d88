<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fMonitor
    Inherits VBLibrary.VB6Form

    'Form substitui o método Dispose para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fMonitor))
        Me.cmdRGlobais = New VBLibrary.VB6CommandButton()
        Me.Frame1 = New VBLibrary.VB6Frame()
        Me.cmdCancela = New VBLibrary.VB6CommandButton()
        Me.lblProc = New VBLibrary.VB6Label()
        Me.lblTitulo = New VBLibrary.VB6Label()
        Me.cmdFonte = New VBLibrary.VB6CommandButton()
        Me.cmdRegras = New VBLibrary.VB6CommandButton()
        Me.cmdMemExec = New VBLibrary.VB6CommandButton()
        Me.txRegBrk = New VBLibrary.VB6TextBox()
        Me.txLinha = New VBLibrary.VB6TextBox()
        Me.txRubBrk = New VBLibrary.VB6TextBox()
        Me.cmdRegra = New VBLibrary.VB6CommandButton()
        Me.cmdConclui = New VBLibrary.VB6CommandButton()
        Me.cmdRI = New VBLibrary.VB6CommandButton()
        Me.cmdRub = New VBLibrary.VB6CommandButton()
        Me.cmdVar = New VBLibrary.VB6CommandButton()
        Me.txInstr = New VBLibrary.VB6TextBox()
        Me.cmdSegue = New VBLibrary.VB6CommandButton()
        Me.txVlr = New VBLibrary.VB6TextBox()
        Me.txRef = New VBLibrary.VB6TextBox()
        Me.txRub = New VBLibrary.VB6TextBox()
        Me.txRegra = New VBLibrary.VB6TextBox()
        Me.List1 = New VBLibrary.VB6ListBox()
        Me.List2 = New VBLibrary.VB6ListBox()
        Me.Label3 = New VBLibrary.VB6Label()
        Me.Label1 = New VBLibrary.VB6Label()
        Me.Label2 = New VBLibrary.VB6Label()
        Me.lblVlr = New VBLibrary.VB6Label()
        Me.lblRef = New VBLibrary.VB6Label()
        Me.lblRub = New VBLibrary.VB6Label()
        Me.lblRegra = New VBLibrary.VB6Label()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Frame1.SuspendLayout
        Me.SuspendLayout
        '
        'cmdRGlobais
        '
        Me.cmdRGlobais.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdRGlobais.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRGlobais.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdRGlobais.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRGlobais.Location = New System.Drawing.Point(733, 5)
        Me.cmdRGlobais.Name = "cmdRGlobais"
        Me.cmdRGlobais.Size = New System.Drawing.Size(75, 22)
        Me.cmdRGlobais.TabIndex = 30
        Me.cmdRGlobais.Text = "R. &Globais"
        Me.cmdRGlobais.UseVisualStyleBackColor = false
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.cmdCancela)
        Me.Frame1.Controls.Add(Me.lblProc)
        Me.Frame1.Controls.Add(Me.lblTitulo)
        Me.Frame1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(4, 0)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Size = New System.Drawing.Size(273, 93)
        Me.Frame1.TabIndex = 24
        Me.Frame1.TabStop = false
        '
        'cmdCancela
        '
        Me.cmdCancela.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancela.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdCancela.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancela.Location = New System.Drawing.Point(88, 64)
        Me.cmdCancela.Name = "cmdCancela"
        Me.cmdCancela.Size = New System.Drawing.Size(97, 22)
        Me.cmdCancela.TabIndex = 25
        Me.cmdCancela.Text = "&Cancela"
        Me.cmdCancela.UseVisualStyleBackColor = false
        '
        'lblProc
        '
        Me.lblProc.Appearance = VBLibrary.VB6AppearanceConstants.vb6aFlat
        Me.lblProc.AutoSize = true
        Me.lblProc.BackColor = System.Drawing.SystemColors.Window
        Me.lblProc.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.lblProc.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblProc.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblProc.Location = New System.Drawing.Point(12, 12)
        Me.lblProc.Name = "lblProc"
        Me.lblProc.Size = New System.Drawing.Size(51, 13)
        Me.lblProc.TabIndex = 27
        Me.lblProc.Text = "Processo"
        '
        'lblTitulo
        '
        Me.lblTitulo.Appearance = VBLibrary.VB6AppearanceConstants.vb6aFlat
        Me.lblTitulo.AutoSize = true
        Me.lblTitulo.BackColor = System.Drawing.SystemColors.Window
        Me.lblTitulo.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.lblTitulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblTitulo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblTitulo.Location = New System.Drawing.Point(12, 32)
        Me.lblTitulo.Name = "lblTitulo"
        Me.lblTitulo.Size = New System.Drawing.Size(33, 13)
        Me.lblTitulo.TabIndex = 26
        Me.lblTitulo.Text = "Titulo"
        '
        'cmdFonte
        '
        Me.cmdFonte.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdFonte.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFonte.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdFonte.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFonte.Location = New System.Drawing.Point(655, 50)
        Me.cmdFonte.Name = "cmdFonte"
        Me.cmdFonte.Size = New System.Drawing.Size(75, 22)
        Me.cmdFonte.TabIndex = 23
        Me.cmdFonte.Text = "&Fonte"
        Me.cmdFonte.UseVisualStyleBackColor = false
        '
        'cmdRegras
        '
        Me.cmdRegras.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRegras.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdRegras.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRegras.Location = New System.Drawing.Point(209, 125)
        Me.cmdRegras.Name = "cmdRegras"
        Me.cmdRegras.Size = New System.Drawing.Size(69, 23)
        Me.cmdRegras.TabIndex = 22
        Me.cmdRegras.Text = "Regras"
        Me.cmdRegras.UseVisualStyleBackColor = false
        '
        'cmdMemExec
        '
        Me.cmdMemExec.BackColor = System.Drawing.SystemColors.Control
        Me.cmdMemExec.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdMemExec.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdMemExec.Location = New System.Drawing.Point(209, 101)
        Me.cmdMemExec.Name = "cmdMemExec"
        Me.cmdMemExec.Size = New System.Drawing.Size(69, 22)
        Me.cmdMemExec.TabIndex = 21
        Me.cmdMemExec.Text = "Código"
        Me.cmdMemExec.UseVisualStyleBackColor = false
        '
        'txRegBrk
        '
        Me.txRegBrk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txRegBrk.Location = New System.Drawing.Point(4, 124)
        Me.txRegBrk.Name = "txRegBrk"
        Me.txRegBrk.Size = New System.Drawing.Size(81, 20)
        Me.txRegBrk.TabIndex = 19
        '
        'txLinha
        '
        Me.txLinha.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txLinha.Enabled = false
        Me.txLinha.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txLinha.Location = New System.Drawing.Point(523, 96)
        Me.txLinha.Name = "txLinha"
        Me.txLinha.Size = New System.Drawing.Size(41, 20)
        Me.txLinha.TabIndex = 18
        '
        'txRubBrk
        '
        Me.txRubBrk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txRubBrk.Location = New System.Drawing.Point(104, 124)
        Me.txRubBrk.Name = "txRubBrk"
        Me.txRubBrk.Size = New System.Drawing.Size(77, 20)
        Me.txRubBrk.TabIndex = 17
        '
        'cmdRegra
        '
        Me.cmdRegra.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdRegra.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRegra.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdRegra.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRegra.Location = New System.Drawing.Point(615, 140)
        Me.cmdRegra.Name = "cmdRegra"
        Me.cmdRegra.Size = New System.Drawing.Size(75, 23)
        Me.cmdRegra.TabIndex = 15
        Me.cmdRegra.Text = "&Regra"
        Me.cmdRegra.UseVisualStyleBackColor = false
        '
        'cmdConclui
        '
        Me.cmdConclui.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdConclui.BackColor = System.Drawing.SystemColors.Control
        Me.cmdConclui.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdConclui.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdConclui.Location = New System.Drawing.Point(726, 140)
        Me.cmdConclui.Name = "cmdConclui"
        Me.cmdConclui.Size = New System.Drawing.Size(75, 23)
        Me.cmdConclui.TabIndex = 14
        Me.cmdConclui.Text = "&Conclui"
        Me.cmdConclui.UseVisualStyleBackColor = false
        '
        'cmdRI
        '
        Me.cmdRI.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdRI.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRI.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdRI.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRI.Location = New System.Drawing.Point(733, 28)
        Me.cmdRI.Name = "cmdRI"
        Me.cmdRI.Size = New System.Drawing.Size(75, 22)
        Me.cmdRI.TabIndex = 0
        Me.cmdRI.Text = "R. &Interno"
        Me.cmdRI.UseVisualStyleBackColor = false
        '
        'cmdRub
        '
        Me.cmdRub.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdRub.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRub.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdRub.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRub.Location = New System.Drawing.Point(655, 28)
        Me.cmdRub.Name = "cmdRub"
        Me.cmdRub.Size = New System.Drawing.Size(75, 21)
        Me.cmdRub.TabIndex = 1
        Me.cmdRub.Text = "&Rubricas"
        Me.cmdRub.UseVisualStyleBackColor = false
        '
        'cmdVar
        '
        Me.cmdVar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdVar.BackColor = System.Drawing.SystemColors.Control
        Me.cmdVar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdVar.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdVar.Location = New System.Drawing.Point(655, 5)
        Me.cmdVar.Name = "cmdVar"
        Me.cmdVar.Size = New System.Drawing.Size(75, 22)
        Me.cmdVar.TabIndex = 2
        Me.cmdVar.Text = "&Variáveis"
        Me.cmdVar.UseVisualStyleBackColor = false
        '
        'txInstr
        '
        Me.txInstr.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txInstr.Enabled = false
        Me.txInstr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txInstr.Location = New System.Drawing.Point(491, 119)
        Me.txInstr.Name = "txInstr"
        Me.txInstr.Size = New System.Drawing.Size(309, 20)
        Me.txInstr.TabIndex = 3
        '
        'cmdSegue
        '
        Me.cmdSegue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdSegue.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSegue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdSegue.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSegue.Location = New System.Drawing.Point(490, 140)
        Me.cmdSegue.Name = "cmdSegue"
        Me.cmdSegue.Size = New System.Drawing.Size(75, 22)
        Me.cmdSegue.TabIndex = 13
        Me.cmdSegue.Text = "&Passo"
        Me.cmdSegue.UseVisualStyleBackColor = false
        '
        'txVlr
        '
        Me.txVlr.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txVlr.Enabled = false
        Me.txVlr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txVlr.Location = New System.Drawing.Point(523, 73)
        Me.txVlr.Name = "txVlr"
        Me.txVlr.Size = New System.Drawing.Size(125, 20)
        Me.txVlr.TabIndex = 12
        '
        'txRef
        '
        Me.txRef.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txRef.Enabled = false
        Me.txRef.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txRef.Location = New System.Drawing.Point(523, 50)
        Me.txRef.Name = "txRef"
        Me.txRef.Size = New System.Drawing.Size(125, 20)
        Me.txRef.TabIndex = 10
        '
        'txRub
        '
        Me.txRub.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txRub.Enabled = false
        Me.txRub.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txRub.Location = New System.Drawing.Point(523, 28)
        Me.txRub.Name = "txRub"
        Me.txRub.Size = New System.Drawing.Size(125, 20)
        Me.txRub.TabIndex = 8
        '
        'txRegra
        '
        Me.txRegra.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txRegra.Enabled = false
        Me.txRegra.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txRegra.Location = New System.Drawing.Point(523, 6)
        Me.txRegra.Name = "txRegra"
        Me.txRegra.Size = New System.Drawing.Size(125, 20)
        Me.txRegra.TabIndex = 6
        '
        'List1
        '
        Me.List1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.List1.ColumnWidth = 930
        Me.List1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.List1.Location = New System.Drawing.Point(4, 166)
        Me.List1.MultiColumn = true
        Me.List1.Name = "List1"
        Me.List1.Size = New System.Drawing.Size(809, 420)
        Me.List1.TabIndex = 28
        '
        'List2
        '
        Me.List2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.List2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.List2.Location = New System.Drawing.Point(4, 166)
        Me.List2.Name = "List2"
        Me.List2.Size = New System.Drawing.Size(809, 420)
        Me.List2.TabIndex = 29
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(1, 107)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(76, 13)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "Pare na Regra"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = true
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(487, 99)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Linha"
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(101, 107)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(84, 13)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "Pare na Rubrica"
        '
        'lblVlr
        '
        Me.lblVlr.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lblVlr.AutoSize = true
        Me.lblVlr.BackColor = System.Drawing.SystemColors.Control
        Me.lblVlr.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.lblVlr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblVlr.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblVlr.Location = New System.Drawing.Point(489, 76)
        Me.lblVlr.Name = "lblVlr"
        Me.lblVlr.Size = New System.Drawing.Size(31, 13)
        Me.lblVlr.TabIndex = 11
        Me.lblVlr.Text = "Valor"
        '
        'lblRef
        '
        Me.lblRef.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lblRef.AutoSize = true
        Me.lblRef.BackColor = System.Drawing.SystemColors.Control
        Me.lblRef.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.lblRef.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblRef.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRef.Location = New System.Drawing.Point(484, 53)
        Me.lblRef.Name = "lblRef"
        Me.lblRef.Size = New System.Drawing.Size(36, 13)
        Me.lblRef.TabIndex = 9
        Me.lblRef.Text = "Refer."
        '
        'lblRub
        '
        Me.lblRub.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lblRub.AutoSize = true
        Me.lblRub.BackColor = System.Drawing.SystemColors.Control
        Me.lblRub.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.lblRub.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblRub.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRub.Location = New System.Drawing.Point(476, 31)
        Me.lblRub.Name = "lblRub"
        Me.lblRub.Size = New System.Drawing.Size(44, 13)
        Me.lblRub.TabIndex = 7
        Me.lblRub.Text = "Rubrica"
        '
        'lblRegra
        '
        Me.lblRegra.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lblRegra.AutoSize = true
        Me.lblRegra.BackColor = System.Drawing.SystemColors.Control
        Me.lblRegra.BackStyle = VBLibrary.VB6BackStyleConstants.vb6Transparent
        Me.lblRegra.Font = New System.Drawing.Font("Microsoft Sans Serif", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblRegra.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRegra.Location = New System.Drawing.Point(484, 9)
        Me.lblRegra.Name = "lblRegra"
        Me.lblRegra.Size = New System.Drawing.Size(36, 13)
        Me.lblRegra.TabIndex = 5
        Me.lblRegra.Text = "Regra"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"),System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Humanus Timer eSocial"
        '
        'fMonitor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = VBLibrary.VBRUN.FormBorderStyleConstants.vbFixedSingle
        Me.ClientSize = New System.Drawing.Size(817, 593)
        Me.Controls.Add(Me.cmdRGlobais)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdFonte)
        Me.Controls.Add(Me.cmdRegras)
        Me.Controls.Add(Me.cmdMemExec)
        Me.Controls.Add(Me.txRegBrk)
        Me.Controls.Add(Me.txLinha)
        Me.Controls.Add(Me.txRubBrk)
        Me.Controls.Add(Me.cmdRegra)
        Me.Controls.Add(Me.cmdConclui)
        Me.Controls.Add(Me.cmdRI)
        Me.Controls.Add(Me.cmdRub)
        Me.Controls.Add(Me.cmdVar)
        Me.Controls.Add(Me.txInstr)
        Me.Controls.Add(Me.cmdSegue)
        Me.Controls.Add(Me.txVlr)
        Me.Controls.Add(Me.txRef)
        Me.Controls.Add(Me.txRub)
        Me.Controls.Add(Me.txRegra)
        Me.Controls.Add(Me.List1)
        Me.Controls.Add(Me.List2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblVlr)
        Me.Controls.Add(Me.lblRef)
        Me.Controls.Add(Me.lblRub)
        Me.Controls.Add(Me.lblRegra)
        Me.HelpContextID = 635200
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(121, 106)
        Me.MaxButton = false
        Me.MinButton = false
        Me.MinimizeBox = false
        Me.Name = "fMonitor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Monitor do Cálculo"
        Me.Frame1.ResumeLayout(false)
        Me.Frame1.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

    Public WithEvents cmdRGlobais As VBLibrary.VB6CommandButton
    Public WithEvents Frame1 As VBLibrary.VB6Frame
    Public WithEvents cmdCancela As VBLibrary.VB6CommandButton
    Public WithEvents lblProc As VBLibrary.VB6Label
    Public WithEvents lblTitulo As VBLibrary.VB6Label
    Public WithEvents cmdFonte As VBLibrary.VB6CommandButton
    Public WithEvents cmdRegras As VBLibrary.VB6CommandButton
    Public WithEvents cmdMemExec As VBLibrary.VB6CommandButton
    Public WithEvents txRegBrk As VBLibrary.VB6TextBox
    Public WithEvents txLinha As VBLibrary.VB6TextBox
    Public WithEvents txRubBrk As VBLibrary.VB6TextBox
    Public WithEvents cmdRegra As VBLibrary.VB6CommandButton
    Public WithEvents cmdConclui As VBLibrary.VB6CommandButton
    Public WithEvents cmdRI As VBLibrary.VB6CommandButton
    Public WithEvents cmdRub As VBLibrary.VB6CommandButton
    Public WithEvents cmdVar As VBLibrary.VB6CommandButton
    Public WithEvents txInstr As VBLibrary.VB6TextBox
    Public WithEvents cmdSegue As VBLibrary.VB6CommandButton
    Public WithEvents txVlr As VBLibrary.VB6TextBox
    Public WithEvents txRef As VBLibrary.VB6TextBox
    Public WithEvents txRub As VBLibrary.VB6TextBox
    Public WithEvents txRegra As VBLibrary.VB6TextBox
    Public WithEvents List1 As VBLibrary.VB6ListBox
    Public WithEvents List2 As VBLibrary.VB6ListBox
    Public WithEvents Label3 As VBLibrary.VB6Label
    Public WithEvents Label1 As VBLibrary.VB6Label
    Public WithEvents Label2 As VBLibrary.VB6Label
    Public WithEvents lblVlr As VBLibrary.VB6Label
    Public WithEvents lblRef As VBLibrary.VB6Label
    Public WithEvents lblRub As VBLibrary.VB6Label
    Public WithEvents lblRegra As VBLibrary.VB6Label
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
End Class
