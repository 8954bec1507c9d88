' Computes the vacation-provision figures for the employee in PES at a payroll end date. The
' results go into FER (entitlement, balance, advance) and RSC (vested and proportional avos). It
' first reads the newest acquisition row from HIST_FERIAS_AQS. If there is one, it walks
' HIST_FERIAS_GOZO newest-first to derive FER.Saldo from leave that starts after the payroll end,
' and this may move PES.dtIniAqs. It then counts months from PES.dtIniAqs to the payroll end,
' subtracts suspension losses and splits the total into whole years and a remainder. Finally it
' either rebalances them for a carried-over period or drops periods for which f0047 exceeds 180,
' reusing both the gozo recordset cursor and PES.dtIniAqs set earlier.
Imports ADODB
Imports CRLib80.CRBiblioteca
Imports VBLibrary
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib

    ''' <summary>
    ''' Returns True on success. On an invalid date or any runtime error, all FER and RSC outputs
    ''' are zeroed and False is returned. pTpCalcAvos only chooses which month's length is
    ''' subtracted when the leftover days exceed 30.
    ''' </summary>
    Public Function M_fCalcFeriasProv(pDtFimFolha As Object, pTpCalcAvos As Short) As Boolean

        Dim lRsHis As Recordset
        Dim lTemFeriasAtrasado As Boolean
        Dim bNovoPeriodoAquisitivo As Boolean
        Dim bFruicaoPosterior As Boolean
        Dim mSql As New System.Text.StringBuilder

        Dim lAvos As Single
        Dim lDias As Single
        Dim pdAuxData As Object
        Dim pdAuxData01 As Object

        Dim nRet As Short
        Dim xi_01 As Short
        Dim xi_21 As Short
        Dim vAbonoPerdido As Short
        Dim vAbonoPecuniari As Short
        Dim vAbonoAtraso As Short
        Dim xCritico As Short
        Dim mDirPerd As Short
        Dim dbDblInt As Double
        Dim mAbonoPerd As Double

        Dim nInd As Short
        Dim Contador As Short
        Dim lAvosPerdVenc As Short
        Dim lQtdPerdProp As Short
        Dim Situacao As Short
        Dim AvosPerdSuspensao As Short
        Dim ll_01 As Object
        Dim vInicPerAqs As Object
        Dim vFimPerAqs As Object
        Dim vFimSuspContr As String = ""

        ' Field objects are bound once per recordset and read again after each MoveNext, so they
        ' reflect the current row.
        Dim fldAqsDireito As Field
        Dim fldAqsSaldo As Field
        Dim fldAqsAntecip As Field
        Dim fldAqsInicPer As Field
        Dim fldAqsFimPer As Field

        Dim fldGozoInicUso As Field
        Dim fldGozoInicPerAqs As Field
        Dim fldGozoNroPer As Field
        Dim fldGozoFimUso As Field
        Dim fldGozoAbono As Field
        Dim fldGozoDias As Field

        On Error GoTo Trata_Erro

        nRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErro, "")

        M_fCalcFeriasProv = False

        ' A non-date payroll end jumps to Sai_Funcao_False, which zeroes the outputs; lRsHis is
        ' still Nothing there, so ok01 skips the Close.
        If Not IsDate6(pDtFimFolha) Then
            nRet = M_fMsgErro(22, "", CRLib80.crEnumTipoErro.crAviso, "Busca Rubr. Acum. Movimento")
            GoTo Sai_Funcao_False
        End If

        '>------------------Férias em Atraso----------------------<'

        mSql.Append("SELECT hfaQtdeDiasDireito, hfaDiasSaldo, hfaDiasAntecipacao, hfaInicPerAquisitivo, hfaFimPerAquisitivo FROM HIST_FERIAS_AQS")
        mSql.Append(" WHERE hfaCodPessoa=" & PES.lCodPess)
        mSql.Append(" ORDER BY hfaInicPerAquisitivo DESC")

        ' Only the first row is read, which is the acquisition period with the latest start.
        lRsHis = goCnxA.Execute(mSql.ToString, , 0)

        fldAqsDireito = lRsHis.Fields(0)
        fldAqsSaldo = lRsHis.Fields(1)
        fldAqsAntecip = lRsHis.Fields(2)
        fldAqsInicPer = lRsHis.Fields(3)
        fldAqsFimPer = lRsHis.Fields(4)

        If Not lRsHis.EOF Then

            lTemFeriasAtrasado = True

            With FER
                .DirMax = fldAqsDireito.Value
                .Saldo = oDll.CR_fFormataValor(fldAqsSaldo.Value)
                .Antecip = oDll.CR_fFormataValor(fldAqsAntecip.Value)
            End With
            bNovoPeriodoAquisitivo = False

            ' Expected end of a one-year period is start plus one year minus one day, e.g.
            ' 10/03/2022 gives 09/03/2023. A stored end that differs, while the start matches
            ' PES.dtIniAqs, marks a new acquisition period.
            ll_01 = VB6VariantMethods.DateAdd6("d", -1, VB6VariantMethods.DateAdd6("yyyy", 1, fldAqsInicPer.Value))

            If ll_01 <> fldAqsFimPer.Value And CDate6(PES.dtIniAqs) = fldAqsInicPer.Value Then 'não tem férias no período atual(ainda não tirou e não cadastrou), então no cálculo de férias realizado mês passado(do pagto das férias) foi gravado a próxima data
                bNovoPeriodoAquisitivo = True
            End If
        Else
            lTemFeriasAtrasado = False
        End If

        '>------------------Férias em Atraso (fim)----------------------<'

        lRsHis.Close()
        lRsHis = Nothing

        ' Gozo rows are read only when an acquisition row exists; otherwise all FER values are
        ' zeroed.
        If lTemFeriasAtrasado Then

            mSql.Clear()
            mSql.Append("SELECT hfgInicUsoFruicao, hfgInicPerAquisitivo, hfgNroPeriodoGozo, hfgFimUsofruicao, hfgAbonoPecuniario, hfgDiasGozados FROM HIST_FERIAS_GOZO")
            mSql.Append(" WHERE hfgCodPessoa=" & PES.lCodPess)
            ' Newest period comes first and, within it, the highest enjoyment number, so the first
            ' row is the last scheduled leave and each MoveNext steps back to an earlier one.
            mSql.Append(" ORDER BY hfgInicPerAquisitivo DESC, hfgNroPeriodoGozo DESC")

            lRsHis = goCnxA.Execute(mSql.ToString, , 0)

            fldGozoInicUso = lRsHis.Fields(0)
            fldGozoInicPerAqs = lRsHis.Fields(1)
            fldGozoNroPer = lRsHis.Fields(2)
            fldGozoFimUso = lRsHis.Fields(3)
            fldGozoAbono = lRsHis.Fields(4)
            fldGozoDias = lRsHis.Fields(5)

            If Not lRsHis.EOF Then 'aqui (não eof) em atraso e (não eof) no período (então tem que pegar os programados)

                ' Dates are compared as yyyy/mm/dd strings, which sort chronologically. Only leave
                ' starting after the payroll end changes FER; otherwise FER keeps the values
                ' loaded from HIST_FERIAS_AQS.
                If Format6(fldGozoInicUso.Value, "yyyy/mm/dd", 0, 0) > Format6(pDtFimFolha, "yyyy/mm/dd", 0, 0) Then

                    ' Moves the acquisition start to that leave's period; the month count below
                    ' starts from this date.
                    PES.dtIniAqs = fldGozoInicPerAqs.Value 'início do período aquisitivo

                    ' The number of the latest enjoyment decides how many earlier rows are
                    ' combined: none for 1, one for 2, two for any other value.
                    If fldGozoNroPer.Value = 1 Then
                        lRsHis.MoveNext() 'período 2 (programado)

                        If lRsHis.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        Else
                            FER.DirMax = 0 'hist não tinha programado qtd de
                            FER.Saldo = 0 ' dias para gozo (isso deduzia do
                            FER.Antecip = 0 'direito do programado)

                        End If
                    ElseIf fldGozoNroPer.Value = 2 Then
                        ' Inclusive day count, e.g. 10/01 to 19/01 gives 10.
                        xi_01 = VB6VariantMethods.DateDiff6("d", fldGozoInicUso.Value, fldGozoFimUso.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1 'dias gozados em atraso pagos no proximo periodo
                        vAbonoPerdido = fldGozoAbono.Value
                        lRsHis.MoveNext() 'período 3 (programado)
                        If lRsHis.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        Else
                            Dim xi_02 As Short = VB6VariantMethods.DateDiff6("d", fldGozoInicUso.Value, fldGozoFimUso.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                            vAbonoPecuniari = fldGozoAbono.Value

                            ' Example: DirMax 30, xi_01 10 and xi_02 10 give xCritico 20 and
                            ' mDirPerd 10. With no abono on the earlier row Saldo is 20, and with
                            ' no abono on the latest row it is 10. Otherwise Saldo is xi_01 plus
                            ' the days from M_fBuscaProgFerDiasAbono, or plus half of mDirPerd (5,
                            ' giving 15) when that returns 0.
                            xCritico = xi_02 + xi_01

                            If xCritico >= FER.DirMax Then
                                FER.Saldo = xi_01
                            Else
                                mDirPerd = FER.DirMax - xCritico
                                If vAbonoPecuniari = 0 Then
                                    FER.Saldo = xi_01 + mDirPerd
                                ElseIf vAbonoPerdido = 0 Then
                                    FER.Saldo = xi_01
                                Else

                                    dbDblInt = M_fBuscaProgFerDiasAbono(PES.lCodPess, PES.dtIniAqs, 2)
                                    If dbDblInt = 0 Then
                                        FER.Saldo = xi_01 + Int(mDirPerd / 2)
                                    Else
                                        FER.Saldo = xi_01 + dbDblInt
                                    End If
                                End If
                            End If
                        End If
                    Else 'período 3 (histórico)
                        ' Same scheme as the two-row case, with the latest row's days (xi_21) as
                        ' the base and its abono checked last.
                        xi_21 = VB6VariantMethods.DateDiff6("d", fldGozoInicUso.Value, fldGozoFimUso.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1 'dias gozados em atraso pagos no proximo periodo
                        vAbonoAtraso = fldGozoAbono.Value
                        lRsHis.MoveNext()
                        If lRsHis.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        Else
                        ' Set from the middle row: its days are added to the base only when that
                        ' leave also starts after the payroll end.
                        bFruicaoPosterior = False
                        If Format6(fldGozoInicUso.Value, "yyyy/mm/dd", 0, 0) > Format6(pDtFimFolha, "yyyy/mm/dd", 0, 0) Then
                            bFruicaoPosterior = True
                        End If
                        xi_01 = VB6VariantMethods.DateDiff6("d", fldGozoInicUso.Value, fldGozoFimUso.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                        vAbonoPerdido = fldGozoAbono.Value
                        lRsHis.MoveNext()
                        If lRsHis.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        Else
                            Dim xi_02 As Short = VB6VariantMethods.DateDiff6("d", fldGozoInicUso.Value, fldGozoFimUso.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                            vAbonoPecuniari = fldGozoAbono.Value

                            xCritico = xi_02 + xi_01 + xi_21

                            If xCritico >= FER.DirMax Then
                                FER.Saldo = xi_21

                                If bFruicaoPosterior Then FER.Saldo = FER.Saldo + xi_01
                            Else
                                mDirPerd = FER.DirMax - xCritico
                                If vAbonoPecuniari = 0 Then
                                    FER.Saldo = xi_01 + mDirPerd
                                ElseIf vAbonoPerdido = 0 Then
                                    FER.Saldo = xi_01
                                ElseIf vAbonoAtraso = 0 Then
                                    FER.Saldo = xi_21
                                Else

                                    dbDblInt = M_fBuscaProgFerDiasAbono(PES.lCodPess, PES.dtIniAqs, 3)
                                    If dbDblInt = 0 Then
                                        ' Int rounds down, so an odd remainder such as 7 adds 3.
                                        FER.Saldo = xi_21 + Int(mDirPerd / 2)
                                    Else
                                        FER.Saldo = xi_21 + dbDblInt
                                    End If

                                End If
                            End If
                        End If
                        End If
                    End If
                End If
            End If
        Else
            FER.DirMax = 0
            FER.Saldo = 0
            FER.Antecip = 0
        End If

        '>-----------------------------------------------------------------------------<'
        '>PROCESSO DE FERIAS
        'Encontra férias Vencida e Proporcional
        '>-----------------------------------------------------------------------------<'
        '-----------------------------------------------------------------
        'Prenche as datas auxiliares para encontrar a dif entre as datas
        '-----------------------------------------------------------------

        pdAuxData = PES.dtIniAqs
        pdAuxData01 = pDtFimFolha

        ' Shifting the start forward and the end back one month counts only the full months
        ' between them; the partial first and last months are handled through lDias. E.g. 15/03 to
        ' 31/08 becomes 15/04 to 31/07, 3 months apart, so lAvos is 4 (April to July).
        pdAuxData = VB6VariantMethods.DateAdd6("m", 1, pdAuxData)
        pdAuxData01 = VB6VariantMethods.DateAdd6("m", -1, pdAuxData01)

        lAvos = VB6VariantMethods.DateDiff6("m", pdAuxData, pdAuxData01, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        lAvos = lAvos + 1

        pdAuxData = PES.dtIniAqs
        pdAuxData01 = pDtFimFolha

        Select Case lAvos          'param qtd meses

            ' Start and end in the same month yield -1, and only the inclusive day span counts,
            ' e.g. 10/03 to 31/03 gives 22 days.
            Case -1
                lDias = VB6VariantMethods.DateDiff6("d", pdAuxData, pdAuxData01, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                lAvos = 0

            Case Is >= 0
                ' Days from the start day to the CR_fUltimoDiaMes value of the start month, plus
                ' the end day. If that value is 31 for March, 15/03 to 31/08 gives 17 + 31 = 48.
                lDias = oDll.CR_fUltimoDiaMes(Month(pdAuxData), Year(pdAuxData)) - Day(pdAuxData) + 1
                lDias = lDias + Day(pdAuxData01)

            ' A lower count, with the end month before the start month, gives no avos and no days.
            Case Else
                lAvos = 0
                lDias = 0
        End Select

        ' Above 30 the two partial months make one more avo, and the CR_fUltimoDiaMes value of the
        ' start month is removed (the end month's when pTpCalcAvos is 2). Continuing the example,
        ' 48 - 31 = 17 adds one avo, and 17 then passes the 15-day rule, so lAvos becomes 6.
        If lDias > 30 Then lAvos = lAvos + 1

        If lDias > 30 Then

            If pTpCalcAvos <> 2 Then
                lDias = lDias - oDll.CR_fUltimoDiaMes(Month(pdAuxData), Year(pdAuxData))

            Else
                lDias = lDias - oDll.CR_fUltimoDiaMes(Month(pdAuxData01), Year(pdAuxData01))

            End If
        End If


        ' A remainder of 15 days or more counts as one more avo; below that it is dropped.
        If lDias >= 15 Then lAvos = lAvos + 1

        '------------------------------
        'SE OCORRER SUSPENSÃO CONTRATUAL NO PERIODO
        'DESCONTA OS AVOS PERDIDOS NO CALCULO DE FERIAS VENCIDAS+PROPORCIONAIS
        '------------------------------

        Situacao = M_f77VerifSuspContr(PES.lCodPess, PES.dtIniAqs, pdAuxData01)
        If Situacao = 1 Then
            AvosPerdSuspensao = M_f77NroAvosPerdSuspContr(PES.lCodPess, PES.dtIniAqs, pdAuxData01)
        End If

        lAvos = lAvos - AvosPerdSuspensao

        ' lDias is reused for whole years, truncated toward zero: e.g. 27 avos give 24 vested and
        ' 3 proportional.
        lDias = Fix(lAvos / 12)
        RSC.AvFerVenc = lDias * 12
        RSC.AvFerProp = lAvos - RSC.AvFerVenc

        'Verifica se Houve férias em atraso para o período anterior
        If bNovoPeriodoAquisitivo And lTemFeriasAtrasado AndAlso Not lRsHis.EOF Then

            ' Without abono, 30 days and a Saldo of 0 give 12 avos. With abono, 20 days become
            ' 20/2*3 = 30, so 12 after truncation; Saldo/2.5 is added untruncated.
            If fldGozoAbono.Value = 0 Then
                mAbonoPerd = fldGozoDias.Value / 2.5 + FER.Saldo / 2.5
            Else 'a fração é dividida por 3
                mAbonoPerd = Fix(fldGozoDias.Value / 2 * 3 / 2.5) + (FER.Saldo / 2.5)
            End If

            ' Both branches keep AvFerVenc plus AvFerProp unchanged and only make mAbonoPerd the
            ' vested count.
            If RSC.AvFerVenc = 0 Then
                RSC.AvFerVenc = mAbonoPerd
                RSC.AvFerProp -= RSC.AvFerVenc

            Else
                RSC.AvFerProp = RSC.AvFerVenc + RSC.AvFerProp - mAbonoPerd
                RSC.AvFerVenc = mAbonoPerd
            End If

            M_fCalcFeriasProv = True

            ' M_vtCompPAIni is reset to a single element on both successful paths; index 0 is not
            ' filled here.
            ReDim M_vtCompPAIni(0)
        Else
            bNovoPeriodoAquisitivo = False

            ReDim M_vtCompPAIni(0)

            ' Periods are checked against f0047 only when M_DeducPAFeriasPerdido is set; otherwise
            ' the split above is returned as is.
            If M_DeducPAFeriasPerdido Then
                lAvosPerdVenc = 0
                lQtdPerdProp = 0
                Contador = 0
                vFimSuspContr = ""

                'Períodos vencidos: perde o direito se ultrapassar 180 dias
                If RSC.AvFerVenc <> 0 Then
                    vInicPerAqs = PES.dtIniAqs
                    ' One iteration per vested year, each starting the day after the previous
                    ' pass's end.
                    For nInd = 1 To RSC.AvFerVenc / 12
                        vFimPerAqs = VB6VariantMethods.DateAdd6("yyyy", 1, vInicPerAqs)
                        vFimPerAqs = VB6VariantMethods.DateAdd6("d", -1, vFimPerAqs)
                        ' With a contract suspension in the year, the end comes from
                        ' M_f77DeterFimPerAqs instead of the one-year date, and the next year
                        ' starts after it.
                        Situacao = M_f77VerifSuspContr(PES.lCodPess, vInicPerAqs, vFimPerAqs)
                        If Situacao = 1 Then
                            vFimSuspContr = M_f77DeterFimPerAqs(PES.lCodPess, vInicPerAqs, vFimPerAqs)
                            vFimPerAqs = vFimSuspContr
                        End If
                        ' The start date, the end date and the number 1 are pushed in this order
                        ' before each f0047 call.
                        M_SArg.Data = vInicPerAqs
                        M_s76Push(0)
                        M_SArg.Data = vFimPerAqs
                        M_s76Push(0)
                        M_SArg.Num = 1
                        M_s76Push(1)
                        ' A result over 180 removes the year's 12 avos; otherwise the year is kept
                        ' and listed.
                        If f0047() > 180 Then
                            lAvosPerdVenc = lAvosPerdVenc + 12
                        Else
                            Contador = Contador + 1
                            ' Contador starts at 1, so kept years fill indexes 1 upward in both
                            ' arrays, which grow together.
                            ReDim Preserve M_vtCompPAIni(Contador)
                            ReDim Preserve M_vtCompPAFim(Contador)
                            ' Entries are year plus two-digit month. E.g. 10/03/2022 to 09/03/2023
                            ' gives 202203 and, because both months are March, 202302 for the end.
                            M_vtCompPAIni(Contador) = Year(vInicPerAqs) & Format6(Month(vInicPerAqs), "0#", 0, 0)
                            If Month(vInicPerAqs) = Month(vFimPerAqs) Then
                                ll_01 = VB6VariantMethods.DateAdd6("m", -1, vFimPerAqs)
                            Else
                                ll_01 = vFimPerAqs
                            End If
                            M_vtCompPAFim(Contador) = Year(ll_01) & Format6(Month(ll_01), "0#", 0, 0)
                        End If
                        vInicPerAqs = VB6VariantMethods.DateAdd6("d", 1, vFimPerAqs)
                    Next
                End If

                'Período proporcional
                If RSC.AvFerProp <> 0 Then
                    ' After a suspension in the last vested year, the proportional span starts the
                    ' day after its adjusted end. Otherwise it starts AvFerVenc months after
                    ' PES.dtIniAqs; either way it runs to the payroll end.
                    If Not RSC.AvFerVenc = 0 And Situacao = 1 And vFimSuspContr <> "" Then
                        vInicPerAqs = VB6VariantMethods.DateAdd6("d", 1, vFimPerAqs)
                    Else
                        vInicPerAqs = VB6VariantMethods.DateAdd6("m", RSC.AvFerVenc, PES.dtIniAqs)
                    End If
                    vFimPerAqs = pDtFimFolha
                    M_SArg.Data = vInicPerAqs
                    M_s76Push(0)
                    M_SArg.Data = vFimPerAqs
                    M_s76Push(0)
                    M_SArg.Num = 1
                    M_s76Push(1)
                    ' A proportional span over 180 on f0047 voids all proportional avos.
                    If f0047() > 180 Then
                        lQtdPerdProp = lQtdPerdProp + 1
                    End If
                End If

                ' Lost vested avos are subtracted, with a floor of zero.
                RSC.AvFerVenc -= lAvosPerdVenc
                If RSC.AvFerVenc < 0 Then
                    RSC.AvFerVenc = 0
                End If
                If lQtdPerdProp <> 0 Then
                    RSC.AvFerProp = 0
                End If
            End If

            M_fCalcFeriasProv = True
        End If

' Common exit that closes whichever recordset is still open, which is the gozo one whenever it was
' queried.
ok01:
        If Not lRsHis Is Nothing Then lRsHis.Close()
        lRsHis = Nothing
        Exit Function

' A runtime error zeroes every output, reports the error and resumes at ok01, so the recordset
' still gets closed.
Trata_Erro:
        FER.DirMax = 0
        FER.Saldo = 0
        FER.Antecip = 0
        RSC.AvFerVenc = 0
        RSC.AvFerProp = 0

        nRet = M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.crErro, "Calc. Prov. Férias")
        M_fCalcFeriasProv = False

        Resume ok01
' Reached only from the date check.
Sai_Funcao_False:
        FER.DirMax = 0
        FER.Saldo = 0
        FER.Antecip = 0
        RSC.AvFerVenc = 0
        RSC.AvFerProp = 0
        M_fCalcFeriasProv = False
        GoTo ok01

    End Function


End Module
