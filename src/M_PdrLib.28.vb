' Computes the employer and employee shares of one benefit for the current person, covering the
' titular and every enrolled dependent, and writes the two totals into the BVR slots whose indexes
' come from the argument stack. Each enrollment row from BNF_OPCAO_PESSOA is matched against the
' benefit's linked chain of BFX_E entries. It is priced by band number, by age range, or by a
' TABELA_FAIXA salary band when a table code follows "#" in the argument. Shared subroutines run
' through a Stack of return codes: each call pushes a code and jumps to a label, and the Retorno
' dispatcher pops the code to jump back. Any failure zeroes both outputs and sets M_fMaqRTErro.
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib
    Public Sub c0041_CopiaSeguranca2()
        '<CSCTigger('MODULES/M_PdrLib.vb')>
        'Copia do Codigo original para contornar limite de regras para uma rotina devido ao Tigger
        Dim stack As New Stack(Of Integer)
        ' Runtime errors land in ErrorHandler, which reports them, zeroes both BVR outputs and
        ' resumes at the shared cleanup, so no recordset is left open.
        On Error GoTo ErrorHandler
        Dim sCmd As New System.Text.StringBuilder()
        Dim lRetorno As Short = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "") 'Retorno da Função
        Dim iDias As Short
        Dim nVlrLimite As Double
        Dim sCdBeneficio As String
        Dim iDep As Short
        Dim rsBnfOpc As ADODB.Recordset 'Opção Pessoa tabela Dependente
        Dim sTpTabela As String
        Dim iFxDep As Short
        Dim iEnquadram As Short 'Campo Enquad. do BNF_Beneficio_Faixa
        Dim fRegra As Boolean
        Dim nDesconto As Double
        Dim nVlrBenefEmp As Double
        Dim nVlrBenefFunc As Double
        Dim nVlrTotEmp As Double
        Dim nVlrTotFunc As Double
        Dim iPosBcd As Short
        Dim iPosBcdVlr As Short
        Dim sTabelasTitular As String 'Booleano para acumular informação sobre os diferentes grupos de pagamento do Titular
        Dim sTabelasDep As String 'Booleano para acumular informação sobre os diferentes grupos de pagamento do Dependentes
        Dim sTabelas As String
        Dim iTipoTabela As Short
        Dim nVlrBruto As Double
        Dim nPercDependEmp As Double
        Dim nPercDependFunc As Double
        Dim nVlrEmpDepend As Double
        Dim nVlrFuncDepend As Double
        Dim nVlrAtribFunc As Double
        Dim nVlrAtribPatr As Double
        Dim nVlrTitula As Double
        Dim rsFaixa As ADODB.Recordset
        Dim sEmpresa As String
        Dim fExecBFD As Boolean
        Dim rs As ADODB.Recordset
        Dim rsHistSal As ADODB.Recordset
        ' Arguments come off in this order, each read from M_SArg after its pop: two numbers used
        ' as BVR indexes for the employer and employee totals, then the benefit string.
        Call M_s76Pop(1)
        nVlrTotEmp = M_SArg.Num
        Call M_s76Pop(1)
        nVlrTotFunc = M_SArg.Num
        Call M_s76Pop(2)
        sTabelas = M_SArg.Str

        'trata se possui " # "
        lRetorno = InStr(Trim(sTabelas), "#")
        ' lRetorno is reused as the 1-based position of "#" in the trimmed text. For "ABC#TB",
        ' sTabelas becomes "ABC" and sTabelasDep "TB". Without "#", sTabelasDep stays empty and
        ' salary-band pricing is never used.
        If lRetorno Then
            Dim Trim_sTabelas As String = Trim(sTabelas)
            sTabelas = Mid(Trim_sTabelas, 1, lRetorno - 1)
            sTabelasDep = Mid(Trim_sTabelas, lRetorno + 1)
        Else
            sTabelasDep = ""
        End If

        'Validação do Benefício
        Dim strTstBnf As String
        If Trim(sTabelas) = "" Then
            lRetorno = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
            GoTo SemBenef
        End If
        iPosBcd = -1
        ' Linear search of BNF_E by the upper-cased code. Ender is the first BFX_E index of this
        ' benefit's chain, later walked through Rlink, and -1 means the code was not found.
        For iPosBcdVlr = 0 To UBound(BNF_E)
            If BNF_E(iPosBcdVlr).CdBenef = UCase(sTabelas) Then
                iPosBcd = BNF_E(iPosBcdVlr).Ender
                Exit For
            End If
        Next iPosBcdVlr
        'Código Valido
        If iPosBcd = -1 Then
            lRetorno = M_fMsgErro(324, "", CRLib80.crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
            GoTo SemBenef
        End If
        'Carregando o Recordset e Tirando os Benefícios VR e VA (que não pertencem ao FAD176 mas sim
        'ao FAD175 pois o pagamento é feito no Pagto Médio)
        sCmd.Append("SELECT OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa,OP.bopEnquadramento,")
        sCmd.Append("D.depTipoBeneficiario,D.depDataNascDep, D.depCPFNumeroDigito")
        ' The inclusion date column exists only for CST0004. Every proration test below checks
        ' M_CSTGLB first, and AndAlso short-circuits, so the field is never read when absent.
        If M_CSTGLB = "CST0004" Then
            sCmd.Append(", OP.bopDataInclusaoBenef")
        End If
        sCmd.Append(" FROM (BNF_OPCAO_PESSOA OP LEFT JOIN DEPENDENTE D")
        sCmd.Append(" ON OP.bopCodPessoa=D.depCodPessoa NULL and")
        sCmd.Append("    OP.bopNroDependente=D.depNroDepend NULL)")
        sCmd.Append(" WHERE OP.bopCodPessoa=%" & PES.lCodPess)
        sCmd.Append(" AND OP.bopCodBeneficio=$[" & sTabelas & "]")
        sCmd.Append(" ORDER BY OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa")
        With oSql
            ' The command is written in the placeholder syntax that oSql.CR_Traduz translates, and
            ' CR_SQLGerado is what actually runs. A translation failure reports error 1019 with
            ' both the message and the generated text.
            If Not .CR_Traduz(sCmd.ToString, False) Then
                lRetorno = M_fMsgErro(1019, .CR_MsgErro & Chr(13) & Chr(10) & .CR_SQLGerado, CRLib80.crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
                GoTo SemBenef
            End If
            rsBnfOpc = goCnxA.Execute(.CR_SQLGerado, , 0)
        End With

        ' nVlrBenefEmp and nVlrBenefFunc hold the shares of the current row, and nVlrEmpDepend and
        ' nVlrFuncDepend accumulate them across all rows.
        nVlrBenefEmp = 0
        nVlrBenefFunc = 0
        nVlrEmpDepend = 0
        nVlrFuncDepend = 0

        Do While Not rsBnfOpc.EOF
            ' Dependent number 0 is the titular, priced with the person's own beneficiary type and
            ' birth date. Other rows use the joined dependent's fields, prefixed with "" so a
            ' missing dependent yields an empty string.
            If rsBnfOpc.Fields("bopNroDependente").Value = 0 Then
                sTabelasTitular = Trim(PES.TpBenef)
                strTstBnf = PES.DtNasc
            Else
                sTabelasTitular = "" & rsBnfOpc.Fields("depTipoBeneficiario").Value
                strTstBnf = "" & rsBnfOpc.Fields("depDataNascDep").Value
            End If

            ' A stored band of 0 is treated as band 1.
            iFxDep = rsBnfOpc.Fields("bopNrofaixa").Value
            If iFxDep = 0 Then iFxDep = 1
            iEnquadram = rsBnfOpc.Fields("bopEnquadramento").Value
            ' A table code after "#" forces salary-band pricing for every row, whatever
            ' bopEnquadramento holds.
            If sTabelasDep <> "" Then iEnquadram = 0
            fRegra = False
            iPosBcdVlr = iPosBcd
            ' Walks this benefit's chain until Rlink gives -1. Only entries with the row's plan
            ' and beneficiary type are considered.
            Do While iPosBcdVlr <> -1
                If BFX_E(iPosBcdVlr).CdPlano = UCase(rsBnfOpc.Fields("bopCodPlano").Value) And BFX_E(iPosBcdVlr).TpBenef = sTabelasTitular Then
                    If iEnquadram = 0 Then
                        ' The salary-band path leaves the chain after one call even when no band
                        ' covered the salary. The age path leaves only when fRegra shows a range
                        ' matched, otherwise it tries later entries.
                        If sTabelasDep <> "" Then
                            stack.Push(1)
                            GoTo CalcBenefDep
RetDep:
                            Exit Do
                        Else
                            stack.Push(2)
                            GoTo CalcBenefTit
RetTit:
                            If fRegra Then Exit Do
                        End If
                    ElseIf iFxDep = BFX_E(iPosBcdVlr).NFaixa Then
                        ' Band-number pricing: the entry's Valor is used directly unless the
                        ' CST0004 proration below applies.
                        nVlrBruto = BFX_E(iPosBcdVlr).Valor

                        ' Prorates when the benefit was included in the month of FPG.DtIniVigOrig
                        ' but not on day 1. In a 30-day month with inclusion on day 21, iDias = 30
                        ' - 21 + 1 = 10, and a Valor of 300 becomes 300 / 30 * 10 = 100.00.
                        If M_CSTGLB = "CST0004" AndAlso
                               IsDate(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) AndAlso
                               ((Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Year(FPG.DtIniVigOrig)) And
                               (Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Month(FPG.DtIniVigOrig))) AndAlso
                               Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) <> 1 Then

                            iDias = oDll.CR_fUltimoDiaMes(Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value),
                                                              Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value))
                            iDias = iDias - Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) + 1

                            nVlrBruto = Format6((BFX_E(iPosBcdVlr).Valor / 30) * iDias, "#,##0.00", 0, 0) 'Novo Valor

                        End If

                        ' Employer share is PercEmp percent, rounded to two decimals, and the
                        ' employee pays the rest. A gross of 100 with PercEmp 80 gives 80.00 and
                        ' 20.00, so the two always add back to the gross.
                        nVlrBenefEmp = Format6((nVlrBruto * (BFX_E(iPosBcdVlr).PercEmp / 100)), "#,##0.00", 0, 0)

                        nVlrBenefFunc = Format6((nVlrBruto - nVlrBenefEmp), "#,##0.00", 0, 0)
                        'Para Calculo Por Dependente - soComando
                        stack.Push(3)
                        ' Retorno pops 3 and resumes at Ret1, after the optional detail row has
                        ' been written.
                        GoTo CalcBenefEmpFunc
Ret1:
                        nVlrEmpDepend = nVlrEmpDepend + nVlrBenefEmp
                        nVlrFuncDepend = nVlrFuncDepend + nVlrBenefFunc
                        Exit Do
                    End If
                End If
                ' Advances along the chain. DoEvents keeps the interface responsive while the
                ' loops run.
                iPosBcdVlr = BFX_E(iPosBcdVlr).Rlink
                System.Windows.Forms.Application.DoEvents()
            Loop
            rsBnfOpc.MoveNext()
            System.Windows.Forms.Application.DoEvents()
        Loop
        'Gravando o Valor da Tabela
        BVR(nVlrTotEmp).Num = Format6(nVlrEmpDepend, "#,##0.0000", 0, 0)
        ' Both totals are stored with four decimals, although each share added into them was
        ' already rounded to two.
        BVR(nVlrTotFunc).Num = Format6(nVlrFuncDepend, "#,##0.0000", 0, 0)
' Single exit for every path, including errors through Resume, which closes whichever recordsets
' were opened.
CalcBenefExit:

        If rsBnfOpc IsNot Nothing Then rsBnfOpc.Close()
        rsBnfOpc = Nothing
        If rsHistSal IsNot Nothing Then rsHistSal.Close()
        rsHistSal = Nothing
        If rsFaixa IsNot Nothing Then rsFaixa.Close()
        rsFaixa = Nothing
        If rs IsNot Nothing Then rs.Close()
        rs = Nothing
        Exit Sub
' Reports the runtime error and leaves both outputs at zero, so the caller gets no partial total.
ErrorHandler:
        lRetorno = M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.crErroSistema, "Comando: CalcBenefício")
        BVR(nVlrTotEmp).Num = 0
        BVR(nVlrTotFunc).Num = 0
        M_fMaqRTErro = True
        Resume CalcBenefExit
' Reached after the cause was already reported: empty code, unknown code or failed translation.
SemBenef:
        BVR(nVlrTotEmp).Num = 0
        BVR(nVlrTotFunc).Num = 0
        M_fMaqRTErro = True
        GoTo CalcBenefExit
' Reached when the beneficiary's birth date is not a valid date, so no age can be computed.
SemTabBenef:
        'Não Tem Benefício
        lRetorno = M_fMsgErro(323, "", CRLib80.crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
        BVR(nVlrTotEmp).Num = 0
        BVR(nVlrTotFunc).Num = 0
        M_fMaqRTErro = True
        GoTo CalcBenefExit
' Reached when neither the company nor "000" has band rows. The message names the concatenated
' table code that was searched.
SemTab:
        lRetorno = M_fMsgErro(20, "", CRLib80.crEnumTipoErro.crErroUsuario, "CalcBenefício Tabela: " & sTabelasDep & sTabelasTitular)
        BVR(nVlrTotEmp).Num = 0
        BVR(nVlrTotFunc).Num = 0
        M_fMaqRTErro = True
        GoTo CalcBenefExit
' Age-range pricing. IdAnoMes 1 measures age in completed months, any other value in completed
' years, up to FPG.DtFimVig.
CalcBenefTit:
        If IsDate(strTstBnf) = False Then GoTo SemTabBenef 'não continua o SoComando
        If BFX_E(iPosBcdVlr).IdAnoMes <> 1 Then
            'Conta anos completos
            iTipoTabela = DateDiff("yyyy", strTstBnf, FPG.DtFimVig)
            If CStr(DateAdd("yyyy", iTipoTabela, strTstBnf).ToString("yyyy/MM/dd")) > Format6(FPG.DtFimVig, "yyyy/mm/dd", 0, 0) Then
                iTipoTabela = iTipoTabela - 1
            End If
            ' Only the year count is clamped at zero. A month count for a birth date after the end
            ' date stays negative.
            If iTipoTabela < 0 Then
                iTipoTabela = 0
            End If
        Else
            'Conta meses completos
            iTipoTabela = DateDiff("m", strTstBnf, FPG.DtFimVig)
            If CStr(DateAdd("m", iTipoTabela, strTstBnf).ToString("yyyy/MM/dd")) > Format6(FPG.DtFimVig, "yyyy/mm/dd", 0, 0) Then
                iTipoTabela = iTipoTabela - 1
            End If
        End If
        ' A nonzero IdLimite makes the range closed, IdInicio through IdLimite inclusive. An entry
        ' aged outside the range falls through to GoTo Retorno with fRegra still False.
        If Not (BFX_E(iPosBcdVlr).IdLimite = 0) Then
            If iTipoTabela <= BFX_E(iPosBcdVlr).IdLimite And iTipoTabela >= BFX_E(iPosBcdVlr).IdInicio Then
                nVlrBruto = BFX_E(iPosBcdVlr).Valor

                If M_CSTGLB = "CST0004" AndAlso
                       IsDate(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) AndAlso
                       ((Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Year(FPG.DtIniVigOrig)) And
                       (Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Month(FPG.DtIniVigOrig))) AndAlso
                       Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) <> 1 Then

                    iDias = oDll.CR_fUltimoDiaMes(Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value),
                                                      Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value))
                    iDias = iDias - Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) + 1

                    nVlrBruto = Format6((BFX_E(iPosBcdVlr).Valor / 30) * iDias, "#,##0.00", 0, 0) 'Novo Valor

                End If

                nVlrBenefEmp = Format6((nVlrBruto * (BFX_E(iPosBcdVlr).PercEmp / 100)), "#,##0.00", 0, 0)

                nVlrBenefFunc = Format6((nVlrBruto - nVlrBenefEmp), "#,##0.00", 0, 0)
                'Para Calculo por Dependente
                stack.Push(4)
                GoTo CalcBenefEmpFunc
Ret2:
                'not error
                nVlrEmpDepend = nVlrEmpDepend + nVlrBenefEmp
                nVlrFuncDepend = nVlrFuncDepend + nVlrBenefFunc
                fRegra = True
                GoTo Retorno
            End If
        ElseIf iTipoTabela >= BFX_E(iPosBcdVlr).IdInicio Then
            nVlrBruto = BFX_E(iPosBcdVlr).Valor

            If M_CSTGLB = "CST0004" AndAlso
                   IsDate(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) AndAlso
                   ((Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Year(FPG.DtIniVigOrig)) And
                   (Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Month(FPG.DtIniVigOrig))) AndAlso
                   Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) <> 1 Then

                iDias = oDll.CR_fUltimoDiaMes(Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value),
                                                  Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value))
                iDias = iDias - Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) + 1

                nVlrBruto = Format6((BFX_E(iPosBcdVlr).Valor / 30) * iDias, "#,##0.00", 0, 0) 'Novo Valor

            End If

            nVlrBenefEmp = Format6((nVlrBruto * (BFX_E(iPosBcdVlr).PercEmp / 100)), "#,##0.00", 0, 0)

            nVlrBenefFunc = Format6((nVlrBruto - nVlrBenefEmp), "#,##0.00", 0, 0)
            'Para Calculo por Dependente
            stack.Push(5)
            GoTo CalcBenefEmpFunc
Ret3:
            'not error
            nVlrEmpDepend = nVlrEmpDepend + nVlrBenefEmp
            nVlrFuncDepend = nVlrFuncDepend + nVlrBenefFunc
            fRegra = True
            GoTo Retorno
        End If
        ' No range matched, so control returns to RetTit with fRegra False and the chain walk
        ' continues.
        GoTo Retorno
' Salary-band pricing. The salary is the latest RGL_HISTORICO_SALARIAL value dated on or before
' M_dDtFimVigOrig.
CalcBenefDep:
        sCmd.Clear()
        sCmd.Append("SELECT ValorSalario ")
        sCmd.Append(" FROM RGL_HISTORICO_SALARIAL")
        sCmd.Append(" WHERE CodPessoa=" & PES.lCodPess)
        sCmd.Append(" AND DataAlteracao <=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD))
        sCmd.Append(" ORDER BY DataAlteracao DESC")
        If rsHistSal IsNot Nothing Then
            rsHistSal.Close()
            rsHistSal = Nothing
        End If
        rsHistSal = goCnxA.Execute(sCmd.ToString(), , 0)
        ' Without salary history, the salary is taken from BRD(1).
        If rsHistSal.EOF Then
            nVlrTitula = BRD(1).Num
        Else
            nVlrTitula = rsHistSal.Fields("ValorSalario").Value
        End If


        ' Tries the payroll's company first. SemFaixa may retry once with company "000".
        sEmpresa = FPG.CodEmpresa
RetFaixa:
        sCmd.Clear()
        sCmd.Append("SELECT * FROM TABELA_FAIXA  ")
        sCmd.Append(" WHERE tbfCodEmpresa='" & Replace(sEmpresa, "'", "''") & "' ")
        ' The table code is the text after "#" followed by the beneficiary type.
        sCmd.Append(" AND tbfCodTabela='" & Replace(sTabelasDep & sTabelasTitular, "'", "''") & "'")
        sCmd.Append(" AND tbfDtInicVigencia<=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD))
        ' Rows come newest effective date first, then bands ascending, so the first band of the
        ' newest effective date whose upper limit is not below the salary wins.
        sCmd.Append(" ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC")
        If rsFaixa IsNot Nothing Then
            rsFaixa.Close()
            rsFaixa = Nothing
        End If
        rsFaixa = goCnxA.Execute(sCmd.ToString(), , 0)
        If rsFaixa.EOF Then
            GoTo SemFaixa
        End If

        Dim dbl_tbfValorLimiteSup As Double
        Dim dbl_tbfFatorMultiplic As Double
        Dim dbl_tbfFatorDivisao As Double
        Dim vDtInicVigencia As Object
        ' The first row carries the newest effective date. The loop stops at the first row with a
        ' different date, so older tables are never consulted.
        vDtInicVigencia = rsFaixa.Fields("tbfDtInicVigencia").Value
        Do While Not rsFaixa.EOF
            If Not vDtInicVigencia.Equals(rsFaixa.Fields("tbfDtInicVigencia").Value) Then Exit Do
            dbl_tbfValorLimiteSup = oDll.CR_fFormataValor(rsFaixa.Fields("tbfValorLimiteSup").Value)
            ' Bands ascend, so the first upper limit at or above the salary selects the band. When
            ' no band covers the salary, the loop ends and nothing is added for this row.
            If nVlrTitula <= dbl_tbfValorLimiteSup Then
                dbl_tbfFatorMultiplic = oDll.CR_fFormataValor(rsFaixa.Fields("tbfFatorMultiplic").Value)
                dbl_tbfFatorDivisao = oDll.CR_fFormataValor(rsFaixa.Fields("tbfFatorDivisao").Value)
                nVlrBruto = BFX_E(iPosBcdVlr).Valor

                If M_CSTGLB = "CST0004" AndAlso
                       IsDate(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) AndAlso
                       ((Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Year(FPG.DtIniVigOrig)) And
                       (Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) = Month(FPG.DtIniVigOrig))) AndAlso
                       Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) <> 1 Then

                    iDias = oDll.CR_fUltimoDiaMes(Month(rsBnfOpc.Fields("bopDataInclusaoBenef").Value),
                                                      Year(rsBnfOpc.Fields("bopDataInclusaoBenef").Value))
                    iDias = iDias - Day(rsBnfOpc.Fields("bopDataInclusaoBenef").Value) + 1

                    nVlrBruto = Format6((BFX_E(iPosBcdVlr).Valor / 30) * iDias, "#,##0.00", 0, 0) 'Novo Valor

                End If

                ' The employer share is gross times FatorMultiplic divided by FatorDivisao. A
                ' gross of 200 with factors 3 and 4 gives 150.00 for the employer and 50.00 for
                ' the employee.
                nVlrBenefEmp = Format6((nVlrBruto * dbl_tbfFatorMultiplic / dbl_tbfFatorDivisao), "#,##0.00", 0, 0)

                nVlrBenefFunc = Format6((nVlrBruto - nVlrBenefEmp), "#,##0.00", 0, 0)
                'Para Calculo por Dependente
                stack.Push(6)
                GoTo CalcBenefEmpFunc
Ret4:
                nVlrEmpDepend = nVlrEmpDepend + nVlrBenefEmp
                nVlrFuncDepend = nVlrFuncDepend + nVlrBenefFunc
                GoTo Retorno
            End If
            rsFaixa.MoveNext()
        Loop
        GoTo Retorno
' Reached when the current company has no band rows at all.
SemFaixa:
        ' Falls back to company "000" only from the payroll's own company. A second miss, or a
        ' payroll company already "000", reports error 20 instead.
        If sEmpresa <> FPG.CodEmpresa Or sEmpresa = "000" Then GoTo SemTab
        sEmpresa = "000"
        GoTo RetFaixa
' Writes a per-beneficiary detail row only for entries flagged AssistMedica = 1, then falls
' through into Retorno.
CalcBenefEmpFunc:
        If BFX_E(iPosBcdVlr).AssistMedica = 1 Then
            sCmd.Clear()
            sCmd.Append("SELECT * FROM FICHAFINANC_DETALHE_BENEF")
            sCmd.Append(" WHERE ")
            sCmd.Append(" finCodPessoa = " & PES.lCodPess)
            sCmd.Append(" AND finNroDependente = " & rsBnfOpc.Fields("bopNroDependente").Value)
            sCmd.Append(" AND finTipoFolha ='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
            sCmd.Append(" AND finTipoFolhaSecund ='" & Replace(FPG.CodFolha, "'", "''") & "'")
            sCmd.Append(" AND finDataCompet = " & FPG.Competencia)
            sCmd.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(CStr(M_dDtIniVig), M_iClasseBD))
            sCmd.Append(" AND finCaracFolha = " & FPG.FolhaComplem)
            sCmd.Append(" AND finCodigoRubrica = " & BRD(56).Num)

            If rs IsNot Nothing Then
                rs.Close()
                rs = Nothing
            End If
            rs = goCnxA.Execute(sCmd.ToString, , 0)
            ' The insert happens only when no row exists for this person, dependent, payroll,
            ' competence, start date, characteristic and rubric. An existing row is left
            ' unchanged, even if the employee share has since changed.
            If rs.EOF Then
                sCmd.Clear()
                sCmd.Append("INSERT INTO FICHAFINANC_DETALHE_BENEF(")
                sCmd.Append(" finCodPessoa,")
                sCmd.Append(" finNroDependente,")
                sCmd.Append(" finTipoFolha,")
                sCmd.Append(" finTipoFolhaSecund,")
                sCmd.Append(" finDataCompet,")
                sCmd.Append(" finDtInicVigencia,")
                sCmd.Append(" finDtFimVigencia,")
                sCmd.Append(" finCaracFolha,")
                sCmd.Append(" finCodigoRubrica,")
                sCmd.Append(" finValorMonetario,")
                sCmd.Append(" finDataPagto,")
                sCmd.Append(" finCodFornecedor,")
                sCmd.Append(" finCodBeneficio,")
                sCmd.Append(" finBenefCPF,")
                sCmd.Append(" finBenefDataNascimento, finBenefCPFTitular")
                sCmd.Append(", finCodigoIdentificacao")
                sCmd.Append(", finCodigoIdentificacaoTipo")
                sCmd.Append(")")
                sCmd.Append(" VALUES (")
                sCmd.Append(PES.lCodPess & ",")
                sCmd.Append(rsBnfOpc.Fields("bopNroDependente").Value & ",")
                sCmd.Append("'" & Replace(FPG.CodFolhaApr, "'", "''") & "',")
                sCmd.Append("'" & Replace(FPG.CodFolha, "'", "''") & "',")
                sCmd.Append(FPG.Competencia & ",")
                sCmd.Append(oDll.CR_FormatDataEdit(CStr(M_dDtIniVig), M_iClasseBD, "") & ",")
                sCmd.Append(oDll.CR_FormatDataEdit(CStr(M_dDtFimVig), M_iClasseBD, "") & ",")
                sCmd.Append(FPG.FolhaComplem & ",")
                sCmd.Append(BRD(56).Num & ",")
                ' The stored amount is the employee share only.
                sCmd.Append(oDll.CR_DesformatVlr((nVlrBenefFunc)) & ",")
                sCmd.Append(oDll.CR_FormatDataEdit(M_dDtPagto, M_iClasseBD, "") & ",")
                sCmd.Append("'" & Replace(BFX_E(iPosBcdVlr).CdPrestador, "'", "''") & "',")
                sCmd.Append("'" & Replace(sTabelas, "'", "''") & "',")
                ' The beneficiary CPF is the titular's for dependent 0, otherwise the dependent's,
                ' and it is empty when no dependent joined.
                If rsBnfOpc.Fields("bopNroDependente").Value = 0 Then
                    sCmd.Append("'" & Replace(PES.CPFNumeroDigito, "'", "''") & "',")
                Else
                    sCmd.Append("'" & Replace("" & rsBnfOpc.Fields("depCPFNumeroDigito").Value, "'", "''") & "',")
                End If

                ' An empty birth date is stored as NULL instead of being formatted.
                If Trim(strTstBnf) = "" Then
                    sCmd.Append("NULL,")
                Else
                    sCmd.Append(oDll.CR_FormatDataEdit(strTstBnf, M_iClasseBD, "") & ",")
                End If
                ' The titular's CPF is always stored, followed by an empty identification code and
                ' identification type 2.
                sCmd.Append("'" & Replace(PES.CPFNumeroDigito, "'", "''") & "'") 'temDtValid
                sCmd.Append(",''") 'temDtValid
                sCmd.Append(",2") 'temDtValid
                sCmd.Append(")")

                goCnxA.Execute(sCmd.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)

            End If
        End If
        ' Retorno (alternativo) do SoComando
Retorno:
        ' Dispatches on the popped return code. Reaching Retorno with no pending call raises error
        ' 3, which ErrorHandler turns into zeroed outputs.
        If stack.Count = 0 Then Err.Raise(3)
        Select Case stack.Pop
            Case 1
                GoTo RetDep
            Case 2
                GoTo RetTit
            Case 3
                GoTo Ret1
            Case 4
                GoTo Ret2
            Case 5
                GoTo Ret3
            Case 6
                GoTo Ret4
        End Select
    End Sub
End Module
