' Computes a benefit charge for the current person and their dependents, split into an employer
' total and an employee total that are written to BVR slots taken from the argument stack. c0041
' parses a benefit code with an optional table suffix, finds that benefit's entry chain in BFX_E,
' reads the person's benefit options joined with dependents, and for each option row walks the
' chain until an entry matches by plan, beneficiary type and band, age range or salary band.
' Internal subroutines are reached by GoTo and come back through Retorno_e0041, which pops a
' return code pushed onto aLstBenef before each jump. Medical-assistance charges are also recorded
' in FICHAFINANC_DETALHE_BENEF.
Option Strict Off
Option Explicit On

Imports System.Text
Imports ADODB
Imports CRLib80
Imports CRSql80
Imports VBLibrary.VB6Methods

Partial Friend Module M_PdrLib

    ''' <summary>
    ''' Pops the employer-total slot, the employee-total slot and the benefit code, computes both
    ''' totals and stores them into BVR at those slots; on any failure both slots are set to 0 and
    ''' M_fMaqRTErro is set True.
    ''' </summary>
    Public Sub c0041()
        'Rubricas tipo Benefício

        Dim rdRecordset As ADODB.Recordset
        ' Used for the salary-history lookup in Pct_NextFaixa.
        Dim rdRsRubDesconto As ADODB.Recordset
        ' Reused by all three TABELA_FAIXA lookups: salary bands, service-time bands and the band
        ' number for mode 3.
        Dim rdRsDivSalarial As ADODB.Recordset
        ' Holds the existence check on FICHAFINANC_DETALHE_BENEF made before a medical-assistance
        ' row is inserted.
        Dim rdRsRubAssistMed As ADODB.Recordset

        Dim sSql As StringBuilder
        ' Collects INSERTs deferred when M_iClasseBD is 2; they run as one batch only after every
        ' option row is processed, so any error exit drops them.
        Dim sSqlIn As StringBuilder

        ' Also used as scratch for separator positions returned by InStr while the benefit code is
        ' parsed.
        Dim iLastErro As Short
        Dim iUltDiaMes As Short

        Dim sTpBenef As String
        Dim sDtNascBenef As String

        ' iNroFaixa receives the bopEnquadramento column and iNroDepend the bopNroFaixa column.
        Dim iNroFaixa As Short
        Dim iNroDepend As Short

        Dim iIndBenef As Short
        Dim iInd As Short
        ' Position of '*' in the benefit code; the text after it is the BRB table index.
        Dim iNroPosMatriz As Short

        Dim dBFXValor As Double
        Dim dVlImportePatr As Double
        Dim dVlImporteFunc As Double

        Dim dTotEmpresa As Double
        Dim dTotFunc As Double

        Dim sCdBenef As String
        Dim sTabela As String
        Dim sTabPlano As String
        ' BVR indexes where the employer and employee totals are written.
        Dim dPosBenef As Double
        Dim dPosPartic As Double

        Dim iNumTabela As Short
        Dim sPlano As String

        Dim dVlSalRub As Double
        Dim dVlPercLimite As Double
        Dim dVlFatorMultiplic As Double
        Dim dVlFatorDivisao As Double

        Dim sCodEmpr As String
        Dim iQtdMesesSal As Short
        Dim iQtdMesesBen As Short

        ' Table mode from the code suffix: 0 none, 1 '#' salary-band table, 2 '%' service-time
        ' table, 3 '&' plan band by BRB salary, 4 '#...*n' salary-band table with the salary taken
        ' from BRB(n).
        Dim iTpTabela As Short
        ' Band number appended to the plan code in mode 3.
        Dim iVlFaixa As Short

        ' Set True once an age-band entry has charged the current option row, so the Ret_Tab
        ' labels move to the next row instead of the next entry.
        Dim Prim_vez_e0041 As Boolean

        ' Fields are bound once by index right after the query, so the SELECT column order must
        ' stay as written.
        Dim rdFld_NroDepend As ADODB.Field
        Dim rdFld_CdPlano As ADODB.Field
        Dim rdFld_NroFaixa As ADODB.Field
        Dim rdFld_IndEnqdDepend As ADODB.Field
        Dim rdFld_TpBenef As ADODB.Field
        Dim rdFld_dtNascBenef As ADODB.Field
        Dim rdFld_NumeroDigito As ADODB.Field
        Dim rdFld_dtInclusaoBenef As ADODB.Field

        ' Bound to TABELA_FAIXA columns 0 to 2: upper limit, tbfFatorMultiplic and
        ' tbfFatorDivisao, whatever these variable names suggest.
        Dim rdFld_LimiteSup As ADODB.Field
        Dim rdFld_DivisaoSalarial As ADODB.Field
        Dim rdFld_PercPatrocinador As ADODB.Field

        Dim rdFld_LimiteSupTempo As ADODB.Field
        Dim rdFld_FatorMultTempo As ADODB.Field
        Dim rdFld_FatorDivTempo As ADODB.Field

        Dim rdFld_LimiteSupFaixa As ADODB.Field
        Dim rdFld_NroFaixaTab As ADODB.Field

        ' Return-address stack for the GoTo subroutines: each jump pushes a code 1 to 10 and
        ' Retorno_e0041 pops it to resume at the matching label; nested calls work because the
        ' inner code sits on top.
        Dim aLstBenef As Generic.Stack(Of Integer)

        aLstBenef = New Generic.Stack(Of Integer)

        ' Any runtime error, including Err.Raise(3) on an empty return stack, lands in Erro_c0041.
        On Error GoTo Erro_c0041

        sSql = New StringBuilder

        iLastErro = M_fMsgErro(0, "", crCritico, "")

        sSqlIn = New StringBuilder

        ' Arguments are read in order: employer slot, employee slot, then the benefit code as
        ' text, each taken from M_SArg after its pop.
        M_s76Pop(1)
        dPosBenef = M_SArg.Num

        M_s76Pop(1)
        dPosPartic = M_SArg.Num

        M_s76Pop(2)
        sCdBenef = M_SArg.Str

        ' Splits on the first separator found in the order '#', '%', '&'. Example: 'AB#TX*3' has
        ' '#' at 3 and '*' at 6, giving code 'AB', table Mid(s, 4, 2) = 'TX', number 3 and mode 4;
        ' 'AB#TX' gives mode 1 with table 'TX'.
        iLastErro = InStr(Trim(sCdBenef), "#")

        If iLastErro Then
            sTabela = Trim(sCdBenef)
            sCdBenef = Mid(sTabela, 1, iLastErro - 1)
            iNroPosMatriz = InStr(Trim(sTabela), "*")

            If iNroPosMatriz Then
                sTabPlano = Mid(sTabela, iLastErro + 1, iNroPosMatriz - (iLastErro + 1))
                iNumTabela = Val(Mid(sTabela, (iNroPosMatriz + 1)))
                iTpTabela = 4
            Else
                sTabPlano = Mid(sTabela, (iLastErro + 1))
                iTpTabela = 1
            End If
        Else
            ' '%' always gives mode 2, with everything after it as the table code.
            iLastErro = InStr(Trim(sCdBenef), "%")
            If iLastErro Then
                sTabela = Trim(sCdBenef)
                sCdBenef = Mid(sTabela, 1, iLastErro - 1)
                sTabPlano = Mid(sTabela, (iLastErro + 1))
                iTpTabela = 2
            Else
                ' '&' gives mode 3; without a '*' the table code is empty and the table number 0.
                iLastErro = InStr(Trim(sCdBenef), "&")
                If iLastErro Then
                    sTabela = Trim(sCdBenef)
                    sCdBenef = Mid(sTabela, 1, iLastErro - 1)
                    iNroPosMatriz = InStr(Trim(sTabela), "*")
                    If iNroPosMatriz Then
                        sTabPlano = Mid(sTabela, iLastErro + 1, iNroPosMatriz - (iLastErro + 1))
                        iNumTabela = Val(Mid(sTabela, (iNroPosMatriz + 1)))
                    Else
                        sTabPlano = ""
                        iNumTabela = 0
                    End If
                    iTpTabela = 3
                Else
                    iTpTabela = 0
                    sTabPlano = ""
                End If
            End If
        End If

        ' An empty code, such as one that starts with its separator, aborts with message 24.
        If Trim(sCdBenef) = "" Then
            iLastErro = M_fMsgErro(24, "", crAviso, "Comando: CalcBenefício")
            GoTo SaiCalcBeneficio_0041
        End If

        ' BNF_E maps a benefit code to the head index of its BFX_E chain; only the argument side
        ' is uppercased, so a match needs the BNF_E code in uppercase.
        iIndBenef = -1

        For iInd = 0 To UBound(BNF_E)
            If BNF_E(iInd).CdBenef = UCase(sCdBenef) Then
                iIndBenef = BNF_E(iInd).Ender
                Exit For
            End If
        Next iInd

        If iIndBenef = -1 Then
            iLastErro = M_fMsgErro(324, "", crAviso, "Comando: CalcBenefício")
            GoTo SaiCalcBeneficio_0041
        End If

        ' Mode 3 first resolves iVlFaixa in EntrouDivSalarial; return code 1 brings control back
        ' to DivSal_InicLoop for the main query.
        If iTpTabela = 3 Then
            aLstBenef.Push(1)
            GoTo EntrouDivSalarial
        End If

DivSal_InicLoop:

        ' The query text with its markers is passed to oSql.CR_Traduz, and only the SQL it returns
        ' in CR_SQLGerado is executed; a failed translation aborts with message 1019.
        sSql.Clear()
        sSql.Append("SELECT OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa,OP.bopEnquadramento,")
        sSql.Append("D.depTipoBeneficiario,D.depDataNascDep, D.depCPFNumeroDigito")

        ' Only CST0004 reads the inclusion date; other clients get a placeholder column so
        ' Fields(7) always exists.
        If M_CSTGLB = "CST0004" Then
            sSql.Append(", OP.bopDataInclusaoBenef")
        Else
            sSql.Append(", DBNULL as t ")
        End If

        sSql.Append(" FROM (BNF_OPCAO_PESSOA OP LEFT JOIN DEPENDENTE D")
        sSql.Append(" ON OP.bopCodPessoa=D.depCodPessoa NULL and")
        sSql.Append("    OP.bopNroDependente=D.depNroDepend NULL)")

        sSql.Append(" WHERE OP.bopCodPessoa=%" & PES.lCodPess)
        sSql.Append(" AND OP.bopCodBeneficio=$[" & sCdBenef & "]")

        ' When M_IdFalecDependente is set, dependents who died before the original start of
        ' validity are left out.
        If M_IdFalecDependente Then
            sSql.Append(" AND (D.depDtFalecimento is Null OR D.depDtFalecimento " & " >= @ " & FPG.DtIniVigOrig & ")")
        End If

        sSql.Append(" ORDER BY OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa")

        With oSql
            If .CR_Traduz(sSql.ToString, False) Then
                rdRecordset = goCnxA.Execute(.CR_SQLGerado, , 0)
            Else
                iLastErro = M_fMsgErro(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, crAviso, "Comando: CalcBenefício")
                GoTo SaiCalcBeneficio_0041
            End If
        End With

        rdFld_NroDepend = rdRecordset.Fields(0)
        rdFld_CdPlano = rdRecordset.Fields(1)
        rdFld_NroFaixa = rdRecordset.Fields(2)
        rdFld_IndEnqdDepend = rdRecordset.Fields(3)
        rdFld_TpBenef = rdRecordset.Fields(4)
        rdFld_dtNascBenef = rdRecordset.Fields(5)
        rdFld_NumeroDigito = rdRecordset.Fields(6)
        rdFld_dtInclusaoBenef = rdRecordset.Fields(7)

        dVlImportePatr = 0
        dVlImporteFunc = 0
        dTotEmpresa = 0
        dTotFunc = 0

        ' Enters the loop at the EOF test, so an empty result stores two zero totals.
        GoTo Testa_Registro_e0041

Inicio_Registro_e0041:

        ' Dependent number 0 is the participant, whose beneficiary type and birth date come from
        ' PES instead of the joined dependent row.
        Select Case rdFld_NroDepend.Value
            Case 0
                'eh o Proprio participante.. Associado
                sTpBenef = Trim(PES.TpBenef)
                sDtNascBenef = PES.DtNasc
            Case Else
                'eh um dependente
                sTpBenef = "" & rdFld_TpBenef.Value
                sDtNascBenef = "" & rdFld_dtNascBenef.Value
        End Select

        iNroDepend = rdFld_NroFaixa.Value

        ' A band of 0 is compared with BFX_E NFaixa as band 1.
        If iNroDepend = 0 Then iNroDepend = 1

        ' A nonzero enquadramento selects the exact-band path, but any table mode with a table
        ' code forces it to 0 so the table paths are used.
        iNroFaixa = rdFld_IndEnqdDepend.Value
        If iTpTabela <> 0 Then
            If sTabPlano <> "" Then iNroFaixa = 0
        End If

        Prim_vez_e0041 = False
        ' Starts at the head of the benefit's chain; Testa_Benef_e0041 stops when Rlink reaches
        ' -1.
        iInd = iIndBenef
        GoTo Testa_Benef_e0041

Select_e0041:

        ' In mode 3 the row's plan gets the band number appended, e.g. plan 'P' with band 2 gives
        ' 'P2'.
        sPlano = UCase(rdFld_CdPlano.Value)

        If iTpTabela = 3 Then sPlano = sPlano & iVlFaixa

        ' Entries for another plan or beneficiary type are skipped by following Rlink.
        If Not (BFX_E(iInd).CdPlano = sPlano And BFX_E(iInd).TpBenef = sTpBenef) Then GoTo Prox_benef_e0041

        If iNroFaixa <> 0 Then GoTo ValidaEnqdramento

        ' Modes 1 and 4 charge by salary band; return code 2 resumes at the next option row, so
        ' only the first matching plan and type entry is used for that row.
        If iTpTabela = 1 Or iTpTabela = 4 Then
            aLstBenef.Push(2)
            GoTo Pct_NextFaixa
        End If

        ' Modes 0 and 2 go through Tab_Outros_e0041 and mode 3 pushes 3; both return labels act
        ' the same.
        If iTpTabela <> 3 Then GoTo Tab_Outros_e0041

        aLstBenef.Push(3)
        GoTo Tab_NextFaixa

' No charge from the age test (Prim_vez False) tries the next chain entry; otherwise the next
' option row.
Ret_Tab_e0041:
        If Not Prim_vez_e0041 Then GoTo Prox_benef_e0041
        GoTo Prox_Dependente_e0041

Tab_Outros_e0041:
        aLstBenef.Push(4)
        GoTo Tab_NextFaixa

Ret_Tab_Outros_e0041:
        If Not Prim_vez_e0041 Then GoTo Prox_benef_e0041
        GoTo Prox_Dependente_e0041

ValidaEnqdramento:

        ' Exact-band path: the entry must have the same band number, and the first such entry is
        ' charged and ends the row.
        If iNroDepend <> BFX_E(iInd).NFaixa Then GoTo Prox_benef_e0041

        dBFXValor = BFX_E(iInd).Valor

        ' CST0004 prorates the first month: when inclusion is in the month and year of the
        ' original start date and not on day 1, value = Valor / 30 × remaining days. Example:
        ' Valor 300, CR_fUltimoDiaMes returning 31 and inclusion on day 17 give 31 − 17 + 1 = 15
        ' days and 300 / 30 × 15 = 150.
        If M_CSTGLB = "CST0004" AndAlso _
             IsDate(rdFld_dtInclusaoBenef.Value) AndAlso _
             (Year(rdFld_dtInclusaoBenef.Value) = Year(FPG.DtIniVigOrig) And _
             Month(rdFld_dtInclusaoBenef.Value) = Month(FPG.DtIniVigOrig)) AndAlso _
             Day(rdFld_dtInclusaoBenef.Value) <> 1 Then

            iUltDiaMes = oDll.CR_fUltimoDiaMes(Month(rdFld_dtInclusaoBenef.Value), Year(rdFld_dtInclusaoBenef.Value))
            iUltDiaMes = iUltDiaMes - Day(rdFld_dtInclusaoBenef.Value) + 1

            dBFXValor = Format6((BFX_E(iInd).Valor / 30) * iUltDiaMes, "#,##0.00", 0, 0)

        End If

        ' Employer share = value × PercEmp / 100, rounded through a two-decimal format, and the
        ' employee gets the rest: 150 with PercEmp 70 gives 105.00 and 45.00.
        dVlImportePatr = Format6((dBFXValor * (BFX_E(iInd).PercEmp / 100)), "#,##0.00", 0, 0)
        dVlImporteFunc = Format6(dBFXValor - dVlImportePatr, "#,##0.00", 0, 0)

        aLstBenef.Push(5)
        GoTo Exec_rub_e0041

Ret_Exec_rub_e0041:

        dTotEmpresa = dTotEmpresa + dVlImportePatr
        dTotFunc = dTotFunc + dVlImporteFunc
        GoTo Prox_Dependente_e0041

Prox_benef_e0041:

        ' DoEvents lets the Windows Forms message loop run during long scans.
        iInd = BFX_E(iInd).Rlink
        System.Windows.Forms.Application.DoEvents()

Testa_Benef_e0041:

        If iInd <> -1 Then GoTo Select_e0041

Prox_Dependente_e0041:

        rdRecordset.MoveNext()

        System.Windows.Forms.Application.DoEvents()

Testa_Registro_e0041:

        ' After the last row both totals are stored through a four-decimal format.
        If Not rdRecordset.EOF Then GoTo Inicio_Registro_e0041

        BVR(dPosBenef).Num = Format6(dTotEmpresa, "#,##0.0000", 0, 0)
        BVR(dPosPartic).Num = Format6(dTotFunc, "#,##0.0000", 0, 0)

        ' Deferred inserts run only here, once the whole calculation has succeeded.
        If sSqlIn.Length > 0 Then
            goCnxA.Execute(sSqlIn.ToString, , -1)
        End If

Saida_e0041:

        ' Shared exit for success and every error label: closes whichever recordsets were opened.
        If Not rdRecordset Is Nothing Then
            rdRecordset.Close()
        End If
        rdRecordset = Nothing

        If Not rdRsRubDesconto Is Nothing Then
            rdRsRubDesconto.Close()
        End If
        rdRsRubDesconto = Nothing

        If Not rdRsDivSalarial Is Nothing Then
            rdRsDivSalarial.Close()
        End If
        rdRsDivSalarial = Nothing

        If Not rdRsRubAssistMed Is Nothing Then
            rdRsRubAssistMed.Close()
        End If
        rdRsRubAssistMed = Nothing

        Exit Sub

Erro_c0041:

        ' Reports the runtime error, zeros both outputs and flags M_fMaqRTErro; Resume clears the
        ' error state before cleanup.
        iLastErro = M_fMsgErro(Err.Number, Err.Description, crCritico, "Comando: CalcBenefício")
        BVR(dPosBenef).Num = 0
        BVR(dPosPartic).Num = 0
        M_fMaqRTErro = True
        Resume Saida_e0041

' Validation aborts (empty or unknown code, failed SQL translation) end here.
SaiCalcBeneficio_0041:
        BVR(dPosBenef).Num = 0
        BVR(dPosPartic).Num = 0
        M_fMaqRTErro = True
        GoTo Saida_e0041

Erro_0041_Datas:

        ' Reached when the beneficiary's birth date is not a valid date.
        iLastErro = M_fMsgErro(323, "", crAviso, "Comando: CalcBenefício")
        BVR(dPosBenef).Num = 0
        BVR(dPosPartic).Num = 0
        M_fMaqRTErro = True
        GoTo Saida_e0041

Erro_0041_Tabela:
        ' Reached when no TABELA_FAIXA rows exist for the company or for the '000' fallback; the
        ' message shows sTabPlano followed by sTpBenef.
        iLastErro = M_fMsgErro(20, "", crAviso, "CalcBenefício Tabela: " & sTabPlano & sTpBenef)
        BVR(dPosBenef).Num = 0
        BVR(dPosPartic).Num = 0
        M_fMaqRTErro = True
        GoTo Saida_e0041

Tab_NextFaixa:
        ' Age-band subroutine for return codes 3 and 4; it needs a valid birth date.
        If Not IsDate(sDtNascBenef) Then GoTo Erro_0041_Datas

        ' IdAnoMes 1 measures age in months, any other value in years. DateDiff counts calendar
        ' boundaries, so when adding the result back to the birth date passes DtFimVig the count
        ' drops by one: born on the 20th, with DtFimVig on the 10th of that month 24 years later,
        ' 24 becomes 23. Dates are compared as year/month/day text.
        Select Case BFX_E(iInd).IdAnoMes
            Case 1
                iQtdMesesBen = DateDiff("m", sDtNascBenef, FPG.DtFimVig)
                If DateAdd("m", iQtdMesesBen, sDtNascBenef).ToString("yyyy/MM/dd") > Format6(FPG.DtFimVig, "yyyy/mm/dd", 0, 0) Then
                    iQtdMesesBen = iQtdMesesBen - 1
                End If
            Case Else
                iQtdMesesBen = DateDiff("yyyy", sDtNascBenef, FPG.DtFimVig)
                If DateAdd("yyyy", iQtdMesesBen, sDtNascBenef).ToString("yyyy/MM/dd") > Format6(FPG.DtFimVig, "yyyy/mm/dd", 0, 0) Then
                    iQtdMesesBen = iQtdMesesBen - 1
                End If
                If iQtdMesesBen < 0 Then
                    iQtdMesesBen = 0
                End If
        End Select

        ' IdLimite 0 means no upper age limit; Ind_Outros_Tab_Fx then checks only IdInicio.
        If BFX_E(iInd).IdLimite = 0 Then GoTo Ind_Outros_Tab_Fx

        ' Both bounds are inclusive: IdInicio 18 and IdLimite 23 accept ages 18 through 23.
        If iQtdMesesBen <= BFX_E(iInd).IdLimite And iQtdMesesBen >= BFX_E(iInd).IdInicio Then
            dBFXValor = BFX_E(iInd).Valor
            If M_CSTGLB = "CST0004" AndAlso _
                 IsDate(rdFld_dtInclusaoBenef.Value) AndAlso _
                 (Year(rdFld_dtInclusaoBenef.Value) = Year(FPG.DtIniVigOrig) And _
                 Month(rdFld_dtInclusaoBenef.Value) = Month(FPG.DtIniVigOrig)) AndAlso _
                 Day(rdFld_dtInclusaoBenef.Value) <> 1 Then

                iUltDiaMes = oDll.CR_fUltimoDiaMes(Month(rdFld_dtInclusaoBenef.Value), Year(rdFld_dtInclusaoBenef.Value))
                iUltDiaMes = iUltDiaMes - Day(rdFld_dtInclusaoBenef.Value) + 1

                dBFXValor = Format6((BFX_E(iInd).Valor / 30) * iUltDiaMes, "#,##0.00", 0, 0)

            End If
            ' Mode 2 takes the employer factors from the service-time table using months since
            ' admission up to DtFimVig; code 6 resumes at VerifSal_Ret_e0041.
            If iTpTabela = 2 Then
                iQtdMesesSal = DateDiff("m", PES.dtAdmissao, FPG.DtFimVig)
                aLstBenef.Push(6)
                GoTo Verifica_Salario_200
VerifSal_Ret_e0041:
                ' Employer share = value × multiplier / divisor, e.g. 200 × 3 / 4 = 150.00,
                ' leaving 50.00 to the employee.
                dVlImportePatr = Format6((dBFXValor * dVlFatorMultiplic / dVlFatorDivisao), "#,##0.00", 0, 0)
                dVlImporteFunc = Format6((dBFXValor - dVlImportePatr), "#,##0.00", 0, 0)
            Else
                dVlImportePatr = Format6((dBFXValor * (BFX_E(iInd).PercEmp / 100)), "#,##0.00", 0, 0)
                dVlImporteFunc = Format6(dBFXValor - dVlImportePatr, "#,##0.00", 0, 0)
            End If
            aLstBenef.Push(7)
            GoTo Exec_rub_e0041

Ret_Exec_rub_e0041_200:

            dTotEmpresa = dTotEmpresa + dVlImportePatr
            dTotFunc = dTotFunc + dVlImporteFunc
            ' Marks the row as charged, so the Ret_Tab labels go to the next option row.
            Prim_vez_e0041 = True
            GoTo Retorno_e0041
        End If

        ' Age out of range: returns with Prim_vez False so the next entry is tried.
        GoTo Retorno_e0041

Ind_Outros_Tab_Fx:

        ' Open-ended entry: any age at or above IdInicio is accepted.
        If iQtdMesesBen < BFX_E(iInd).IdInicio Then
            GoTo Retorno_e0041
        End If

        dBFXValor = BFX_E(iInd).Valor
        If M_CSTGLB = "CST0004" AndAlso _
             IsDate(rdFld_dtInclusaoBenef.Value) AndAlso _
             (Year(rdFld_dtInclusaoBenef.Value) = Year(FPG.DtIniVigOrig) And _
             Month(rdFld_dtInclusaoBenef.Value) = Month(FPG.DtIniVigOrig)) AndAlso _
             Day(rdFld_dtInclusaoBenef.Value) <> 1 Then

            iUltDiaMes = oDll.CR_fUltimoDiaMes(Month(rdFld_dtInclusaoBenef.Value), Year(rdFld_dtInclusaoBenef.Value))
            iUltDiaMes = iUltDiaMes - Day(rdFld_dtInclusaoBenef.Value) + 1

            dBFXValor = Format6((BFX_E(iInd).Valor / 30) * iUltDiaMes, "#,##0.00", 0, 0)

        End If

        If iTpTabela = 2 Then
            iQtdMesesSal = DateDiff("m", PES.dtAdmissao, FPG.DtFimVig)
            ' Code 8 resumes at VerifSal_Ret_e0041_300.
            aLstBenef.Push(8)
            GoTo Verifica_Salario_200
VerifSal_Ret_e0041_300:
            dVlImportePatr = Format6((dBFXValor * dVlFatorMultiplic / dVlFatorDivisao), "#,##0.00", 0, 0)
            dVlImporteFunc = Format6((dBFXValor - dVlImportePatr), "#,##0.00", 0, 0)
        Else
            dVlImportePatr = Format6((dBFXValor * (BFX_E(iInd).PercEmp / 100)), "#,##0.00", 0, 0)
            dVlImporteFunc = Format6(dBFXValor - dVlImportePatr, "#,##0.00", 0, 0)
        End If

        aLstBenef.Push(9)
        GoTo Exec_rub_e0041

Ret_Exec_rub_e0041_300:

        dTotEmpresa = dTotEmpresa + dVlImportePatr
        dTotFunc = dTotFunc + dVlImporteFunc
        Prim_vez_e0041 = True
        GoTo Retorno_e0041

' Salary-band subroutine (return code 2): mode 4 takes the salary from BRB(iNumTabela).Campo(1);
' mode 1 takes the most recent salary-history value dated on or before M_dDtFimVigOrig, or
' BRD(1).Num when there is none.
Pct_NextFaixa:

        If iTpTabela = 4 Then
            dVlSalRub = BRB(iNumTabela).Campo(1)
        Else
            sSql.Clear()
            sSql.Append("SELECT ValorSalario ")
            sSql.Append(" FROM RGL_HISTORICO_SALARIAL")
            sSql.Append(" WHERE CodPessoa=" & PES.lCodPess)
            sSql.Append(" AND DataAlteracao <=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD))
            sSql.Append(" ORDER BY DataAlteracao DESC")

            rdRsRubDesconto = goCnxA.Execute(sSql.ToString, , 0)

            If rdRsRubDesconto.EOF Then
                dVlSalRub = BRD(1).Num
            Else
                dVlSalRub = rdRsRubDesconto.Fields("ValorSalario").Value
            End If
        End If

        sCodEmpr = FPG.CodEmpresa

Select_pct_e0041:

        sSql.Clear()
        sSql.Append("SELECT tbfValorLimiteSup, tbfFatorMultiplic, tbfFatorDivisao FROM TABELA_FAIXA  ")
        sSql.Append(" WHERE tbfCodEmpresa='" & M_fSqlTextoFaixa(sCodEmpr) & "'")
        ' The table code is the table name followed by the beneficiary type, e.g. 'TX' and type
        ' 'A' give 'TXA'.
        sSql.Append(" AND tbfCodTabela='" & M_fSqlTextoFaixa(sTabPlano & sTpBenef) & "'")
        sSql.Append(" AND tbfDtInicVigencia<=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD))
        ' Newest validity first, bands ascending; rows of older validity follow, so they are also
        ' scanned when no newest band covers the salary.
        sSql.Append(" ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC")

        If Not rdRsDivSalarial Is Nothing Then rdRsDivSalarial.Close()
        rdRsDivSalarial = Nothing
        rdRsDivSalarial = goCnxA.Execute(sSql.ToString, , 0)

        rdFld_LimiteSup = rdRsDivSalarial.Fields(0)
        rdFld_DivisaoSalarial = rdRsDivSalarial.Fields(1)
        rdFld_PercPatrocinador = rdRsDivSalarial.Fields(2)

        If rdRsDivSalarial.EOF Then
            ' No rows: retry once with company '000'; if already on '000' or already retried,
            ' report a missing table.
            If sCodEmpr <> FPG.CodEmpresa Or sCodEmpr = "000" Then GoTo Erro_0041_Tabela
            sCodEmpr = "000"
            GoTo Select_pct_e0041
        End If

        Do While Not rdRsDivSalarial.EOF

            dVlPercLimite = oDll.CR_fFormataValor(rdFld_LimiteSup.Value)
            ' The first row whose limit is at least the salary supplies both factors, is charged
            ' and returns, so later rows are not read; a salary above every limit charges nothing.
            If dVlSalRub <= dVlPercLimite Then
                dVlFatorMultiplic = oDll.CR_fFormataValor(rdFld_DivisaoSalarial.Value)
                dVlFatorDivisao = oDll.CR_fFormataValor(rdFld_PercPatrocinador.Value)

                dBFXValor = BFX_E(iInd).Valor
                If M_CSTGLB = "CST0004" AndAlso _
                     IsDate(rdFld_dtInclusaoBenef.Value) AndAlso _
                     (Year(rdFld_dtInclusaoBenef.Value) = Year(FPG.DtIniVigOrig) And _
                     Month(rdFld_dtInclusaoBenef.Value) = Month(FPG.DtIniVigOrig)) AndAlso _
                     Day(rdFld_dtInclusaoBenef.Value) <> 1 Then

                    iUltDiaMes = oDll.CR_fUltimoDiaMes(Month(rdFld_dtInclusaoBenef.Value), Year(rdFld_dtInclusaoBenef.Value))
                    iUltDiaMes = iUltDiaMes - Day(rdFld_dtInclusaoBenef.Value) + 1

                    dBFXValor = Format6((BFX_E(iInd).Valor / 30) * iUltDiaMes, "#,##0.00", 0, 0)

                End If

                dVlImportePatr = Format6((dBFXValor * dVlFatorMultiplic / dVlFatorDivisao), "#,##0.00", 0, 0)
                dVlImporteFunc = Format6((dBFXValor - dVlImportePatr), "#,##0.00", 0, 0)
                ' Code 10 resumes at Ret_Exec_rub_e0041_400, which adds the shares and returns
                ' again through the caller's code 2.
                aLstBenef.Push(10)
                GoTo Exec_rub_e0041

Ret_Exec_rub_e0041_400:

                dTotEmpresa = dTotEmpresa + dVlImportePatr
                dTotFunc = dTotFunc + dVlImporteFunc
                GoTo Retorno_e0041
            Else
                'Nao atendeu a faixa salarial
            End If
            rdRsDivSalarial.MoveNext()
        Loop
        GoTo Retorno_e0041

' Record subroutine (codes 5, 7, 9, 10): it never changes the shares, so the caller always adds
' them; it only records medical-assistance charges whose employee share is positive.
Exec_rub_e0041:

        'Funcao ASSISTENCIA MEDICA - Verifica se Rubrica tem a funcao Assistencia Medica
        'Se tiver verififca se a pessoa já tem no mes pesquisado, se já tem ignora nao insere

        If BFX_E(iInd).AssistMedica = 1 And dVlImporteFunc > 0 Then

            ' For these clients only a rubric whose BRB(iRubCalcPDR).Tipo is 1 records the detail
            ' row.
            If M_CSTGLB = "CST0004" Or M_CSTGLB = "CST0229" Or M_CSTGLB = "CST0297" Then
                If BRB(iRubCalcPDR).Tipo <> 1 Then
                    GoTo Retorno_e0041
                End If
            End If

            ' A detail row already present for the same person, dependent, payroll types,
            ' competence, start date, complement flag and rubric BRD(56).Num is left as it is.
            sSql.Clear()
            sSql.Append("SELECT * FROM FICHAFINANC_DETALHE_BENEF")
            sSql.Append(" WHERE ")
            sSql.Append(" finCodPessoa = " & PES.lCodPess)

            sSql.Append(" AND finNroDependente = " & rdFld_NroDepend.Value)

            sSql.Append(" AND finTipoFolha ='" & M_fSqlTextoFaixa("" & FPG.CodFolhaApr) & "'")
            sSql.Append(" AND finTipoFolhaSecund ='" & M_fSqlTextoFaixa("" & FPG.CodFolha) & "'")

            sSql.Append(" AND finDataCompet = " & FPG.Competencia)
            sSql.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
            sSql.Append(" AND finCaracFolha = " & FPG.FolhaComplem)

            sSql.Append(" AND finCodigoRubrica = " & BRD(56).Num)

            If Not rdRsRubAssistMed Is Nothing Then rdRsRubAssistMed.Close()
            rdRsRubAssistMed = Nothing
            rdRsRubAssistMed = goCnxA.Execute(sSql.ToString, , 0)

            ' Rows still queued in sSqlIn are not yet in the table, so this check does not see
            ' them.
            If rdRsRubAssistMed.EOF Then

                sSql.Clear()
                sSql.Append("INSERT INTO FICHAFINANC_DETALHE_BENEF(")

                sSql.Append(" finCodPessoa,")
                sSql.Append(" finNroDependente,")

                sSql.Append(" finTipoFolha,")
                sSql.Append(" finTipoFolhaSecund,")

                sSql.Append(" finDataCompet,")

                sSql.Append(" finDtInicVigencia,")
                sSql.Append(" finDtFimVigencia,")

                sSql.Append(" finCaracFolha,")
                sSql.Append(" finCodigoRubrica,")

                sSql.Append(" finValorMonetario,")
                sSql.Append(" finDataPagto,")
                sSql.Append(" finCodFornecedor,")

                sSql.Append(" finCodBeneficio,")
                sSql.Append(" finBenefCPF,")
                sSql.Append(" finBenefDataNascimento, finBenefCPFTitular")
                sSql.Append(", finCodigoIdentificacao")
                sSql.Append(", finCodigoIdentificacaoTipo")
                sSql.Append(")")

                sSql.Append(" VALUES (")
                ' Values follow the column list order above; the employee share is stored as the
                ' monetary value.
                sSql.Append(PES.lCodPess & ",")
                sSql.Append(rdFld_NroDepend.Value & ",")
                sSql.Append("'" & M_fSqlTextoFaixa("" & FPG.CodFolhaApr) & "',")
                sSql.Append("'" & M_fSqlTextoFaixa("" & FPG.CodFolha) & "',")
                sSql.Append(FPG.Competencia & ",")
                sSql.Append(oDll.CR_FormatDataEdit(M_dDtIniVig, M_iClasseBD, "") & ",")
                sSql.Append(oDll.CR_FormatDataEdit(M_dDtFimVig, M_iClasseBD, "") & ",")
                sSql.Append(FPG.FolhaComplem & ",")
                sSql.Append(BRD(56).Num & ",")
                sSql.Append(oDll.CR_DesformatVlr(dVlImporteFunc) & ",")
                sSql.Append(oDll.CR_FormatDataEdit(M_dDtPagto, M_iClasseBD, "") & ",")
                sSql.Append("'" & M_fSqlTextoFaixa("" & BFX_E(iInd).CdPrestador) & "',")

                sSql.Append("'" & M_fSqlTextoFaixa(sCdBenef) & "',")

                ' The beneficiary CPF is the participant's for dependent 0 and the dependent's
                ' otherwise; finBenefCPFTitular is always the participant's.
                If rdFld_NroDepend.Value = 0 Then
                    sSql.Append("'" & M_fSqlTextoFaixa("" & PES.CPFNumeroDigito) & "',")
                Else
                    sSql.Append("'" & M_fSqlTextoFaixa("" & rdFld_NumeroDigito.Value) & "',")
                End If

                ' An empty birth date is stored as NULL.
                If Trim(sDtNascBenef) = "" Then
                    sSql.Append("NULL,")
                Else
                    sSql.Append(oDll.CR_FormatDataEdit(sDtNascBenef, M_iClasseBD, "") & ",")
                End If

                sSql.Append("'" & M_fSqlTextoFaixa("" & PES.CPFNumeroDigito) & "'")

                ' The identification code is stored empty, with type 2.
                sSql.Append(",''")
                sSql.Append(",2")

                sSql.Append(")")

                ' With M_iClasseBD 2 the insert is queued with a trailing ';' for the batch after
                ' the loop; other classes insert at once.
                If M_iClasseBD = 2 Then
                    sSqlIn.AppendLine(sSql.ToString & ";")
                Else
                    goCnxA.Execute(sSql.ToString, , -1)
                End If

            End If

        End If

        GoTo Retorno_e0041

' The multiplier is reset to 0 and the divisor to 1 before each query, so the employer share
' is 0 when no service bracket covers iQtdMesesSal.
Verifica_Salario_200:

        ' Looks up sTabPlano without the beneficiary type and matches iQtdMesesSal against each
        ' row's limit; no rows for the company triggers one retry with '000', then
        ' Erro_0041_Tabela.
        sCodEmpr = FPG.CodEmpresa

        Do While True

            dVlFatorMultiplic = 0
            dVlFatorDivisao = 1

            sSql.Clear()
            sSql.Append("SELECT tbfValorLimiteSup, tbfFatorMultiplic, tbfFatorDivisao FROM TABELA_FAIXA  ")
            sSql.Append(" WHERE tbfCodEmpresa='" & M_fSqlTextoFaixa(sCodEmpr) & "' ")
            sSql.Append(" AND tbfCodTabela='" & M_fSqlTextoFaixa(sTabPlano) & "'")
            sSql.Append(" AND tbfDtInicVigencia<=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD))
            sSql.Append(" ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC")

            If Not rdRsDivSalarial Is Nothing Then rdRsDivSalarial.Close()
            rdRsDivSalarial = Nothing
            rdRsDivSalarial = goCnxA.Execute(sSql.ToString, , 0)

            rdFld_LimiteSupTempo = rdRsDivSalarial.Fields(0)
            rdFld_FatorMultTempo = rdRsDivSalarial.Fields(1)
            rdFld_FatorDivTempo = rdRsDivSalarial.Fields(2)

            If Not rdRsDivSalarial.EOF Then

                Do While Not rdRsDivSalarial.EOF

                    dVlPercLimite = oDll.CR_fFormataValor(rdFld_LimiteSupTempo.Value)
                    ' The first row whose limit covers the months of service wins, e.g. limits 12,
                    ' 60 and 999 with 30 months pick the 60 row.
                    If iQtdMesesSal <= dVlPercLimite Then
                        dVlFatorMultiplic = oDll.CR_fFormataValor(rdFld_FatorMultTempo.Value)
                        dVlFatorDivisao = oDll.CR_fFormataValor(rdFld_FatorDivTempo.Value)
                        GoTo Retorno_e0041
                    Else
                        'Nao atendeu a faixa salarial
                    End If

                    rdRsDivSalarial.MoveNext()
                Loop

                GoTo Retorno_e0041
            Else
                If sCodEmpr = FPG.CodEmpresa And sCodEmpr <> "000" Then
                    sCodEmpr = "000"
                Else
                    GoTo Erro_0041_Tabela
                End If
            End If
        Loop

EntrouDivSalarial:

        ' Band-number lookup for mode 3 (return code 1): the first row whose limit covers
        ' BRB(iNumTabela).Campo(1) gives its tbfNroFaixa to iVlFaixa; with no such row iVlFaixa
        ' stays 0.
        iVlFaixa = 0
        sCodEmpr = FPG.CodEmpresa

        Do While True
            sSql.Clear()
            sSql.Append("SELECT tbfValorLimiteSup, tbfNroFaixa FROM TABELA_FAIXA  ")
            sSql.Append(" WHERE tbfCodEmpresa='" & M_fSqlTextoFaixa(sCodEmpr) & "' ")
            sSql.Append(" AND tbfCodTabela='" & M_fSqlTextoFaixa(sTabPlano) & "'")
            sSql.Append(" AND tbfDtInicVigencia<=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD))
            sSql.Append(" ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC")

            rdRsDivSalarial = goCnxA.Execute(sSql.ToString, , 0)

            rdFld_LimiteSupFaixa = rdRsDivSalarial.Fields(0)
            rdFld_NroFaixaTab = rdRsDivSalarial.Fields(1)

            If Not rdRsDivSalarial.EOF Then

                Do While Not rdRsDivSalarial.EOF

                    dVlPercLimite = oDll.CR_fFormataValor(rdFld_LimiteSupFaixa.Value)
                    If BRB(iNumTabela).Campo(1) <= dVlPercLimite Then
                        ' Prefixing '0' turns a null band into 0 and '3' into '03', which converts
                        ' to 3.
                        iVlFaixa = 0 & rdFld_NroFaixaTab.Value
                        GoTo Retorno_e0041
                    Else
                        'Nao atendeu a faixa salarial
                    End If

                    rdRsDivSalarial.MoveNext()
                Loop

                ' No band covered the salary: falling into Retorno_e0041 pops code 1 with iVlFaixa
                ' 0.
                Exit Do
            Else
                If sCodEmpr = FPG.CodEmpresa And sCodEmpr <> "000" Then
                    sCodEmpr = "000"
                Else
                    GoTo Erro_0041_Tabela
                End If
            End If
        Loop

Retorno_e0041:

        ' An empty stack means a return with no pending call; error 3 sends control to Erro_c0041.
        If aLstBenef.Count = 0 Then Err.Raise(3)

        ' Each code goes to the label paired with its push: 1 main query, 2 next row, 3 and 4
        ' after the age test, 5, 7, 9 and 10 after recording, 6 and 8 after the service-time
        ' lookup.
        Select Case aLstBenef.Pop
            Case 1
                GoTo DivSal_InicLoop
            Case 2
                GoTo Prox_Dependente_e0041
            Case 3
                GoTo Ret_Tab_e0041
            Case 4
                GoTo Ret_Tab_Outros_e0041
            Case 5
                GoTo Ret_Exec_rub_e0041
            Case 6
                GoTo VerifSal_Ret_e0041
            Case 7
                GoTo Ret_Exec_rub_e0041_200
            Case 8
                GoTo VerifSal_Ret_e0041_300
            Case 9
                GoTo Ret_Exec_rub_e0041_300
            Case 10
                GoTo Ret_Exec_rub_e0041_400
        End Select

    End Sub

    ''' <summary>
    ''' Doubles single quotes for use inside SQL string literals, e.g. a'b becomes a''b; Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Function M_fSqlTextoFaixa(ByVal sValor As String) As String
        If sValor Is Nothing Then Return ""
        Return sValor.Replace("'", "''")
    End Function

End Module
