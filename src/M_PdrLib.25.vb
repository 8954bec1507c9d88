' Runs the compiled instruction records of one rule and any rules it calls. M_f76SoftCalc reads
' records from one of five memory vectors, chosen by M_VtPriSec, and splits each record into a
' code, operands, a constant and a branch target. Values move through a few places: ObjRet, an
' accumulator that persists from one instruction to the next; an operand stack reached through
' M_SArg with M_s76Push and M_s76Pop; and the shared registers BVR, BRB, BRD, BRG and TMP. A rule
' call saves its context with M_s76PushEx, and a return restores it with M_s76PopEx. Shared blocks
' are reached by pushing a return code onto vPilhaOrigem and jumping to them; RetornoGosub pops
' the code and jumps back. The result is 0 on a normal end, 11 on an early end-of-block, or -1
' with Erro filled in. In monitor mode 2 the routine pauses between instructions until the monitor
' form sets its flags.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports VBLibrary
Imports CRLib80
Imports CRLib80.CRConstantes

Partial Module M_PdrLib

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' M_f76SoftCalc: funcao utilizada para processar o
    ' pseudo-codigo compilado.
    '
    ' Parametros:  pCodRegra: Codigo da regra a processar
    ' Retorno:     RetCode:  0 - OK
    '              -1: - Erro de processamento
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function M_f76SoftCalc(ByVal pCodRegra As String) As Short
        ' ObjRet is the accumulator. Loads with destinations 0 to 2 write it, arithmetic works on
        ' its Num, comparisons test it, and functions leave their results in it. It keeps its
        ' value across instructions, so one instruction can prepare a value that a later
        ' instruction reads.
        Dim ObjRet As TD_TipoDado
        ' Arg1 to Arg3 hold values popped from the operand stack for the built-in functions and
        ' commands. Which one receives which stack position differs from function to function, as
        ' noted at each case.
        Dim Arg1 As TD_TipoDado
        Dim Arg2 As TD_TipoDado
        Dim Arg3 As TD_TipoDado
        ' CodOp is the first character of the instruction code and chooses the instruction family.
        ' SubOp is everything after that first character and is used whole by push, jump/call and
        ' end-of-block instructions. For example, code "4301" gives CodOp 4 and SubOp 301.
        Dim CodOp As Integer
        Dim SubOp As Integer
        ' cOP1, cOP2, cAX1 and cAX2 are the four integer operand fields of the current record.
        ' Their meaning depends on the instruction: register index, rubric index, rubric field
        ' index, function group or function number.
        Dim cOP1 As Integer
        Dim cOP2 As Integer
        Dim cAX1 As Integer
        Dim cAX2 As Integer
        ' iProcNumVet is the record's branch target minus one, because the loop adds one to iRetC
        ' after every instruction. A record with Desvio 15 sets iRetC to 14 when the branch is
        ' taken, so the next fetch reads record 15.
        Dim iProcNumVet As Integer
        ' bMemOverflow is set only at Continua, when the starting address lies past the upper
        ' bound of the active memory vector; the main loop then does not run at all.
        Dim bMemOverflow As Boolean
        ' vPilhaOrigem stands in for GoSub/Return. Before jumping to a shared block
        ' (VerificaMonitor or Atualizacao), the code pushes a return code; RetornoGosub pops it
        ' and jumps to the matching label. Each code from 1 to 9 maps to exactly one label.
        Dim vPilhaOrigem As New Stack(Of Integer)

        ' Every runtime error from here on goes to ErrHandler. That handler either skips the
        ' failing statement (error 380) or ends the rule with -1.
        On Error GoTo ErrHandler

        Dim sCodOp As String = ""
        ' Both types are decoded only from four-character codes. For any other length they stay 0,
        ' so assignment, comparison and arithmetic records need four-character codes to reach
        ' their inner cases.
        Dim iTipoOrigem As Integer
        Dim iTipoDestino As Integer
        ' Val_Regra is the trimmed constant field of the current record. Depending on the
        ' instruction it is a literal value, a variable name, a message text or the code of a rule
        ' to call.
        Dim Val_Regra As String = ""
        ' iLin is the 1-based position of the current record within the rule that is running now.
        ' It is written to Erro.NroLinha when execution fails.
        Dim iLin As Integer
        ' iRetC is the instruction pointer, an index into the active memory vector. Before the
        ' loop it first holds the address returned by M_fGetEndMemoria.
        Dim iRetC As Integer
        ' iNumReg is the index just before the first record of the running rule, so iLin is always
        ' iRetC - iNumReg.
        Dim iNumReg As Integer
        ' bMemExec becomes True only at the end-of-rule instruction (family 9, SubOp 30), and that
        ' ends the loop.
        Dim bMemExec As Boolean
        Dim iCont As Integer
        ' Op1 and Op2 pass the rubric index and the field index that were just written to the
        ' shared Atualizacao block.
        Dim Op1 As Integer
        Dim Op2 As Integer
        Dim Vlr_Temp As String = ""
        ' lRetorna is scratch space for helper return values. Only the membership command
        ' (function 100) uses it as data, to carry its 0/1 result into ObjRet.Num.
        Dim lRetorna As Integer
        Dim sChar As String = ""
        ' pRegra is the code of the rule executing now. It changes on every call and return, while
        ' pCodRegra always stays the rule the routine was started with.
        Dim pRegra As String = ""
        Dim Val_Funcao As String = "" ' valor retornado pela funcao do usuario

        M_f76SoftCalc = 0

        'Inicializa estruturas de dados
        lRetorna = M_fMsgErro(0, "", crEnumTipoErro.crInformacao, "")
        ' Shrinking M_STK to one slot and setting M_iSP to -1 marks the operand stack as empty.
        ' M_s76Push and M_s76Pop work relative to that pointer.
        ReDim M_STK(0)
        M_iSP = -1

        ' The context stack used by rule calls is emptied and its pointer M_iCP set to -1, so
        ' every return must be matched by an earlier call in this run.
        VB6ArrayMethods.Redim6(M_CSTK, 0, 0)
        M_iCP = -1
        bMemExec = False 'Flag: fim da execucao da regra

        iLin = 0
        ' M_fGetEndMemoria gives the index of the rule's first record, or -1 when the rule is not
        ' in memory. In that case message 6 is reported and the routine ends with -1.
        iRetC = M_fGetEndMemoria(pCodRegra)
        If iRetC = -1 Then
            lRetorna = M_fMsgErro(6, M_sMsgErro(6), crEnumTipoErro.crErro, "Processador PDR")
            GoTo FimErro
        End If

        iNumReg = iRetC - 1

        ' M_iExPtr is kept equal to the start of the running rule; the call and return paths
        ' update it the same way.
        M_iExPtr = iRetC
        'Inicia valores default da BVR
        M_s76LimpaBVR()

        pRegra = pCodRegra
        ' Return code 1 sends control back to Continua after the monitor block, so the debugger
        ' can show the rule before its first instruction runs.
        vPilhaOrigem.Push(1)
        GoTo VerificaMonitor
Continua:
        '****************************
        'Virada de memoria
        '****************************
        If M_VtPriSec = 1 Then
            ' M_VtPriSec chooses which memory vector holds the running code, and every fetch below
            ' reads that same vector. This bound check runs here only, on the starting address.
            If iRetC > UBound(vMemExec) Then bMemOverflow = True
        ElseIf M_VtPriSec = 2 Then
            If iRetC > UBound(vMemExecSec) Then bMemOverflow = True
        ElseIf M_VtPriSec = 3 Then
            If iRetC > UBound(vMemExecTer) Then bMemOverflow = True
        ElseIf M_VtPriSec = 4 Then
            If iRetC > UBound(vMemExecQua) Then bMemOverflow = True
        ElseIf M_VtPriSec = 5 Then
            If iRetC > UBound(vMemExecQui) Then bMemOverflow = True
        End If

        ' The loop ends normally only through bMemExec. Errors and the SubOp 40 end-of-block
        ' instruction leave through GoTo instead, so they skip the final assignment of 0.
        Do While Not bMemExec And Not bMemOverflow

            ' The five branches are identical except for the vector they read, so any change to
            ' how records are decoded has to be repeated in all five.
            If M_VtPriSec = 1 Then
                iLin = iRetC - iNumReg
                sCodOp = vMemExec(iRetC).CodOp
                ' For code "1211", CodOp is 1 and SubOp is 211. A code that is not numeric makes
                ' CShort raise a conversion error, which ErrHandler handles.
                CodOp = CShort(Left(sCodOp, 1))
                SubOp = CShort(Mid(sCodOp, 2))
                cOP1 = vMemExec(iRetC).Op1
                cOP2 = vMemExec(iRetC).Op2
                cAX1 = vMemExec(iRetC).Ax1
                cAX2 = vMemExec(iRetC).Ax2
                Val_Regra = Trim(vMemExec(iRetC).Cst)
                iProcNumVet = vMemExec(iRetC).Desvio - 1
            ElseIf M_VtPriSec = 2 Then
                iLin = iRetC - iNumReg
                sCodOp = vMemExecSec(iRetC).CodOp
                CodOp = CShort(Left(sCodOp, 1))
                SubOp = CShort(Mid(sCodOp, 2))
                cOP1 = vMemExecSec(iRetC).Op1
                cOP2 = vMemExecSec(iRetC).Op2
                cAX1 = vMemExecSec(iRetC).Ax1
                cAX2 = vMemExecSec(iRetC).Ax2
                Val_Regra = Trim(vMemExecSec(iRetC).Cst)
                iProcNumVet = vMemExecSec(iRetC).Desvio - 1
            ElseIf M_VtPriSec = 3 Then
                iLin = iRetC - iNumReg
                sCodOp = vMemExecTer(iRetC).CodOp
                CodOp = CShort(Left(sCodOp, 1))
                SubOp = CShort(Mid(sCodOp, 2))
                cOP1 = vMemExecTer(iRetC).Op1
                cOP2 = vMemExecTer(iRetC).Op2
                cAX1 = vMemExecTer(iRetC).Ax1
                cAX2 = vMemExecTer(iRetC).Ax2
                Val_Regra = Trim(vMemExecTer(iRetC).Cst)
                iProcNumVet = vMemExecTer(iRetC).Desvio - 1
            ElseIf M_VtPriSec = 4 Then
                iLin = iRetC - iNumReg
                sCodOp = vMemExecQua(iRetC).CodOp
                CodOp = CShort(Left(sCodOp, 1))
                SubOp = CShort(Mid(sCodOp, 2))
                cOP1 = vMemExecQua(iRetC).Op1
                cOP2 = vMemExecQua(iRetC).Op2
                cAX1 = vMemExecQua(iRetC).Ax1
                cAX2 = vMemExecQua(iRetC).Ax2
                Val_Regra = Trim(vMemExecQua(iRetC).Cst)
                iProcNumVet = vMemExecQua(iRetC).Desvio - 1
            ElseIf M_VtPriSec = 5 Then
                iLin = iRetC - iNumReg
                sCodOp = vMemExecQui(iRetC).CodOp
                CodOp = CShort(Left(sCodOp, 1))
                SubOp = CShort(Mid(sCodOp, 2))
                cOP1 = vMemExecQui(iRetC).Op1
                cOP2 = vMemExecQui(iRetC).Op2
                cAX1 = vMemExecQui(iRetC).Ax1
                cAX2 = vMemExecQui(iRetC).Ax2
                Val_Regra = Trim(vMemExecQui(iRetC).Cst)
                iProcNumVet = vMemExecQui(iRetC).Desvio - 1
            End If

            ' Resetting both types for every record means a short code never reuses the types
            ' decoded from the previous record.
            iTipoOrigem = 0
            iTipoDestino = 0

            If VB6Methods.Len6(sCodOp) = 4 Then
                ' For code "1211", origin is 2 (a VR) and destination is 11 (a numeric VR), so the
                ' instruction copies the rounded Num of BVR(cOP1) into BVR(cOP2).
                iTipoOrigem = CShort(Mid(sCodOp, 2, 1))
                iTipoDestino = CShort(Mid(sCodOp, 3))
            End If

            'Em modo tracer, para o processamento a cada instrucao
            System.Windows.Forms.Application.DoEvents()

            ' In monitor mode, a record that carries a source line shows that line and selects it
            ' in List2, then waits. A record with no source line pauses only when M_fCtrMon is
            ' nonzero.
            If M_fModoExec = 2 Then
                If M_VtPriSec = 1 Then
                    If vMemExec(iRetC).LinSrc > 0 Then 'se possui linha fonte
                        'destaca linha
                        fMonitor.txLinha.Text = CStr(vMemExec(iRetC).LinSrc)
                        If fMonitor.List2.ListCount > vMemExec(iRetC).LinSrc - 1 Then
                            fMonitor.List2.ListIndex = vMemExec(iRetC).LinSrc - 1
                        End If
                        ' This busy-wait polls the flags set by the monitor form and ends when
                        ' either M_fSegue or M_iCancelado becomes true. The instruction text is
                        ' then cleared so the next instruction can write its own.
                        Do While Not M_fSegue And Not M_iCancelado
                            System.Windows.Forms.Application.DoEvents()
                        Loop
                        fMonitor.txInstr.Text = ""
                    Else
                        If M_fCtrMon Then
                            Do While Not M_fSegue And Not M_iCancelado
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                            fMonitor.txInstr.Text = ""
                        End If
                    End If
                ElseIf M_VtPriSec = 2 Then
                    If vMemExecSec(iRetC).LinSrc > 0 Then 'se possui linha fonte
                        'destaca linha
                        fMonitor.txLinha.Text = CStr(vMemExecSec(iRetC).LinSrc)
                        If fMonitor.List2.ListCount > vMemExecSec(iRetC).LinSrc - 1 Then
                            fMonitor.List2.ListIndex = vMemExecSec(iRetC).LinSrc - 1
                        End If
                        Do While Not M_fSegue And Not M_iCancelado
                            System.Windows.Forms.Application.DoEvents()
                        Loop
                        fMonitor.txInstr.Text = ""
                    Else
                        If M_fCtrMon Then
                            Do While Not M_fSegue And Not M_iCancelado
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                            fMonitor.txInstr.Text = ""
                        End If
                    End If
                ElseIf M_VtPriSec = 3 Then
                    If vMemExecTer(iRetC).LinSrc > 0 Then 'se possui linha fonte
                        'destaca linha
                        fMonitor.txLinha.Text = CStr(vMemExecTer(iRetC).LinSrc)
                        If fMonitor.List2.ListCount > vMemExecTer(iRetC).LinSrc - 1 Then
                            fMonitor.List2.ListIndex = vMemExecTer(iRetC).LinSrc - 1
                        End If
                        Do While Not M_fSegue And Not M_iCancelado
                            System.Windows.Forms.Application.DoEvents()
                        Loop
                        fMonitor.txInstr.Text = ""
                    Else
                        If M_fCtrMon Then
                            Do While Not M_fSegue And Not M_iCancelado
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                            fMonitor.txInstr.Text = ""
                        End If
                    End If
                ElseIf M_VtPriSec = 4 Then
                    If vMemExecQua(iRetC).LinSrc > 0 Then 'se possui linha fonte
                        'destaca linha
                        fMonitor.txLinha.Text = CStr(vMemExecQua(iRetC).LinSrc)
                        If fMonitor.List2.ListCount > vMemExecQua(iRetC).LinSrc - 1 Then
                            fMonitor.List2.ListIndex = vMemExecQua(iRetC).LinSrc - 1
                        End If
                        Do While Not M_fSegue And Not M_iCancelado
                            System.Windows.Forms.Application.DoEvents()
                        Loop
                        fMonitor.txInstr.Text = ""
                    Else
                        If M_fCtrMon Then
                            Do While Not M_fSegue And Not M_iCancelado
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                            fMonitor.txInstr.Text = ""
                        End If
                    End If
                ElseIf M_VtPriSec = 5 Then
                    If vMemExecQui(iRetC).LinSrc > 0 Then 'se possui linha fonte
                        'destaca linha
                        fMonitor.txLinha.Text = CStr(vMemExecQui(iRetC).LinSrc)
                        If fMonitor.List2.ListCount > vMemExecQui(iRetC).LinSrc - 1 Then
                            fMonitor.List2.ListIndex = vMemExecQui(iRetC).LinSrc - 1
                        End If
                        Do While Not M_fSegue And Not M_iCancelado
                            System.Windows.Forms.Application.DoEvents()
                        Loop
                        fMonitor.txInstr.Text = ""
                    Else
                        If M_fCtrMon Then
                            Do While Not M_fSegue And Not M_iCancelado
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                            fMonitor.txInstr.Text = ""
                        End If
                    End If
                End If
            End If

            ' Family codes: 1 assignment, 2 conditional branch, 3 arithmetic on ObjRet, 4 push, 5
            ' built-in function or command, 6 jump/call/return, 7 variable declaration, 8 rule
            ' message, 9 end of block. Any other family does nothing, and the loop moves to the
            ' next record.
            Select Case CodOp
                '****************************************
                ' ATRIBUICAO
                '****************************************
                Case 1
                    ' Origins are 1 ObjRet, 2 BVR, 3 a BRB field, 4 BRD, 5 BRG, 6 the constant and
                    ' 7 TMP. Destinations are 0 to 2 for loading ObjRet, then 10 to 12 BVR, 21 a
                    ' BRB field, 30 to 32 BRD, 40 to 42 BRG, and 51 TMP. In every range the last
                    ' digit gives the type: 0 date, 1 number, 2 string.
                    Select Case iTipoOrigem
                        '--- ORIGEM: RESULTADO DA EXPRESSAO
                        Case 1
                            Select Case iTipoDestino
                                ' When the source is the accumulator, cOP1 is the target index
                                ' (cOP2 is the field for a rubric), and ObjRet itself is left as
                                ' it was.
                                Case 10 To 12
                                    If iTipoDestino = 10 Then
                                        BVR(cOP1).Data = ObjRet.Data
                                        Vlr_Temp = BVR(cOP1).Data
                                    ElseIf iTipoDestino = 11 Then
                                        ' Each number is formatted with six decimals and converted
                                        ' back with CDbl under the same culture, which rounds it
                                        ' to six places. For example, 1234.56789012 becomes
                                        ' 1234.56789.
                                        BVR(cOP1).Num = CDbl(VB6Methods.Format6(ObjRet.Num, "#,##0.000000", 0, 0))
                                        Vlr_Temp = BVR(cOP1).Num
                                    Else
                                        BVR(cOP1).Str = Trim(ObjRet.Str)
                                        Vlr_Temp = BVR(cOP1).Str
                                    End If
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = BVR(cOP1).Nome & "= " & Vlr_Temp
                                Case 21
                                    ' A rubric destination is rounded to six places first.
                                    ' CR_fTrunca then cuts it to the field's Decim decimals, so
                                    ' with Decim 2 the value 10.4567 is stored as 10.45.
                                    ' ObjRet.Num keeps that stored value for Atualizacao.
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num, "#,##0.000000", 0, 0))
                                    ObjRet.Num = oDll.CR_fTrunca(ObjRet.Num, BRB(cOP1).Decim(cOP2))
                                    BRB(cOP1).Campo(cOP2) = ObjRet.Num
                                    ' Proc = 1 marks the rubric as written during this run.
                                    ' Numeric function 32 reads this mark back.
                                    BRB(cOP1).Proc = 1
                                    ' Op1 and Op2 carry the rubric and field into Atualizacao, the
                                    ' block shared by every assignment that writes a rubric field.
                                    Op1 = cOP1
                                    Op2 = cOP2
                                    ' The monitor shows field 0 as "R<rubric>R=" and any other
                                    ' field as "R<rubric>V=". For example, rubric 12 field 1 shows
                                    ' "R12V= value".
                                    If M_fModoExec = 2 Then
                                        If Op2 = 0 Then
                                            sChar = "R"
                                        Else
                                            sChar = "V"
                                        End If
                                        fMonitor.txInstr.Text = "R" & CStr(Op1) & sChar & "= " & CStr(ObjRet.Num)
                                    End If
                                    ' Return code 2 brings control back to RetGosub2 after the
                                    ' base update. That label closes this Case, so execution
                                    ' carries on after the Select.
                                    vPilhaOrigem.Push(2)
                                    GoTo Atualizacao
RetGosub2:
                                Case 30 To 32
                                    If iTipoDestino = 30 Then
                                        BRD(cOP1).Data = ObjRet.Data
                                        Vlr_Temp = BRD(cOP1).Data
                                    ElseIf iTipoDestino = 31 Then
                                        BRD(cOP1).Num = CDbl(VB6Methods.Format6(ObjRet.Num, "#,##0.000000", 0, 0))
                                        Vlr_Temp = BRD(cOP1).Num
                                    Else
                                        BRD(cOP1).Str = Trim(ObjRet.Str)
                                        Vlr_Temp = BRD(cOP1).Str
                                    End If
                                    ' The index is padded to two digits, so BRD index 5 is shown
                                    ' as "RI0005".
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RI00" & VB6Methods.Format6(cOP1, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 40 To 42
                                    If iTipoDestino = 40 Then
                                        BRG(cOP1).Data = ObjRet.Data
                                        Vlr_Temp = BRG(cOP1).Data
                                    ElseIf iTipoDestino = 41 Then
                                        BRG(cOP1).Num = CDbl(VB6Methods.Format6(ObjRet.Num, "#,##0.000000", 0, 0))
                                        Vlr_Temp = BRG(cOP1).Num
                                    Else
                                        BRG(cOP1).Str = Trim(ObjRet.Str)
                                        Vlr_Temp = BRG(cOP1).Str
                                    End If
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RG" & VB6Methods.Format6(cOP1, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 51
                                    ' A TMP slot holds only a double, so only ObjRet.Num is stored
                                    ' there, rounded to six places.
                                    TMP(cOP1) = CDbl(VB6Methods.Format6(ObjRet.Num, "#,##0.000000", 0, 0))
                            End Select

                        '--- ORIGEM VR
                        Case 2
                            ' With a VR as source, cOP1 is the source index and cOP2 the target
                            ' index. For a rubric target, cOP2 is the rubric and cAX1 the field.
                            Select Case iTipoDestino
                                ' Destinations 0 to 2 load the accumulator from the VR so that a
                                ' later comparison, arithmetic step or assignment can use it.
                                Case 0
                                    ObjRet.Data = BVR(cOP1).Data
                                Case 1
                                    ObjRet.Num = CDbl(VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 2
                                    ObjRet.Str = Trim(BVR(cOP1).Str)
                                Case 10 To 12
                                    Select Case iTipoDestino
                                        Case 10
                                            BVR(cOP2).Data = BVR(cOP1).Data
                                            Vlr_Temp = BVR(cOP1).Data
                                        Case 11
                                            BVR(cOP2).Num = CDbl(VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 12
                                            BVR(cOP2).Str = Trim(BVR(cOP1).Str)
                                            Vlr_Temp = Trim(BVR(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = BVR(cOP2).Nome & "= " & Vlr_Temp
                                Case 21
                                    ' The VR number is rounded to six places as text, then
                                    ' truncated to the target field's Decim(cAX1) decimals before
                                    ' it is stored.
                                    BRB(cOP2).Campo(cAX1) = oDll.CR_fTrunca(VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0), BRB(cOP2).Decim(cAX1))
                                    BRB(cOP2).Proc = 1
                                    Op1 = cOP2
                                    Op2 = cAX1
                                    ' ObjRet.Num is set to the value actually stored, because
                                    ' Atualizacao passes ObjRet.Num to M_fAcumulaBase.
                                    ObjRet.Num = BRB(cOP2).Campo(cAX1)
                                    If M_fModoExec = 2 Then
                                        If Op2 = 0 Then
                                            sChar = "R"
                                        Else
                                            sChar = "V"
                                        End If
                                        fMonitor.txInstr.Text = "R" & CStr(Op1) & sChar & "= " & CStr(BRB(cOP2).Campo(cAX1))
                                    End If
                                    vPilhaOrigem.Push(3)
                                    GoTo Atualizacao
RetGosub3:
                                Case 30 To 32
                                    Select Case iTipoDestino
                                        Case 30
                                            BRD(cOP2).Data = BVR(cOP1).Data
                                            Vlr_Temp = BVR(cOP1).Data
                                        Case 31
                                            BRD(cOP2).Num = CDbl(VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 32
                                            BRD(cOP2).Str = Trim(BVR(cOP1).Str)
                                            Vlr_Temp = Trim(BVR(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RI00" & VB6Methods.Format6(cOP2, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 40 To 42
                                    Select Case iTipoDestino
                                        Case 40
                                            BRG(cOP2).Data = BVR(cOP1).Data
                                            Vlr_Temp = BVR(cOP1).Data
                                        Case 41
                                            BRG(cOP2).Num = CDbl(VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BVR(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 42
                                            BRG(cOP2).Str = Trim(BVR(cOP1).Str)
                                            Vlr_Temp = Trim(BVR(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RG" & VB6Methods.Format6(cOP2, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 51
                                    ' Unlike most numeric copies in this routine, the VR number
                                    ' goes into TMP as it is, without six-place rounding.
                                    TMP(cOP2) = BVR(cOP1).Num
                            End Select

                        '--- ORIGEM RB
                        Case 3
                            ' With a rubric as source, cOP1 is the rubric and cOP2 the field. The
                            ' destination index is in cAX1, with cAX2 as the field when the target
                            ' is also a rubric.
                            Select Case iTipoDestino
                                Case 1
                                    ' A negative field is written back as 0 before it is read.
                                    ' Afterwards the value both reads as 0 and stays 0 in BRB. The
                                    ' arithmetic family clamps rubric operands the same way.
                                    If BRB(cOP1).Campo(cOP2) < 0 Then BRB(cOP1).Campo(cOP2) = 0
                                    ObjRet.Num = CDbl(VB6Methods.Format6(BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                Case 11
                                    BVR(cAX1).Num = CDbl(VB6Methods.Format6(BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = BVR(cAX1).Nome & "= " & BVR(cAX1).Num
                                Case 21
                                    ' Rubric to rubric: the target is BRB(cAX1).Campo(cAX2),
                                    ' truncated to that target field's own decimals rather than
                                    ' the source field's.
                                    BRB(cAX1).Campo(cAX2) = oDll.CR_fTrunca(VB6Methods.Format6(BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0), BRB(cAX1).Decim(cAX2))
                                    BRB(cAX1).Proc = 1
                                    Op1 = cAX1
                                    Op2 = cAX2
                                    ObjRet.Num = BRB(cAX1).Campo(cAX2)
                                    If M_fModoExec = 2 Then
                                        If Op2 = 0 Then
                                            sChar = "R"
                                        Else
                                            sChar = "V"
                                        End If
                                        fMonitor.txInstr.Text = "R" & CStr(Op1) & sChar & "= " & CStr(BRB(cAX1).Campo(cAX2))
                                    End If
                                    vPilhaOrigem.Push(4)
                                    GoTo Atualizacao
RetGosub4:
                                Case 31
                                    BRD(cAX1).Num = CDbl(VB6Methods.Format6(BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RI00" & VB6Methods.Format6(cAX1, "0#", 0, 0) & "= " & BRD(cAX1).Num
                                Case 41
                                    BRG(cAX1).Num = CDbl(VB6Methods.Format6(BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RG" & VB6Methods.Format6(cAX1, "0#", 0, 0) & "= " & BRG(cAX1).Num
                                Case 51
                                    TMP(cAX1) = CDbl(VB6Methods.Format6(BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                            End Select

                        '--- ORIGEM RI
                        Case 4
                            ' An RI source (BRD) uses the same operand layout as a VR source: cOP1
                            ' is the source, cOP2 the target, and cAX1 the field for a rubric
                            ' target.
                            Select Case iTipoDestino
                                Case 0
                                    ObjRet.Data = BRD(cOP1).Data
                                Case 1
                                    ObjRet.Num = CDbl(VB6Methods.Format6(BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 2
                                    ObjRet.Str = Trim(BRD(cOP1).Str)
                                Case 10 To 12
                                    Select Case iTipoDestino
                                        Case 10
                                            BVR(cOP2).Data = BRD(cOP1).Data
                                            Vlr_Temp = BRD(cOP1).Data
                                        Case 11
                                            BVR(cOP2).Num = CDbl(VB6Methods.Format6(BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BRD(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 12
                                            BVR(cOP2).Str = Trim(BRD(cOP1).Str)
                                            Vlr_Temp = Trim(BRD(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = BVR(cOP2).Nome & "= " & Vlr_Temp
                                Case 21
                                    BRB(cOP2).Campo(cAX1) = oDll.CR_fTrunca(VB6Methods.Format6(BRD(cOP1).Num, "#,#00.000000", 0, 0), BRB(cOP2).Decim(cAX1))
                                    BRB(cOP2).Proc = 1
                                    Op1 = cOP2
                                    Op2 = cAX1
                                    ObjRet.Num = BRB(cOP2).Campo(cAX1)
                                    If M_fModoExec = 2 Then
                                        If Op2 = 0 Then
                                            sChar = "R"
                                        Else
                                            sChar = "V"
                                        End If
                                        fMonitor.txInstr.Text = "R" & CStr(Op1) & sChar & "= " & CStr(BRB(cOP2).Campo(cAX1))
                                    End If
                                    vPilhaOrigem.Push(5)
                                    GoTo Atualizacao
RetGosub5:
                                Case 30 To 32
                                    Select Case iTipoDestino
                                        Case 30
                                            BRD(cOP2).Data = BRD(cOP1).Data
                                            Vlr_Temp = BRD(cOP1).Data
                                        Case 31
                                            BRD(cOP2).Num = CDbl(VB6Methods.Format6(BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BRD(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 32
                                            BRD(cOP2).Str = Trim(BRD(cOP1).Str)
                                            Vlr_Temp = Trim(BRD(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RI00" & VB6Methods.Format6(cOP2, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 40 To 42
                                    Select Case iTipoDestino
                                        Case 40
                                            BRG(cOP2).Data = BRD(cOP1).Data
                                            Vlr_Temp = BRD(cOP1).Data
                                        Case 41
                                            BRG(cOP2).Num = CDbl(VB6Methods.Format6(BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BRD(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 42
                                            BRG(cOP2).Str = Trim(BRD(cOP1).Str)
                                            Vlr_Temp = Trim(BRD(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RG" & VB6Methods.Format6(cOP2, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 51
                                    TMP(cOP2) = BRD(cOP1).Num
                            End Select

                        '--- ORIGEM RG
                        Case 5
                            ' An RG source (BRG) uses the same operand layout as a VR source: cOP1
                            ' is the source, cOP2 the target, and cAX1 the field for a rubric
                            ' target.
                            Select Case iTipoDestino
                                Case 0
                                    ObjRet.Data = BRG(cOP1).Data
                                Case 1
                                    ObjRet.Num = CDbl(VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 2
                                    ObjRet.Str = Trim(BRG(cOP1).Str)
                                Case 10 To 12
                                    Select Case iTipoDestino
                                        Case 10
                                            BVR(cOP2).Data = BRG(cOP1).Data
                                            Vlr_Temp = BRG(cOP1).Data
                                        Case 11
                                            BVR(cOP2).Num = CDbl(VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 12
                                            BVR(cOP2).Str = Trim(BRG(cOP1).Str)
                                            Vlr_Temp = Trim(BRG(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = BVR(cOP2).Nome & "= " & Vlr_Temp
                                Case 21
                                    BRB(cOP2).Campo(cAX1) = oDll.CR_fTrunca(VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0), BRB(cOP2).Decim(cAX1)) 'Format arredonda, CR_fTrunca nao arredonda
                                    BRB(cOP2).Proc = 1
                                    Op1 = cOP2
                                    Op2 = cAX1
                                    ObjRet.Num = BRB(cOP2).Campo(cAX1)
                                    If M_fModoExec = 2 Then
                                        If Op2 = 0 Then
                                            sChar = "R"
                                        Else
                                            sChar = "V"
                                        End If
                                        fMonitor.txInstr.Text = "R" & CStr(Op1) & sChar & "= " & CStr(BRB(cOP2).Campo(cAX1))
                                    End If
                                    vPilhaOrigem.Push(6)
                                    GoTo Atualizacao
RetGosub6:
                                Case 30 To 32
                                    Select Case iTipoDestino
                                        Case 30
                                            BRD(cOP2).Data = BRG(cOP1).Data
                                            Vlr_Temp = BRG(cOP1).Data
                                        Case 31
                                            BRD(cOP2).Num = CDbl(VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 32
                                            BRD(cOP2).Str = Trim(BRG(cOP1).Str)
                                            Vlr_Temp = Trim(BRG(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RI00" & VB6Methods.Format6(cOP2, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 40 To 42
                                    Select Case iTipoDestino
                                        Case 40
                                            BRG(cOP2).Data = BRG(cOP1).Data
                                            Vlr_Temp = BRG(cOP1).Data
                                        Case 41
                                            BRG(cOP2).Num = CDbl(VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                            Vlr_Temp = VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0)
                                        Case 42
                                            BRG(cOP2).Str = Trim(BRG(cOP1).Str)
                                            Vlr_Temp = Trim(BRG(cOP1).Str)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RG" & VB6Methods.Format6(cOP2, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 51
                                    TMP(cOP2) = CDbl(VB6Methods.Format6(BRG(cOP1).Num, "#,##0.000000", 0, 0))
                            End Select

                        '--- ORIGEM CONSTANTE
                        Case 6
                            ' With a constant as source, Val_Regra is converted for each
                            ' destination type: CDate6 for dates and CDbl for numbers. Text that
                            ' cannot be converted raises an error, which ErrHandler handles. The
                            ' target index is cOP1, with cOP2 as the field for a rubric.
                            Select Case iTipoDestino
                                Case 0
                                    ObjRet.Data = VB6Methods.CDate6(Val_Regra)
                                Case 1
                                    ObjRet.Num = CDbl(Val_Regra)
                                Case 2
                                    ObjRet.Str = Trim(Val_Regra)
                                Case 10 To 12
                                    Select Case iTipoDestino
                                        Case 10
                                            BVR(cOP1).Data = VB6Methods.CDate6(Val_Regra)
                                            Vlr_Temp = VB6Methods.CDate6(Val_Regra)
                                        Case 11
                                            BVR(cOP1).Num = CDbl(Val_Regra)
                                            Vlr_Temp = CDbl(Val_Regra)
                                        Case 12
                                            BVR(cOP1).Str = Trim(Val_Regra)
                                            Vlr_Temp = Trim(Val_Regra)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = BVR(cOP1).Nome & "= " & Vlr_Temp
                                Case 21
                                    ' For a rubric target, the constant text itself goes through
                                    ' the six-decimal format before it is truncated to the field's
                                    ' decimals.
                                    BRB(cOP1).Campo(cOP2) = oDll.CR_fTrunca(VB6Methods.Format6(Val_Regra, "#,##0.000000", 0, 0), BRB(cOP1).Decim(cOP2))
                                    BRB(cOP1).Proc = 1
                                    Op1 = cOP1
                                    Op2 = cOP2
                                    ObjRet.Num = BRB(cOP1).Campo(cOP2)
                                    If M_fModoExec = 2 Then
                                        If Op2 = 0 Then
                                            sChar = "R"
                                        Else
                                            sChar = "V"
                                        End If
                                        fMonitor.txInstr.Text = "R" & CStr(Op1) & sChar & "= " & CStr(BRB(cOP1).Campo(cOP2))
                                    End If
                                    vPilhaOrigem.Push(7)
                                    GoTo Atualizacao
RetGosub7:
                                Case 30 To 32
                                    Select Case iTipoDestino
                                        Case 30
                                            BRD(cOP1).Data = VB6Methods.CDate6(Val_Regra)
                                            Vlr_Temp = VB6Methods.CDate6(Val_Regra)
                                        Case 31
                                            BRD(cOP1).Num = CDbl(Val_Regra)
                                            Vlr_Temp = CDbl(Val_Regra)
                                        Case 32
                                            BRD(cOP1).Str = Trim(Val_Regra)
                                            Vlr_Temp = Trim(Val_Regra)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RI00" & VB6Methods.Format6(cOP1, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 40 To 42
                                    Select Case iTipoDestino
                                        Case 40
                                            BRG(cOP1).Data = VB6Methods.CDate6(Val_Regra)
                                            Vlr_Temp = VB6Methods.CDate6(Val_Regra)
                                        Case 41
                                            BRG(cOP1).Num = CDbl(Val_Regra)
                                            Vlr_Temp = CDbl(Val_Regra)
                                        Case 42
                                            BRG(cOP1).Str = Trim(Val_Regra)
                                            Vlr_Temp = Trim(Val_Regra)
                                    End Select
                                    If M_fModoExec = 2 Then fMonitor.txInstr.Text = "RG" & VB6Methods.Format6(cOP1, "0#", 0, 0) & "= " & Vlr_Temp
                                Case 51
                                    TMP(cOP1) = CDbl(Val_Regra)
                                Case 60
                                    ' Destination 60 ignores the constant and loads today's date
                                    ' into ObjRet.Data as dd/mm/yyyy text.
                                    ObjRet.Data = VB6Methods.Format6(Today, "dd/mm/yyyy", 0, 0)
                            End Select

                        '--- ORIGEM TMP
                        Case 7
                            ' A TMP source supports only loading ObjRet.Num; every other
                            ' destination code does nothing.
                            Select Case iTipoDestino
                                Case 1
                                    ObjRet.Num = TMP(cOP1)
                            End Select
                    End Select

                '****************************************
                ' DESVIO CONDICIONAL (COMPARACAO)
                '****************************************
                Case 2
                    ' iTipoOrigem picks the test: 1 equal, 2 different, 3 less, 4 greater, 5 less
                    ' or equal, 6 greater or equal. iTipoDestino picks what ObjRet is compared
                    ' with: 0 to 2 BVR(cOP1), 11 BRB(cOP1).Campo(cOP2), 20s BRD, 30s BRG, 40s the
                    ' constant. The jump is taken when the test fails, so the records that follow
                    ' form the body that runs when it holds.
                    Select Case iTipoOrigem
                        '--- IGUAL: desvia se diferente
                        Case 1
                            Select Case iTipoDestino
                                Case 0
                                    ' Both dates are formatted as yyyy/mm/dd so that comparing
                                    ' them as text gives date order. A day-first string would
                                    ' order two dates by day before month.
                                    If VB6Methods.Format6(BVR(cOP1).Data, "yyyy/mm/dd", 0, 0) <> VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 1
                                    If BVR(cOP1).Num <> ObjRet.Num Then iRetC = iProcNumVet
                                Case 2
                                    ' Equality between VR, RI or RG strings compares them as
                                    ' stored, while the constant case and the relational tests
                                    ' uppercase both sides first.
                                    If BVR(cOP1).Str <> ObjRet.Str Then iRetC = iProcNumVet
                                Case 11
                                    ' The rubric field is compared directly; it is not clamped to
                                    ' 0 here, unlike the reads in the assignment and arithmetic
                                    ' families.
                                    If BRB(cOP1).Campo(cOP2) <> ObjRet.Num Then iRetC = iProcNumVet
                                Case 20
                                    If VB6Methods.Format6(BRD(cOP1).Data, "yyyy/mm/dd", 0, 0) <> VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 21
                                    If BRD(cOP1).Num <> ObjRet.Num Then iRetC = iProcNumVet
                                Case 22
                                    If BRD(cOP1).Str <> ObjRet.Str Then iRetC = iProcNumVet
                                Case 30
                                    If VB6Methods.Format6(BRG(cOP1).Data, "yyyy/mm/dd", 0, 0) <> VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 31
                                    If BRG(cOP1).Num <> ObjRet.Num Then iRetC = iProcNumVet
                                Case 32
                                    If BRG(cOP1).Str <> ObjRet.Str Then iRetC = iProcNumVet
                                Case 40
                                    If VB6Methods.Format6(Val_Regra, "yyyy/mm/dd", 0, 0) <> VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 41
                                    If CDbl(Val_Regra) <> ObjRet.Num Then iRetC = iProcNumVet
                                Case 42
                                    If UCase(Val_Regra) <> UCase(ObjRet.Str) Then iRetC = iProcNumVet
                            End Select

                        '--- DIFERENTE: desvia se igual
                        Case 2
                            Select Case iTipoDestino
                                Case 0
                                    If VB6Methods.Format6(BVR(cOP1).Data, "yyyy/mm/dd", 0, 0) = VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 1
                                    If BVR(cOP1).Num = ObjRet.Num Then iRetC = iProcNumVet
                                Case 2
                                    If UCase(BVR(cOP1).Str) = UCase(ObjRet.Str) Then iRetC = iProcNumVet
                                Case 11
                                    If BRB(cOP1).Campo(cOP2) = ObjRet.Num Then iRetC = iProcNumVet
                                Case 20
                                    If VB6Methods.Format6(BRD(cOP1).Data, "yyyy/mm/dd", 0, 0) = VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 21
                                    If BRD(cOP1).Num = ObjRet.Num Then iRetC = iProcNumVet
                                Case 22
                                    If UCase(Trim(BRD(cOP1).Str)) = UCase(ObjRet.Str) Then iRetC = iProcNumVet
                                Case 30
                                    If VB6Methods.Format6(BRG(cOP1).Data, "yyyy/mm/dd", 0, 0) = VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 31
                                    If BRG(cOP1).Num = ObjRet.Num Then iRetC = iProcNumVet
                                Case 32
                                    If UCase(Trim(BRG(cOP1).Str)) = UCase(ObjRet.Str) Then iRetC = iProcNumVet
                                Case 40
                                    If VB6Methods.Format6(Val_Regra, "yyyy/mm/dd", 0, 0) = VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 41
                                    If CDbl(Val_Regra) = ObjRet.Num Then iRetC = iProcNumVet
                                Case 42
                                    If UCase(Val_Regra) = UCase(ObjRet.Str) Then iRetC = iProcNumVet
                            End Select

                        '--- MENOR: desvia se maior ou igual
                        Case 3
                            ' In the relational tests ObjRet is on the left. Less branches when
                            ' ObjRet >= operand, so the body runs only when ObjRet is smaller:
                            ' with ObjRet 3 and operand 5 execution falls through, and with 5 and
                            ' 5 it jumps.
                            Select Case iTipoDestino
                                Case 0
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) >= VB6Methods.Format6(BVR(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 1
                                    If ObjRet.Num >= BVR(cOP1).Num Then iRetC = iProcNumVet
                                Case 2
                                    If UCase(ObjRet.Str) >= UCase(BVR(cOP1).Str) Then iRetC = iProcNumVet
                                Case 11
                                    If ObjRet.Num >= BRB(cOP1).Campo(cOP2) Then iRetC = iProcNumVet
                                Case 20
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) >= VB6Methods.Format6(BRD(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 21
                                    If ObjRet.Num >= BRD(cOP1).Num Then iRetC = iProcNumVet
                                Case 22
                                    If UCase(ObjRet.Str) >= UCase(BRD(cOP1).Str) Then iRetC = iProcNumVet
                                Case 30
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) >= VB6Methods.Format6(BRG(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 31
                                    If ObjRet.Num >= BRG(cOP1).Num Then iRetC = iProcNumVet
                                Case 32
                                    If UCase(ObjRet.Str) >= UCase(BRG(cOP1).Str) Then iRetC = iProcNumVet
                                Case 40
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) >= VB6Methods.Format6(Val_Regra, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 41
                                    If ObjRet.Num >= CDbl(Val_Regra) Then iRetC = iProcNumVet
                                Case 42
                                    If UCase(ObjRet.Str) >= UCase(Val_Regra) Then iRetC = iProcNumVet
                            End Select

                        '--- MAIOR: desvia se menor ou igual
                        Case 4
                            ' Greater branches when ObjRet <= operand, so with ObjRet 7 and
                            ' operand 5 the body runs, and with 5 and 5 it jumps.
                            Select Case iTipoDestino
                                Case 0
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) <= VB6Methods.Format6(BVR(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 1
                                    If ObjRet.Num <= BVR(cOP1).Num Then iRetC = iProcNumVet
                                Case 2
                                    If UCase(ObjRet.Str) <= UCase(BVR(cOP1).Str) Then iRetC = iProcNumVet
                                Case 11
                                    If ObjRet.Num <= BRB(cOP1).Campo(cOP2) Then iRetC = iProcNumVet
                                Case 20
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) <= VB6Methods.Format6(BRD(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 21
                                    If ObjRet.Num <= BRD(cOP1).Num Then iRetC = iProcNumVet
                                Case 22
                                    If UCase(ObjRet.Str) <= UCase(BRD(cOP1).Str) Then iRetC = iProcNumVet
                                Case 30
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) <= VB6Methods.Format6(BRG(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 31
                                    If ObjRet.Num <= BRG(cOP1).Num Then iRetC = iProcNumVet
                                Case 32
                                    If UCase(ObjRet.Str) <= UCase(BRG(cOP1).Str) Then iRetC = iProcNumVet
                                Case 40
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) <= VB6Methods.Format6(Val_Regra, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 41
                                    If ObjRet.Num <= CDbl(Val_Regra) Then iRetC = iProcNumVet
                                Case 42
                                    If UCase(ObjRet.Str) <= UCase(Val_Regra) Then iRetC = iProcNumVet
                            End Select

                        '--- MENOR OU IGUAL: desvia se maior
                        Case 5
                            ' Less-or-equal branches only when ObjRet is strictly greater than the
                            ' operand, so equal values run the body.
                            Select Case iTipoDestino
                                Case 0
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(BVR(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 1
                                    If ObjRet.Num > BVR(cOP1).Num Then iRetC = iProcNumVet
                                Case 2
                                    If UCase(ObjRet.Str) > UCase(BVR(cOP1).Str) Then iRetC = iProcNumVet
                                Case 11
                                    If ObjRet.Num > BRB(cOP1).Campo(cOP2) Then iRetC = iProcNumVet
                                Case 20
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(BRD(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 21
                                    If ObjRet.Num > BRD(cOP1).Num Then iRetC = iProcNumVet
                                Case 22
                                    If UCase(ObjRet.Str) > UCase(BRD(cOP1).Str) Then iRetC = iProcNumVet
                                Case 30
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(BRG(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 31
                                    If ObjRet.Num > BRG(cOP1).Num Then iRetC = iProcNumVet
                                Case 32
                                    If UCase(ObjRet.Str) > UCase(BRG(cOP1).Str) Then iRetC = iProcNumVet
                                Case 40
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(Val_Regra, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 41
                                    If ObjRet.Num > CDbl(Val_Regra) Then iRetC = iProcNumVet
                                Case 42
                                    If UCase(ObjRet.Str) > UCase(Val_Regra) Then iRetC = iProcNumVet
                            End Select

                        '--- MAIOR OU IGUAL: desvia se menor
                        Case 6
                            ' Greater-or-equal branches only when ObjRet is strictly smaller than
                            ' the operand, so equal values run the body.
                            Select Case iTipoDestino
                                Case 0
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) < VB6Methods.Format6(BVR(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 1
                                    If ObjRet.Num < BVR(cOP1).Num Then iRetC = iProcNumVet
                                Case 2
                                    If UCase(ObjRet.Str) < UCase(BVR(cOP1).Str) Then iRetC = iProcNumVet
                                Case 11
                                    If ObjRet.Num < BRB(cOP1).Campo(cOP2) Then iRetC = iProcNumVet
                                Case 20
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) < VB6Methods.Format6(BRD(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 21
                                    If ObjRet.Num < BRD(cOP1).Num Then iRetC = iProcNumVet
                                Case 22
                                    If UCase(ObjRet.Str) < UCase(BRD(cOP1).Str) Then iRetC = iProcNumVet
                                Case 30
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) < VB6Methods.Format6(BRG(cOP1).Data, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 31
                                    If ObjRet.Num < BRG(cOP1).Num Then iRetC = iProcNumVet
                                Case 32
                                    If UCase(ObjRet.Str) < UCase(BRG(cOP1).Str) Then iRetC = iProcNumVet
                                Case 40
                                    If VB6Methods.Format6(ObjRet.Data, "yyyy/mm/dd", 0, 0) < VB6Methods.Format6(Val_Regra, "yyyy/mm/dd", 0, 0) Then iRetC = iProcNumVet
                                Case 41
                                    If ObjRet.Num < CDbl(Val_Regra) Then iRetC = iProcNumVet
                                Case 42
                                    If UCase(ObjRet.Str) < UCase(Val_Regra) Then iRetC = iProcNumVet
                            End Select
                    End Select

                '****************************************
                ' OPERACOES ARITMETICAS
                '****************************************
                Case 3
                    ' iTipoOrigem picks the operation (1 add, 2 subtract, 3 multiply, 4 divide).
                    ' iTipoDestino picks the right operand: 1 BVR(cOP1), 2 BRB(cOP1).Campo(cOP2),
                    ' 3 BRD, 4 BRG, 5 TMP, 6 the constant. The result replaces ObjRet.Num and is
                    ' rounded to six places after every step, so a chain of operations rounds at
                    ' each link.
                    Select Case iTipoOrigem
                        '--- SOMA
                        Case 1
                            Select Case iTipoDestino
                                Case 1
                                    ' Example: with ObjRet 0.1 and operand 0.2, the double sum
                                    ' 0.30000000000000004 comes back as exactly 0.3 after the
                                    ' six-decimal round trip.
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num + BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 2
                                    ' A negative rubric field is stored back as 0 before it is
                                    ' used as an operand.
                                    If BRB(cOP1).Campo(cOP2) < 0 Then BRB(cOP1).Campo(cOP2) = 0
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num + BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                Case 3
                                    ' Sums with RI and RG are rounded to six decimals, like the
                                    ' other results.
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num + BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 4
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num + BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 5
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num + TMP(cOP1), "#,##0.000000", 0, 0))
                                Case 6
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num + CDbl(Val_Regra), "#,##0.000000", 0, 0))
                            End Select
                        '--- SUBTRACAO
                        Case 2
                            Select Case iTipoDestino
                                Case 1
                                    ' Subtraction is ObjRet minus the operand, so ObjRet 10 with
                                    ' operand 2.5 leaves 7.5.
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num - BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 2
                                    If BRB(cOP1).Campo(cOP2) < 0 Then BRB(cOP1).Campo(cOP2) = 0
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num - BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                Case 3
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num - BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 4
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num - BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 5
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num - TMP(cOP1), "#,##0.000000", 0, 0))
                                Case 6
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num - CDbl(Val_Regra), "#,##0.000000", 0, 0))
                            End Select
                        '--- MULTIPLICACAO
                        Case 3
                            Select Case iTipoDestino
                                Case 1
                                    ' Example: ObjRet 1.234567 multiplied by 3 gives 3.703701
                                    ' after rounding.
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num * BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 2
                                    If BRB(cOP1).Campo(cOP2) < 0 Then BRB(cOP1).Campo(cOP2) = 0
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num * BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                Case 3
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num * BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 4
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num * BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 5
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num * TMP(cOP1), "#,##0.000000", 0, 0))
                                Case 6
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num * CDbl(Val_Regra), "#,##0.000000", 0, 0))
                            End Select
                        '--- DIVISAO
                        Case 4
                            Select Case iTipoDestino
                                Case 1
                                    ' Every divisor is tested for zero first. A zero reports
                                    ' message 3 and ends through FimErro with -1, without raising
                                    ' a runtime error.
                                    If BVR(cOP1).Num = 0 Then
                                        lRetorna = M_fMsgErro(3, M_sMsgErro(3), crEnumTipoErro.crErro, "Processador PDR")
                                        GoTo FimErro
                                    End If
                                    ' Example: ObjRet 10 divided by 3 leaves 3.333333 in
                                    ' ObjRet.Num.
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num / BVR(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 2
                                    ' Because of the clamp, a negative rubric field also counts as
                                    ' a zero divisor and ends the rule.
                                    If BRB(cOP1).Campo(cOP2) < 0 Then BRB(cOP1).Campo(cOP2) = 0
                                    If BRB(cOP1).Campo(cOP2) = 0 Then
                                        lRetorna = M_fMsgErro(3, M_sMsgErro(3), crEnumTipoErro.crErro, "Processador PDR")
                                        GoTo FimErro
                                    End If
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num / BRB(cOP1).Campo(cOP2), "#,##0.000000", 0, 0))
                                Case 3
                                    If BRD(cOP1).Num = 0 Then
                                        lRetorna = M_fMsgErro(3, M_sMsgErro(3), crEnumTipoErro.crErro, "Processador PDR")
                                        GoTo FimErro
                                    End If
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num / BRD(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 4
                                    If BRG(cOP1).Num = 0 Then
                                        lRetorna = M_fMsgErro(3, M_sMsgErro(3), crEnumTipoErro.crErro, "Processador PDR")
                                        GoTo FimErro
                                    End If
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num / BRG(cOP1).Num, "#,##0.000000", 0, 0))
                                Case 5
                                    If TMP(cOP1) = 0 Then
                                        lRetorna = M_fMsgErro(3, M_sMsgErro(3), crEnumTipoErro.crErro, "Processador PDR")
                                        GoTo FimErro
                                    End If
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num / TMP(cOP1), "#,##0.000000", 0, 0))
                                Case 6
                                    If CDbl(Val_Regra) = 0 Then
                                        lRetorna = M_fMsgErro(3, M_sMsgErro(3), crEnumTipoErro.crErro, "Processador PDR")
                                        GoTo FimErro
                                    End If
                                    ObjRet.Num = CDbl(VB6Methods.Format6(ObjRet.Num / CDbl(Val_Regra), "#,##0.000000", 0, 0))
                            End Select
                    End Select

                '--------------------------------------------
                ' PUSH - COLOCA OPERANDO NA PILHA
                '--------------------------------------------
                Case 4
                    ' The hundreds digit of SubOp picks the source: 1 BVR(cOP1), 2
                    ' BRB(cOP1).Campo(cOP2), 3 BRD(cOP1), 4 BRG(cOP1), 5 the constant. The last
                    ' digit picks the type: 0 date, 1 number, 2 string. The value is placed in the
                    ' shared M_SArg and then stored by M_s76Push, so functions pop their arguments
                    ' in reverse order.
                    Select Case SubOp
                        'PUSH VALOR DA VR
                        Case 100
                            M_SArg.Data = BVR(cOP1).Data
                            M_s76Push(0)
                        Case 101
                            M_SArg.Num = BVR(cOP1).Num
                            M_s76Push(1)
                        Case 102
                            M_SArg.Str = BVR(cOP1).Str
                            M_s76Push(2)
                        'PUSH VALOR DA VAR RB[1].campo[2]
                        Case 201
                            ' The rubric field is pushed as it is, with no clamping and no
                            ' rounding.
                            M_SArg.Num = BRB(cOP1).Campo(cOP2)
                            M_s76Push(1)
                        'PUSH VALOR DA VAR. LOCAL
                        Case 300
                            M_SArg.Data = BRD(cOP1).Data
                            M_s76Push(0)
                        Case 301
                            M_SArg.Num = BRD(cOP1).Num
                            M_s76Push(1)
                        Case 302
                            M_SArg.Str = BRD(cOP1).Str
                            M_s76Push(2)
                        'PUSH VALOR DA VAR. GLOBAL
                        Case 400
                            M_SArg.Data = BRG(cOP1).Data
                            M_s76Push(0)
                        Case 401
                            M_SArg.Num = BRG(cOP1).Num
                            M_s76Push(1)
                        Case 402
                            M_SArg.Str = BRG(cOP1).Str
                            M_s76Push(2)
                        'PUSH VALOR DA CONSTANTE
                        Case 500
                            ' A date constant is pushed as raw text without a date check. A
                            ' numeric constant is converted with CDbl first.
                            M_SArg.Data = Val_Regra
                            M_s76Push(0)
                        Case 501
                            M_SArg.Num = CDbl(Val_Regra)
                            M_s76Push(1)
                        Case 502
                            M_SArg.Str = Val_Regra
                            M_s76Push(2)
                    End Select

                '*************************************************************
                ' SECAO DE FUNCOES
                '*************************************************************
                Case 5
                    ' Ao final desta rotina, pode ocorrer erro de execucao interna
                    M_fMaqRTErro = False
                    ' cOP1 picks the result group: 0 writes ObjRet.Data, 1 ObjRet.Num, 2
                    ' ObjRet.Str, and any other value runs a command. cOP2 picks the function
                    ' within that group. Arguments come off the stack last-pushed first. Empty
                    ' cases pop nothing and leave ObjRet unchanged.
                    Select Case cOP1
                        '--- FUNCOES QUE RETORNAM DATA
                        Case 0
                            Select Case cOP2
                                ' Pops the unit, then the amount, then the date, so the rule
                                ' pushes date, amount, unit. Unit D, M or A (uppercased first)
                                ' adds days, months or years through DateAdd6; for example, amount
                                ' -1 with unit M moves back one month. Any other unit leaves
                                ' ObjRet.Data unchanged.
                                Case 24
                                    M_s76Pop(2)
                                    Arg2.Str = UCase(M_SArg.Str)
                                    M_s76Pop(1)
                                    Arg2.Num = M_SArg.Num
                                    M_s76Pop(0)
                                    Arg2.Data = M_SArg.Data
                                    ' A value that IsDate rejects reports warning 22 with the
                                    ' function name and ends the rule.
                                    If Not IsDate(Arg2.Data) Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: CalcData")
                                        GoTo FimErro
                                    End If
                                    Select Case Arg2.Str
                                        Case "D"
                                            ObjRet.Data = VB6VariantMethods.DateAdd6("d", Arg2.Num, Arg2.Data)
                                        Case "M"
                                            ObjRet.Data = VB6VariantMethods.DateAdd6("m", Arg2.Num, Arg2.Data)
                                        Case "A"
                                            ObjRet.Data = VB6VariantMethods.DateAdd6("yyyy", Arg2.Num, Arg2.Data)
                                    End Select
                                ' The last value pushed becomes the year, then the month, then the
                                ' day, so the rule pushes day, month, year. They are joined as
                                ' day/month/year text, formatted as dd/mm/yyyy and checked with
                                ' IsDate; a failure ends with warning 22.
                                Case 30
                                    M_s76Pop(1)
                                    Arg1.Num = M_SArg.Num
                                    M_s76Pop(1)
                                    Arg2.Num = M_SArg.Num
                                    M_s76Pop(1)
                                    Arg3.Num = M_SArg.Num
                                    ObjRet.Data = VB6Methods.Format6(Arg3.Num & "/" & Arg2.Num & "/" & Arg1.Num, "dd/mm/yyyy", 0, 0)
                                    If Not IsDate(ObjRet.Data) Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: MontaData")
                                        GoTo FimErro
                                    End If
                                Case 38
                                    ObjRet.Data = f0038()
                                    ' Each delegated helper is followed by a check of
                                    ' M_fMaqRTErro, which was cleared just before the dispatch. A
                                    ' set flag ends the rule through FimErro.
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 43
                                    ObjRet.Data = f0043()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 50
                                    ObjRet.Data = DataUltimoDissidio()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 51
                                Case 52
                                    ObjRet.Data = f0052()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 53
                                    ObjRet.Data = f0053()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 100
                                    ObjRet.Data = DataUltimoFinalFerias()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 101
                                    ObjRet.Data = f0101()
                                    If M_fMaqRTErro Then GoTo FimErro
                            End Select

                        '--- FUNCOES QUE RETORNAM NUMERICO
                        Case 1
                            Select Case cOP2
                                Case 14
                                    ' A BuscaCache failure does not go through FimErro. It sets
                                    ' M_iCodErro to 7 and raises error 17, so ErrHandler logs the
                                    ' error and the routine returns -1.
                                    ObjRet.Num = BuscaCache()
                                    If M_fMaqRTErro Then
                                        M_iCodErro = 7
                                        Err.Raise(17) 'Forca erro de divisao
                                    End If
                                Case 15
                                    ObjRet.Num = BuscaAcm()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 16, 17
                                Case 18
                                    ObjRet.Num = f0018A()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 19
                                Case 20
                                    ObjRet.Num = f0020A()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 21
                                    ObjRet.Num = f0021()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 22
                                    ' Three numbers are popped. The last pushed becomes the first
                                    ' argument of CR_fArredondaCalculo, the middle one the second,
                                    ' and the first pushed the third. The first and third are
                                    ' converted with CShort.
                                    M_s76Pop(1)
                                    Arg2.Num = M_SArg.Num
                                    M_s76Pop(1)
                                    Arg3.Num = M_SArg.Num
                                    M_s76Pop(1)
                                    Arg1.Num = M_SArg.Num
                                    ObjRet.Num = oDll.CR_fArredondaCalculo(CShort(Arg2.Num), Arg3.Num, CShort(Arg1.Num))
                                    If M_fMaqRTErro Then GoTo FimErro
                                ' Pops the unit, then the end date, then the start date (pushed as
                                ' start, end, unit), and checks each date. D, M and A count day,
                                ' month or year boundaries from start to end through DateDiff6, so
                                ' the count is negative when the end is earlier. Any other unit
                                ' leaves ObjRet.Num unchanged.
                                Case 23
                                    M_s76Pop(2)
                                    Arg2.Str = M_SArg.Str 'Tipo de verificacao (dia, mes, ano)
                                    M_s76Pop(0)
                                    Arg3.Data = M_SArg.Data 'Data final
                                    If Not IsDate(M_SArg.Data) Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: DifData")
                                        GoTo FimErro
                                    End If
                                    M_s76Pop(0)
                                    Arg2.Data = M_SArg.Data 'Data inicial
                                    If Not IsDate(M_SArg.Data) Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: DifData")
                                        GoTo FimErro
                                    End If
                                    Select Case Arg2.Str
                                        'Diferenca de dias
                                        Case "D"
                                            ObjRet.Num = VB6VariantMethods.DateDiff6("d", Arg2.Data, Arg3.Data, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                        'Diferenca de meses
                                        Case "M"
                                            ObjRet.Num = VB6VariantMethods.DateDiff6("m", Arg2.Data, Arg3.Data, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                        'Diferenca de anos
                                        Case "A"
                                            ObjRet.Num = VB6VariantMethods.DateDiff6("yyyy", Arg2.Data, Arg3.Data, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                    End Select
                                Case 24
                                Case 25
                                    ' The result is inverted: 1 when the popped value is not a
                                    ' date, and 0 when it is.
                                    M_s76Pop(0)
                                    If Not IsDate(M_SArg.Data) Then
                                        ObjRet.Num = 1
                                    Else
                                        ObjRet.Num = 0
                                    End If
                                Case 26
                                    'Funcao que retorna uma parte de uma data
                                    'Exemplo: DiaMes=ParteData("D", EncontraCpo(2.101,3))
                                    M_s76Pop(2)
                                    Arg1.Str = M_SArg.Str
                                    M_s76Pop(0)
                                    Arg2.Data = M_SArg.Data
                                    If Not IsDate(Arg2.Data) Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: ParteData")
                                        GoTo FimErro
                                    End If
                                    Select Case Arg1.Str
                                        'Obtem apenas o dia
                                        Case "D"
                                            ObjRet.Num = Day(CDate(Arg2.Data))
                                        'Obtem apenas o mes
                                        Case "M"
                                            ObjRet.Num = Month(CDate(Arg2.Data))
                                        'Obtem apenas o ano
                                        Case "A"
                                            ObjRet.Num = Year(CDate(Arg2.Data))
                                    End Select
                                Case 27
                                    ' Pops a date, checks it, then passes its month and year as
                                    ' Short values to CR_fUltimoDiaMes.
                                    M_s76Pop(0)
                                    If Not IsDate(M_SArg.Data) Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: UltDiaMes")
                                        GoTo FimErro
                                    End If
                                    Arg1.Num = Month(CDate(M_SArg.Data))
                                    ObjRet.Num = oDll.CR_fUltimoDiaMes(CShort(Arg1.Num), CShort(Year(CDate(M_SArg.Data))))
                                Case 28
                                Case 29
                                    ObjRet.Num = f0029()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 30
                                Case 31
                                    ' Function 31 always yields 0 and pops nothing.
                                    ObjRet.Num = 0
                                Case 32
                                    ' Pops a rubric index and returns its Proc mark, which every
                                    ' rubric assignment in this routine sets to 1.
                                    M_s76Pop(1)
                                    ObjRet.Num = BRB(CInt(M_SArg.Num)).Proc
                                Case 33
                                    ObjRet.Num = f0033()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 34
                                Case 35
                                    ObjRet.Num = f0035()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 36
                                Case 37
                                    ' Pops the selector first, then the rubric index, so the rule
                                    ' pushes the rubric index before the selector. When
                                    ' FPG.FolhaComplem is 0 the result is always 0. Otherwise it
                                    ' is BRBX Ref for selector 0 and BRBX Vlr for any other
                                    ' selector.
                                    M_s76Pop(1)
                                    ObjRet.Num = M_SArg.Num '0 para referencia, outro valor para valor
                                    M_s76Pop(1)
                                    Arg1.Num = M_SArg.Num
                                    If FPG.FolhaComplem = 0 Then
                                        ObjRet.Num = 0
                                    Else
                                        If ObjRet.Num = 0 Then
                                            ObjRet.Num = BRBX(CInt(Arg1.Num)).Ref
                                        Else
                                            ObjRet.Num = BRBX(CInt(Arg1.Num)).Vlr
                                        End If
                                    End If
                                Case 38
                                    ObjRet.Num = f0038()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 39
                                    ObjRet.Num = f0039()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 40, 41
                                Case 42
                                    ' Pops the mode, then two dates. Arg2 receives the date pushed
                                    ' last and Arg3 the one pushed first. Both are passed, with
                                    ' BRD(17).Str and the mode as a Short, to M_f76DiasCalendario.
                                    M_s76Pop(1)
                                    Arg1.Num = M_SArg.Num '30 = em meses de 30 dias e 0 para meses reais
                                    M_s76Pop(0)
                                    Arg2.Data = M_SArg.Data
                                    M_s76Pop(0)
                                    Arg3.Data = M_SArg.Data
                                    ObjRet.Num = M_f76DiasCalendario(BRD(17).Str, CShort(Arg1.Num), Arg2.Data, Arg3.Data)
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 43, 44, 45, 46
                                Case 47
                                    ObjRet.Num = f0047()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 48, 49, 50
                                Case 51
                                    ObjRet.Num = NroPontosBeneficio()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 52, 53
                                Case 54
                                    ObjRet.Num = f0054()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 76
                                    ' Pops a string and normalises it with CR_fFormataValor. Text
                                    ' that IsNumeric6 rejects gives 0 instead of raising a
                                    ' conversion error.
                                    M_s76Pop(2)
                                    Val_Funcao = oDll.CR_fFormataValor(M_SArg.Str) 'Troca virgula por ponto
                                    If Not VB6Methods.IsNumeric6(Val_Funcao) Then
                                        'String nao numerica
                                        ObjRet.Num = 0
                                    Else
                                        ObjRet.Num = CDbl(Val_Funcao)
                                    End If
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 80
                                    'Retorna o ano de uma data
                                    ObjRet.Num = f0080()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 82
                                    'Retorna o dia de uma data
                                    ObjRet.Num = f0082()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 85
                                    'Retorna o mes de uma data
                                    ObjRet.Num = f0085()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 88
                                    'Retorna a hora de uma data
                                    ObjRet.Num = f0088()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 92
                                    ObjRet.Num = f0092()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 93
                                    ObjRet.Num = f0093()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 94
                                Case 95
                                    ObjRet.Num = f0095()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 99
                                    ObjRet.Num = f0096()
                                    If M_fMaqRTErro Then GoTo FimErro
                            End Select

                        '--- FUNCOES QUE RETORNAM STRING
                        Case 2
                            Select Case cOP2
                                Case 38
                                    ObjRet.Str = f0038()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 44
                                    M_s76Pop(0)
                                    If Not IsDate(M_SArg.Data) Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: MontaData")
                                        GoTo FimErro
                                    End If
                                    ' Weekday6 with first day 1 counts from Sunday, so values 1 to
                                    ' 7 map to the three-letter names from DOM to SAB.
                                    Select Case VB6Support.Weekday6(CDate(M_SArg.Data), 1)
                                        Case 1
                                            ObjRet.Str = "DOM"
                                        Case 2
                                            ObjRet.Str = "SEG"
                                        Case 3
                                            ObjRet.Str = "TER"
                                        Case 4
                                            ObjRet.Str = "QUA"
                                        Case 5
                                            ObjRet.Str = "QUI"
                                        Case 6
                                            ObjRet.Str = "SEX"
                                        Case 7
                                            ObjRet.Str = "SAB"
                                    End Select
                                Case 59
                                    ObjRet.Str = f0059()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 61
                                    ' Pops the count, then the string (pushed as string, count),
                                    ' and returns that many leftmost characters. A count larger
                                    ' than the string returns the whole string.
                                    M_s76Pop(1)
                                    Arg2.Num = M_SArg.Num
                                    M_s76Pop(2)
                                    Arg1.Str = M_SArg.Str
                                    ObjRet.Str = Left(Arg1.Str, CInt(Arg2.Num))
                                Case 74
                                    ObjRet.Str = f0074()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 77
                                    ' Pops the length, then the start, then the string (pushed as
                                    ' string, start, length), and returns Mid of the string. For
                                    ' example, "ABCDEF" with start 2 and length 3 gives "BCD". A
                                    ' start or length of zero or less reports warning 22 and ends
                                    ' the rule.
                                    M_s76Pop(1)
                                    Arg2.Num = M_SArg.Num
                                    M_s76Pop(1)
                                    Arg3.Num = M_SArg.Num
                                    M_s76Pop(2)
                                    Arg1.Str = M_SArg.Str
                                    If Arg2.Num <= 0 Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: ParteCampoDefinido")
                                        GoTo FimErro
                                    End If
                                    If Arg3.Num <= 0 Then
                                        lRetorna = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: ParteCampoDefinido")
                                        GoTo FimErro
                                    End If
                                    ObjRet.Str = Mid(Arg1.Str, CInt(Arg3.Num), CInt(Arg2.Num))
                                Case 89
                                    ObjRet.Str = f0089()
                                    If M_fMaqRTErro Then GoTo FimErro
                            End Select

                        '--- COMANDOS
                        Case Else
                            ' Commands mostly act on shared state through helper routines. Among
                            ' these cases, only 34 (as scratch space) and 100 (for its result)
                            ' write ObjRet.
                            Select Case cOP2
                                Case 34
                                    ' Pops the decimals, then the field index, then the rubric
                                    ' index. It sets the Decim that later rubric assignments pass
                                    ' to CR_fTrunca. For example, pushing rubric 12, field 1, then
                                    ' 2 makes later writes to BRB(12).Campo(1) keep two decimals.
                                    M_s76Pop(1)
                                    ObjRet.Num = M_SArg.Num
                                    M_s76Pop(1)
                                    Arg1.Num = M_SArg.Num
                                    M_s76Pop(1)
                                    iCont = CInt(M_SArg.Num)
                                    BRB(iCont).Decim(CInt(Arg1.Num)) = CShort(ObjRet.Num)
                                Case 36
                                    ' Requires the rubric whose index is held in BRD(56).Num to
                                    ' have Nat 2; otherwise message 8 ends the rule. The popped
                                    ' number is then passed to M_f76SetDescRFixa with 0, and a
                                    ' False result ends the rule with warning 254.
                                    If BRB(CInt(BRD(56).Num)).Nat <> 2 Then
                                        lRetorna = M_fMsgErro(8, M_sMsgErro(8), crEnumTipoErro.crErro, "Processador PDR")
                                        GoTo FimErro
                                    End If
                                    M_s76Pop(1)
                                    If Not M_f76SetDescRFixa(CShort(M_SArg.Num), 0) Then
                                        lRetorna = M_fMsgErro(254, "", crEnumTipoErro.crAviso, "Comando: SetProcRFixa")
                                        GoTo FimErro
                                    End If
                                Case 41
                                    c0041()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 46
                                    c0046()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 48
                                    c0048()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 49
                                    BuscaStatus()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 55
                                    c0055()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 56
                                    c0056()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 58
                                    c0058()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 60
                                    c0060()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 62
                                    c0062()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 63
                                    c0063()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 64
                                    c0064()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 65
                                    c0065()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 66
                                    EstEleicoesDiretoria()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 67
                                    c0067()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 68
                                    c0068()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 72
                                    c0072()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 73
                                    c0073()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 75
                                    c0075()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 78
                                    c0078()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 79
                                    c0079()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 81
                                    c0081()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 83
                                    BuscaFuncaoConfianca()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 84
                                    BuscaDescontoAdtoFerias()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 86
                                    BuscaLicencaPremio()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 87
                                    c0087()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 90
                                    c0090()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 91
                                    c0091()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 92
                                    c0092()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 94
                                    BUSCALICENCAPREMIOCASO11MENSAL()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 96
                                    CalcRatBenef()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 97
                                    c0097()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 98
                                    c0098()
                                    If M_fMaqRTErro Then GoTo FimErro
                                Case 100
                                    ' Membership test. Pops the type code (0 date, 1 number, 2
                                    ' string), then the value to find, then a count N, then up to
                                    ' N candidates compared with that value. The rule therefore
                                    ' pushes candidates, count, value, type. For example, "A",
                                    ' "B", count 2, value "b", type 2 gives 1, because strings are
                                    ' uppercased; no match gives 0.
                                    M_s76Pop(1)
                                    Arg2.Num = M_SArg.Num
                                    M_s76Pop(CShort(Arg2.Num))
                                    If Arg2.Num = 0 Then
                                        Arg3.Data = M_SArg.Data
                                    ElseIf Arg2.Num = 1 Then
                                        Arg3.Num = M_SArg.Num
                                    Else
                                        Arg3.Str = M_SArg.Str
                                    End If
                                    M_s76Pop(1)
                                    Arg1.Num = M_SArg.Num
                                    lRetorna = 0
                                    For iCont = 1 To CInt(Arg1.Num)
                                        M_s76Pop(CShort(Arg2.Num))
                                        Select Case Arg2.Num
                                            Case 0
                                                If M_SArg.Data = Arg3.Data Then
                                                    lRetorna = 1
                                                    Exit For
                                                End If
                                            Case 1
                                                If M_SArg.Num = Arg3.Num Then
                                                    lRetorna = 1
                                                    Exit For
                                                End If
                                            Case 2
                                                If UCase(M_SArg.Str) = UCase(Arg3.Str) Then
                                                    lRetorna = 1
                                                    Exit For
                                                End If
                                        End Select
                                        System.Windows.Forms.Application.DoEvents()
                                    Next
                                    ObjRet.Num = lRetorna
                            End Select
                    End Select

                '******************************************************************
                ' DESVIO E CHAMADA A PROCEDIMENTO: CALL [PROCEDIMENTO]
                '******************************************************************
                Case 6
                    ' SubOp 10 is an unconditional jump, 20 calls another rule, and 30 returns to
                    ' the caller.
                    Select Case SubOp
                        Case 10
                            ' The jump uses the same minus-one target as the conditional branches.
                            iRetC = iProcNumVet
                        Case 20
                            'Salva o contexto da regra em processamento
                            With M_CXT
                                ' The saved IP is the index of the call record itself, with its
                                ' line and the caller's code. M_s76PushEx stores M_CXT on the
                                ' context stack, so nested calls unwind in reverse order.
                                .IP = iRetC
                                .Linha = iLin
                                .Regra = pRegra
                            End With
                            M_s76PushEx()

                            ' The constant holds the code of the rule being called. If that rule
                            ' is not in memory, message 12 is reported with the code and the
                            ' routine ends.
                            lRetorna = M_fGetEndMemoria(Val_Regra)
                            If lRetorna = -1 Then
                                lRetorna = M_fMsgErro(12, M_sMsgErro(12) & "(" & Val_Regra & ")", crEnumTipoErro.crErro, "Processador PDR")
                                GoTo FimErro
                            End If

                            iRetC = lRetorna
                            iNumReg = iRetC - 1
                            M_iExPtr = iRetC
                            iRetC = iRetC - 1

                            ' Em uma regra independente ja deve ter sido colocada em memoria
                            If Not M_f76RegraIndependente(Val_Regra) Then
                                lRetorna = M_fMsgErro(132, M_sMsgErro(13) & "(" & Val_Regra & ")", crEnumTipoErro.crErro, "Processador PDR")
                                GoTo FimErro
                            End If

                            ' pRegra is switched before VerificaMonitor so the monitor loads the
                            ' called rule's image. Return code 8 resumes after the Select, and
                            ' execution continues with the called rule's first record.
                            pRegra = Val_Regra
                            vPilhaOrigem.Push(8)
                            GoTo VerificaMonitor
RetGosub8:
                        Case 30
                            M_s76PopEx()
                            pRegra = M_CXT.Regra
                            iLin = M_CXT.Linha
                            iRetC = M_CXT.IP
                            iNumReg = iRetC - iLin
                            M_iExPtr = iRetC

                            ' The caller's code is looked up through M_fGetVetMemoria, then the
                            ' monitor reloads its image, with return code 9 coming back here.
                            lRetorna = M_fGetVetMemoria(pRegra)
                            vPilhaOrigem.Push(9)
                            GoTo VerificaMonitor
RetGosub9:
                    End Select

                '******************************************
                ' CODIGO PARA INICIALIZAR VARIAVEL
                '******************************************
                Case 7
                    ' Declares a VR: the constant is its name, cOP2 its type (0 date, 1 number, 2
                    ' string), and the variable is marked as in use. Its value is reset to empty
                    ' text for dates and strings, or 0 for numbers; other type codes keep the
                    ' earlier value.
                    BVR(cOP1).Nome = Val_Regra
                    BVR(cOP1).Tipo = cOP2
                    BVR(cOP1).EmUso = True
                    Select Case cOP2
                        Case 0
                            BVR(cOP1).Data = ""
                        Case 1
                            BVR(cOP1).Num = 0
                        Case 2
                            BVR(cOP1).Str = ""
                    End Select

                '***********************************
                ' MENSAGEM DA REGRA
                '***********************************
                Case 8
                    ' Writes the rule's message text, followed by the values of PES.lNroMatr and
                    ' BRD(9).Num, to the status output.
                    M_sWriteStatus("** Msg. da Regra: '" & Val_Regra & "'")
                    M_sWriteStatus("** Matr:" & PES.lNroMatr & " (Filial: " & BRD(9).Num & ")")
                    ' cOP1 1 ends the rule with the error held in M_iCodErro. Any other value only
                    ' logs the message and continues.
                    Select Case cOP1
                        Case 1
                            ' Finaliza processamento devido a um erro na regra
                            lRetorna = M_fMsgErro(M_iCodErro, M_sMsgErro(M_iCodErro), crEnumTipoErro.crErro, "Processador PDR")
                            GoTo FimErro
                    End Select

                '*************************************************************
                ' CODIGO PARA FIM DE BLOCO
                '*************************************************************
                Case 9
                    ' SubOp 10 does nothing, 20 sets sGrava of rubric cOP1 to cOP2, 30 ends the
                    ' rule normally, and 40 ends it at once with result 11.
                    Select Case SubOp
                        Case 10
                        Case 20
                            BRB(cOP1).sGrava = cOP2
                        Case 30
                            ' After this flag is set, the increment still runs, and the loop test
                            ' then exits with result 0. In monitor mode M_fFimReg is also set.
                            bMemExec = True
                            ' Modo "tracer"
                            If M_fModoExec = 2 Then
                                fMonitor.txInstr.Text = "Fim"
                                M_fFimReg = True
                            End If
                        Case 40
                            ' Result 11 jumps straight to the shared cleanup, skipping the
                            ' assignment of 0 after the loop.
                            M_f76SoftCalc = 11
                            GoTo ContinuaDesvio
                    End Select
            End Select

            ' Step control for monitor mode. When M_fCtrMon is 0 (single step), M_fSegue is
            ' cleared so the next record with a source line waits. Any other setting sets it to
            ' True (-1), so execution keeps running.
            If M_fModoExec = 2 Then
                If M_fCtrMon = 0 Then
                    M_fSegue = False
                Else
                    M_fSegue = -1
                End If
            End If
            ' Advancing by one after every instruction is why branch targets and call addresses
            ' are stored one lower than the record to run.
            iRetC = iRetC + 1
            System.Windows.Forms.Application.DoEvents()

        Loop

        ' Normal completion through bMemExec returns 0.
        M_f76SoftCalc = 0

' Every exit passes here. Resetting the operand stack pointer and erasing the context stack means
' the next run starts empty, even after a failure inside a called rule.
ContinuaDesvio:
        M_iSP = -1
        Erase M_CSTK

        Exit Function

ErrHandler:
        ' Error 380 is ignored: execution resumes at the statement after the one that raised it.
        If Err.Number = 380 Then 'provisorio
            Resume Next
        End If

        ' Any other error is logged with its number and description as information. Erro receives
        ' the rule and line, the failure flag is set, and Resume ContinuaDesvio clears the error
        ' state before the cleanup.
        lRetorna = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crInformacao, "Processador PDR")
        Erro.CodRegra = pCodRegra
        Erro.NroLinha = iLin
        M_fMaqRTErro = True
        M_f76SoftCalc = -1
        Resume ContinuaDesvio
        Resume

FimErro:
        ' Failures already reported end here. Erro.CodRegra gets pCodRegra, the code this routine
        ' was started with, while NroLinha is iLin within whichever rule was running, including a
        ' called one.
        Erro.CodRegra = pCodRegra
        Erro.NroLinha = iLin
        M_fMaqRTErro = True
        M_f76SoftCalc = -1
        GoTo ContinuaDesvio

        '------------------------------------------------------------------------------
        ' Atualizacao da base apos a execucao de um calculo
        '------------------------------------------------------------------------------
Atualizacao:
        ' M_fAcumulaBase receives the rubric, the value just stored (kept in ObjRet.Num by every
        ' caller of this block), 0 and the field. A False result ends the rule.
        If M_fAcumulaBase(CShort(Op1), ObjRet.Num, 0, CShort(Op2)) = False Then
            GoTo FimErro
        End If
        ' verifica se eh indice de rubrica. Se for, calcula complemento de salario
        If BRB(Op1).Nat = 3 And Op2 = 1 Then
            ' M_fComplementar runs only for field 1 of a rubric with Nat 3, and its failure ends
            ' the rule.
            If M_fComplementar(Op1) = False Then
                GoTo FimErro
            End If
        End If
        If M_fModoExec = 2 Then
            ' Writing the breakpoint rubric M_iRubBrk beeps twice, switches the monitor to single
            ' step and shows the rule in List2. A failure to load the rule image ends the rule.
            If Op1 = M_iRubBrk Then
                Call Beep()
                Call Beep()
                ' Configura o monitor para o "step"
                M_fCtrMon = 0
                M_fSegue = False
                ' Apresenta trecho da regra no monitor
                If Not M_fCarregaImagemRegra(pRegra) Then
                    GoTo FimErro
                End If
                fMonitor.List2.Visible = True
                fMonitor.List1.Visible = False
                fMonitor.List2.Refresh()
            End If
        End If
        ' Control goes back through RetornoGosub, whose popped code picks the RetGosub label to
        ' resume at.
        GoTo RetornoGosub

VerificaMonitor: 'Execucao somente no modo debug
        ' This block runs at the start and after each call and return. M_fCtrMon 2 runs without
        ' pausing; any other value reloads the rule image and pauses at the next record that has a
        ' source line.
        If M_fModoExec = 2 Then
            If M_fCtrMon = 2 Then
                M_fSegue = -1
            Else
                lRetorna = M_fCarregaImagemRegra(pRegra)
                fMonitor.List2.Refresh()
                M_fSegue = False
            End If

            ' When the running rule's trimmed code matches the breakpoint rule M_sRegBrk, the rule
            ' is shown with two beeps and execution pauses.
            If M_sRegBrk = Trim(pRegra) Then
                ' Apresenta trecho da regra no monitor
                lRetorna = M_fCarregaImagemRegra(pRegra)
                fMonitor.List2.Visible = True
                fMonitor.List1.Visible = False
                fMonitor.List2.Refresh()
                Call Beep()
                Call Beep()
                M_fSegue = False
            End If
        End If

RetornoGosub:
        ' Reaching this point with an empty stack means no return code was pushed. Raising error 3
        ' sends that case to ErrHandler, which ends the rule with -1.
        If vPilhaOrigem.Count = 0 Then
            Err.Raise(3)
        End If
        ' Code 1 resumes at Continua. Codes 2 to 7 resume the rubric assignment from ObjRet, VR,
        ' RB, RI, RG or the constant, in that order. Code 8 resumes after a call and 9 after a
        ' return. Any new jump to a shared block needs its own code and label here.
        Select Case vPilhaOrigem.Pop()
            Case 1
                GoTo Continua
            Case 2
                GoTo RetGosub2
            Case 3
                GoTo RetGosub3
            Case 4
                GoTo RetGosub4
            Case 5
                GoTo RetGosub5
            Case 6
                GoTo RetGosub6
            Case 7
                GoTo RetGosub7
            Case 8
                GoTo RetGosub8
            Case 9
                GoTo RetGosub9
        End Select

    End Function
End Module
