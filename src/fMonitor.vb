' Implements a debugging monitor window over shared module state: it shows rule headers, global
' registers, internal registers, rubricas and variables in List1, and switches back to the source
' view in List2. The step buttons set the shared flags M_fCtrMon and M_fSegue, and Cancel and
' closing the window set M_iCancelado. The two text boxes write breakpoint values into M_iRubBrk
' and M_sRegBrk. Every list handler increments m_nListaGen, so a long listing can see that another
' listing has started and stop.
Imports VBLibrary.VB6Methods

Friend Class fMonitor
    Inherits VBLibrary.VB6Form

    ''' <summary>
    ''' Generation counter for List1. cmdRub keeps a copy and compares it after each DoEvents, so it
    ''' stops adding lines once another handler has cleared and refilled the list.
    ''' </summary>
    Private m_nListaGen As Integer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponents()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub InitializeComponents()
        Me.ObjectIsInitializing = True
        InitializeComponent()
        Me.ObjectIsInitializing = False
    End Sub

    Private Sub cmdCancela_Click() Handles cmdCancela.Click
        ' Form_QueryUnload sets the same two values, so closing the window has the same effect as
        ' Cancel.
        M_iCancelado = True
        M_fSegue = -1
    End Sub

    ''' <summary>
    ''' cmdSegue, cmdRegra and cmdConclui all set M_fSegue to -1 and differ only in M_fCtrMon (0, 1
    ''' and 2) and in which list they leave visible.
    ''' </summary>
    Private Sub cmdConclui_Click() Handles cmdConclui.Click
        List2.Visible = False
        List1.Visible = True
        M_fCtrMon = 2
        M_fSegue = -1
    End Sub

    ''' <summary>
    ''' Only switches the view and sets no flags.
    ''' </summary>
    Private Sub cmdFonte_Click() Handles cmdFonte.Click
        List2.Visible = True
        List1.Visible = False
    End Sub

    Private Sub cmdMemExec_Click() Handles cmdMemExec.Click
        ' An error while showing fMemExec is ignored. It opens modeless, so this window stays
        ' usable.
        On Error Resume Next
        fMemExec.Show(0, Nothing)
        Me.Refresh()
    End Sub

    Private Sub cmdRegra_Click() Handles cmdRegra.Click
        List2.Visible = True
        List1.Visible = False
        M_fCtrMon = 1
        M_fSegue = -1
    End Sub

    Private Sub cmdRegras_Click() Handles cmdRegras.Click
        Dim nIndex As Short
        Dim texto As String = ""
        ' Any error jumps to the end of the handler and keeps the lines already added. The loop
        ' starts at 1, so element 0 of vMExecHdr is never listed.
        On Error GoTo erro
        List2.Visible = False
        List1.Visible = True
        List1.Clear()
        m_nListaGen = m_nListaGen + 1
        List1.AddItem("*** Regras ***", -1)
        For nIndex = 1 To UBound(vMExecHdr)
            texto = vMExecHdr(nIndex).CodRegra & " - " & vMExecHdr(nIndex).EndMem
            List1.AddItem(texto, -1)
        Next
erro:
    End Sub

    Private Sub cmdRGlobais_Click() Handles cmdRGlobais.Click
        Dim nIndex As Short
        On Error GoTo erro
        List2.Visible = False
        List1.Visible = True
        List1.Clear()
        m_nListaGen = m_nListaGen + 1
        List1.AddItem("*** Registradores Globais ***", -1)
        ' Each register adds four lines (Num, Str, Data and a blank). "0#" pads the index, so 3
        ' gives "RG03".
        For nIndex = 1 To UBound(BRG)
            List1.AddItem("RG" & Format6(nIndex, "0#", 0, 0) & ".Num = " & BRG(nIndex).Num, -1)
            List1.AddItem("RG" & Format6(nIndex, "0#", 0, 0) & ".Str = " & BRG(nIndex).Str, -1)
            List1.AddItem("RG" & Format6(nIndex, "0#", 0, 0) & ".Data = " & BRG(nIndex).Data, -1)
            List1.AddItem(" ", -1)
        Next
erro:
    End Sub

    Private Sub cmdRI_Click() Handles cmdRI.Click
        On Error GoTo erro
        Dim nIndex As Short
        Dim xWidth, xWidthByte, nQtPoints, nQtCarT1, xQtChars As Double, xCont As Integer
        Dim strCar As String = ""
10040:  List2.Visible = False
        List1.Visible = True
        List1.Clear()
        m_nListaGen = m_nListaGen + 1
        List1.AddItem("*** Registradores Internos ***", -1)
10070:  For nIndex = 1 To UBound(BRD)
            ' The text budget is half the list width minus the width of ten "M" characters.
            xWidth = (List1.Width / 2) - TextWidth((StrDup(10, "M")))
            ' The substitution is written back into BRDtit, so it persists after this listing.
            If BRDtit(nIndex) = "" Then BRDtit(nIndex) = "Reservado"
            ' Pads the index to four digits: 7 gives "RI00"+"07" = "RI0007", and 123 gives
            ' "RI0"+"123" = "RI0123".
            strCar = If(nIndex < 100, "RI00", "RI0") & Format6(nIndex, "0#", 0, 0) & " - " & BRDtit(nIndex)
            nQtCarT1 = TextWidth(strCar)
            ' Uses the average character width. For a 30-character label 3000 wide against a
            ' budget of 2400, each character is 100 wide, so 6 characters are cut. Otherwise a gap
            ' of 900 gives 900/45 = 20 dots.
            xWidthByte = nQtCarT1 / Len(strCar)
            If nQtCarT1 > xWidth Then
                xQtChars = Int((nQtCarT1 - xWidth) / xWidthByte)
                strCar = Strings.Left(strCar, CInt(Len(strCar) - xQtChars))
                xCont = 0
            Else
                xCont = Int(((xWidth - nQtCarT1) / 45))
            End If
            ' Entries whose Tipo matches none of the three cases add no line.
            Select Case BRD(nIndex).Tipo
                Case VisualBasic6_Support.Types6.Data
                    List1.AddItem(strCar & StrDup(xCont, ".") & " = " & Format6(BRD(nIndex).Data, "dd/mm/yyyy", 0, 0), -1)
                Case VisualBasic6_Support.Types6.Numerico
                    List1.AddItem(strCar & StrDup(xCont, ".") & " = " & Format6(BRD(nIndex).Num, "#,##0.000000", 0, 0), -1)
                Case VisualBasic6_Support.Types6.Alfa
                    List1.AddItem(strCar & StrDup(xCont, ".") & " = " & BRD(nIndex).Str, -1)
            End Select
        Next
erro:
10165:
    End Sub


    Private Sub cmdRub_Click() Handles cmdRub.Click
        Dim nIndex As Short
        On Error GoTo erro
        List2.Visible = False
        List1.Visible = True
        List1.Clear()
        m_nListaGen = m_nListaGen + 1
        Dim nGen As Integer = m_nListaGen
        List1.AddItem("*** Rubricas ***", -1)
        ' Scans the fixed range 0 to 5000 and lists only entries with Proc > 0, two lines each.
        ' "00#" pads the index to at least three digits.
        For nIndex = 0 To 5000
            If BRB(nIndex).Proc > 0 Then
                List1.AddItem(Format6(nIndex, "00#", 0, 0) & "R = " & BRB(nIndex).Campo(0), -1)
                List1.AddItem(Format6(nIndex, "00#", 0, 0) & "V = " & BRB(nIndex).Campo(1), -1)
            End If
            ' DoEvents lets other buttons run during the scan. If one of them has bumped
            ' m_nListaGen, the loop stops instead of appending to that button's list.
            System.Windows.Forms.Application.DoEvents()
            If nGen <> m_nListaGen Then Exit For
        Next
erro:
    End Sub

    Private Sub cmdSegue_Click() Handles cmdSegue.Click
        List2.Visible = True
        List1.Visible = False
        M_fCtrMon = 0
        M_fSegue = -1
    End Sub

    Private Sub cmdVar_Click() Handles cmdVar.Click
        Dim nIndex As Short
        On Error GoTo erro
        List2.Visible = False
        List1.Visible = True
        List1.Clear()
        m_nListaGen = m_nListaGen + 1
        List1.AddItem("*** Variáveis ***", -1)
        ' Checks the 32 slots 0 to 31 and lists only those with EmUso set. Types other than Data
        ' and Numerico are shown through Str.
        For nIndex = 0 To 31
            If BVR(nIndex).EmUso Then
                If BVR(nIndex).Tipo = VisualBasic6_Support.Types6.Data Then
                    List1.AddItem(BVR(nIndex).Nome & " = " & Format6(BVR(nIndex).Data, "dd/mm/yyyy", 0, 0), -1)
                ElseIf BVR(nIndex).Tipo = VisualBasic6_Support.Types6.Numerico Then
                    List1.AddItem(BVR(nIndex).Nome & " = " & Format6(BVR(nIndex).Num, "#,##0.000000", 0, 0), -1)
                Else
                    List1.AddItem(BVR(nIndex).Nome & " = " & BVR(nIndex).Str, -1)
                End If
            End If
        Next
erro:
    End Sub

    Private Sub Form_Load() Handles MyBase.Load
        ' Places the window 45 from the top and centres it horizontally. It then clears both
        ' breakpoints and both flags before showing the source view.
        Top = 45
        Left = (VisualBasic6_Support.Screen6.Width / 2) - (Me.Width / 2)
        txRubBrk.Text = ""
        M_iRubBrk = 0
        M_sRegBrk = ""
        M_fCtrMon = 0
        M_fSegue = 0
        List2.Visible = True
        List1.Visible = False
        If M_RSDLigado Then
            cmdMemExec.Visible = True
            cmdRegras.Visible = True
        Else
            cmdMemExec.Visible = False
            cmdRegras.Visible = False
        End If
        ' If loading the RI names fails, BRDtit is erased.
        If Not M_f76CarregaNomesRI() Then
            Erase BRDtit
        End If
    End Sub

    Private Sub Form_LostFocus() Handles MyBase.LostFocus
        ' Brings the window back to the front and takes the focus again whenever it loses focus.
        Me.ZOrder(0)
        Me.SetFocus()
    End Sub

    Private Sub Form_QueryUnload(ByRef Cancel As Short, ByRef UnloadMode As Short) Handles MyBase.QueryUnload
        ' Cancel is never set, so the unload goes ahead.
        If Not M_iCancelado Then
            M_iCancelado = True
            M_fSegue = -1
        End If
    End Sub

    Private Sub Form_Unload(ByRef Cancel As Short) Handles MyBase.Unload
        On Error Resume Next
        Me.MousePointer = VBLibrary.VBRUN.MousePointerConstants.vbHourglass
        Me.MousePointer = VBLibrary.VBRUN.MousePointerConstants.vbDefault
    End Sub

    Private Sub txRegBrk_Change() Handles txRegBrk.Change
        ' Stored trimmed and in upper case.
        M_sRegBrk = UCase(Trim(txRegBrk.Text))
    End Sub

    Private Sub txRubBrk_Change() Handles txRubBrk.Change
        ' The range check matches what CShort can round: 32767.5 would round to 32768 and
        ' overflow, while -32768.5 rounds to -32768. Empty or non-numeric text beeps and resets
        ' the breakpoint to 0. "12.6" is stored as 13.
        If Not IsNumeric(txRubBrk.Text) OrElse CDbl(txRubBrk.Text) >= 32767.5 OrElse CDbl(txRubBrk.Text) < -32768.5 Then
            Beep()
            M_iRubBrk = 0
        Else
            M_iRubBrk = CShort(txRubBrk.Text)
        End If
    End Sub

    Private Sub NotifyIcon1_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
        End If
    End Sub

    Private Sub NotifyIcon1_BalloonTipClicked(sender As Object, e As EventArgs) Handles NotifyIcon1.BalloonTipClicked
    End Sub


End Class
