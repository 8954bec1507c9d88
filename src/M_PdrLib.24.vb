' Computes a person's vacation balance and vacation provision months, both expired and
' proportional, and writes the results into the shared FER and RSC records and into module-level
' competence arrays. It first reads the latest acquisition period from HIST_FERIAS_AQS. When one
' exists, it walks the HIST_FERIAS_GOZO rows newest-first and derives FER.Saldo from the vacation
' periods that start after the payroll end date. It then steps through one-year acquisition
' periods from PES.dtIniAqs up to a cutoff date, counting months in each period and summing what
' M_f77VerifFaltas returns. The gozo recordset stays open to the end because its current row feeds
' the final redistribution.
Option Strict Off
Option Explicit On

Imports ADODB
Imports CRLib80
Imports System.Text
Imports VBLibrary.VB6Methods
Imports VBLibrary.VB6VariantMethods

Partial Module M_PdrLib


    '-----------------------------------------------------------------------------------------------------------------
    Public Function M_fCalcFeriasProvAfInterno(pDtFimFolha As Object, _
                                               pTpCalcAvos As Short) As Boolean

        '-----------------------------------------------------------------------------------------------------------------
        'Calcula a provisão de férias proporcional e vencido
        '-----------------------------------------------------------------------------------------------------------------
        Dim lSQL As New StringBuilder
        Dim lRs As Recordset
        Dim lfetmp As Single
        Dim lSepFer As Single
        Dim lValP1 As String
        Dim lFeriasAberto As Boolean
        Dim lTempFer As Short
        Dim lTempFerP1 As Short
        Dim lDiaFim As Short
        Dim lAbono As Short
        Dim lAbono1 As Short
        Dim lAbonoP1 As Short
        Dim lTotDiasFer As Short
        Dim lResto As Short
        Dim lTmp As Double
        Dim lDtAux As Object = Nothing
        Dim lDiasVencPAperdido As Short
        Dim lDiasPropPAperdido As Short
        Dim lInd As Short
        Dim lPropAtual As Short
        Dim lPropAtual1 As Short
        Dim lDVenc As Double
        Dim lDProp As Double
        Dim lAvisoVenc As Double
        Dim lAvisoProp As Double
        Dim lCV1 As Short
        Dim lCProp1 As Short
        Dim lCV As Short
        Dim lCProp As Short
        Dim lD1 As Object = Nothing
        Dim lD2 As Object = Nothing
        Dim lDRet As Object = Nothing
        Dim vIni As Object = Nothing
        Dim vFim As Object = Nothing
        Dim lvlr As Double
        Dim lVenc As Boolean
        Dim lVencGozo As Boolean
        Dim lDtIni As Object = Nothing
        Dim lDtFim As Object = Nothing
        Dim lDtMax As Object = Nothing
        Dim lProgAberto As Boolean

        ' Any runtime error jumps to L2, which zeroes every output, reports the error and resumes
        ' at L0 so the recordset is still closed.
        On Error GoTo L2

        M_fMsgErro(0)

        'Retorno falso caso haja alguma suspenção irregular
        M_fCalcFeriasProvAfInterno = False

        ' An invalid payroll end date gives up through L3, which zeroes FER and RSC and returns
        ' False without running any query.
        If Not IsDate6(pDtFimFolha) Then
            M_fMsgErro(22, , crEnumTipoErro.crTpErroAviso, "Busca Rubr. Acum. Movimento")
            GoTo L3
        End If

        lSQL.Append("SELECT * FROM HIST_FERIAS_AQS")
        lSQL.Append(" WHERE hfaCodPessoa=" & PES.lCodPess)
        lSQL.Append(" ORDER BY hfaInicPerAquisitivo DESC")
        ' Rows are sorted newest acquisition start first, so only the first row is read and it is
        ' the current or most recent period.
        lRs = goCnxA.Execute(lSQL.ToString)

        If Not lRs.EOF Then
            'Pegando dados de fechamento anterior
            lFeriasAberto = True

            FER.DirMax = lRs.Fields("hfaQtdeDiasDireito").Value
            FER.Saldo = oDll.CR_fFormataValor(lRs.Fields("hfaDiasSaldo").Value)
            FER.Antecip = oDll.CR_fFormataValor(lRs.Fields("hfaDiasAntecipacao").Value)

            lProgAberto = False

            ' Builds the expected end of a full period as start plus one year minus one day, for
            ' example 01/03/2023 to 29/02/2024.
            lDtAux = DateAdd6("d", -1, DateAdd6("yyyy", 1, lRs.Fields("hfaInicPerAquisitivo").Value))

            ' The period counts as open only when its stored end differs from that full-year end
            ' and it is the same period the person record currently points at.
            If (lDtAux <> lRs.Fields("hfaFimPerAquisitivo").Value) And (CDate6(PES.dtIniAqs) = lRs.Fields("hfaInicPerAquisitivo").Value) Then
                lProgAberto = True
            End If

        Else
            lFeriasAberto = False
        End If
        ' Setting lRs to Nothing here lets the cleanup at L0 skip closing when the gozo query
        ' never runs.
        lRs.Close()
        lRs = Nothing

        If lFeriasAberto Then
            lSQL.Clear()
            lSQL.Append("SELECT * FROM HIST_FERIAS_GOZO")
            lSQL.Append(" WHERE hfgCodPessoa=" & PES.lCodPess)
            lSQL.Append(" ORDER BY hfgInicPerAquisitivo DESC, hfgNroPeriodoGozo DESC")
            ' Within each acquisition period, the highest gozo number comes first, so MoveNext
            ' steps from the latest split back toward the first split.
            lRs = goCnxA.Execute(lSQL.ToString)

            If Not lRs.EOF Then
                ' Both dates are formatted as yyyy/mm/dd, so comparing the strings gives
                ' chronological order; only a gozo that starts after the payroll end date changes
                ' the balance.
                If Format6(lRs.Fields("hfgInicUsoFruicao").Value, "yyyy/mm/dd") > Format6(pDtFimFolha, "yyyy/mm/dd") Then

                    ' Repoints the person's acquisition start to the period of that future gozo,
                    ' which the provision loop below starts from.
                    PES.dtIniAqs = lRs.Fields("hfgInicPerAquisitivo").Value

                    ' A single-period gozo zeroes the entitlement, balance and advance whether or
                    ' not an older row follows.
                    If lRs.Fields("hfgNroPeriodoGozo").Value = 1 Then
                        lRs.MoveNext()
                        If lRs.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        Else
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        End If

                    ElseIf lRs.Fields("hfgNroPeriodoGozo").Value = 2 Then
                        ' Day counts are inclusive, so a gozo from 01/07 to 10/07 gives 10.
                        lTempFer = DateDiff6("d", lRs.Fields("hfgInicUsoFruicao").Value, lRs.Fields("hfgFimUsofruicao").Value) + 1
                        lAbono1 = lRs.Fields("hfgAbonoPecuniario").Value
                        lRs.MoveNext()

                        If lRs.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        Else

                            lDiaFim = DateDiff6("d", lRs.Fields("hfgInicUsoFruicao").Value, lRs.Fields("hfgFimUsofruicao").Value) + 1
                            lAbono = lRs.Fields("hfgAbonoPecuniario").Value

                            lTotDiasFer = lDiaFim + lTempFer

                            ' If both splits together use up the entitlement, the balance is just
                            ' the days of the future second split.
                            If lTotDiasFer >= FER.DirMax Then
                                FER.Saldo = lTempFer
                            Else
                                ' Example with entitlement 30 and two 10-day splits: lResto is 10,
                                ' and with no abono on the first split the balance becomes 10 + 10
                                ' = 20.
                                lResto = FER.DirMax - lTotDiasFer

                                If lAbono = 0 Then
                                    FER.Saldo = lTempFer + lResto
                                ElseIf lAbono1 = 0 Then
                                    FER.Saldo = lTempFer
                                Else
                                    ' When both splits carry an abono, the programmed abono days
                                    ' are looked up; if none are found, half the remaining days,
                                    ' rounded down, are used instead.
                                    lTmp = M_fBuscaProgFerDiasAbono(PES.lCodPess, PES.dtIniAqs, 2)
                                    If lTmp = 0 Then
                                        FER.Saldo = lTempFer + Int(lResto / 2)
                                    Else
                                        FER.Saldo = lTempFer + lTmp
                                    End If
                                End If
                            End If
                        End If
                    Else

                        'Retira a primeira ferias do restante do periodo
                        lTempFerP1 = DateDiff6("d", lRs.Fields("hfgInicUsoFruicao").Value, lRs.Fields("hfgFimUsofruicao").Value) + 1
                        ' With three or more splits, the newest row's days are kept apart as
                        ' lTempFerP1 before the two older rows are read.
                        lAbonoP1 = lRs.Fields("hfgAbonoPecuniario").Value
                        lRs.MoveNext()

                        'Retira os dois primeiros gozos
                        If lRs.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0

                        Else
                        lVencGozo = False
                        ' The middle split is added to the balance only when it also starts after
                        ' the payroll end date.
                        If Format6(lRs.Fields("hfgInicUsoFruicao").Value, "yyyy/mm/dd") > Format6(pDtFimFolha, "yyyy/mm/dd") Then
                            lVencGozo = True
                        End If

                        lTempFer = DateDiff6("d", lRs.Fields("hfgInicUsoFruicao").Value, lRs.Fields("hfgFimUsofruicao").Value) + 1
                        lAbono1 = lRs.Fields("hfgAbonoPecuniario").Value
                        lRs.MoveNext()
                        If lRs.EOF Then
                            FER.DirMax = 0
                            FER.Saldo = 0
                            FER.Antecip = 0
                        Else

                            lDiaFim = DateDiff6("d", lRs.Fields("hfgInicUsoFruicao").Value, lRs.Fields("hfgFimUsofruicao").Value) + 1
                            lAbono = lRs.Fields("hfgAbonoPecuniario").Value

                            ' All three splits are summed against the entitlement, using the same
                            ' rule as the two-split case.
                            lTotDiasFer = lDiaFim + lTempFer + lTempFerP1

                            If lTotDiasFer >= FER.DirMax Then
                                FER.Saldo = lTempFerP1
                                If lVencGozo Then
                                    FER.Saldo = FER.Saldo + lTempFer
                                End If
                            Else
                                lResto = FER.DirMax - lTotDiasFer

                                If lAbono = 0 Then
                                    FER.Saldo = lTempFer + lResto
                                ElseIf lAbono1 = 0 Then
                                    FER.Saldo = lTempFer
                                ElseIf lAbonoP1 = 0 Then
                                    FER.Saldo = lTempFerP1
                                Else
                                    lTmp = M_fBuscaProgFerDiasAbono(PES.lCodPess, PES.dtIniAqs, 3)
                                    If lTmp = 0 Then
                                        FER.Saldo = lTempFerP1 + Int(lResto / 2)
                                    Else
                                        FER.Saldo = lTempFerP1 + lTmp
                                    End If

                                End If
                            End If
                        End If
                        End If
                    End If 'Fim da verificação do registro
                End If
            End If
        Else
            FER.DirMax = 0
            FER.Saldo = 0
            FER.Antecip = 0
        End If 'Ferias Aberto

        'Agora é tratada a provisão de férias, entretanto segundo calendário de férias
        lValP1 = PES.dtIniAqs

        'Data maxima para calculo da provisão de férias
        If FPG.TipoFolha <> TPFLH_RES Then
            'Caso não seja um cálculo de rescisão
            lDtMax = pDtFimFolha
        Else
            ' In a rescission with indemnified notice, the cutoff is projected by the notice days:
            ' rescission on 10/03 with 30 notice days gives 08/04.
            If RSC.AvInden = 1 Then
                lDtMax = DateAdd6("d", RSC.DiasAviso - 1, RSC.dtResc)
            Else
                lDtMax = RSC.dtResc
            End If
        End If

        lPropAtual = 0
        lPropAtual1 = 0
        lDVenc = 0
        lDProp = 0
        lCV1 = 0
        lCProp1 = 0
        lCV = 0
        lCProp = 0
        'Início para calculo de período proporcional
        lD1 = lValP1
        ' Each acquisition period spans one year minus one day from its start.
        lD2 = DateAdd6("yyyy", 1, lD1)
        lD2 = DateAdd6("d", -1, lD2)

        'Calcular se o período aquisitivo em questão passou por afastamentos
        'acima de 180 dias. Se sim, calcular os dias proporcionais desde o
        'início de suspensão proporcional
        If M_f77VerifSuspContr(PES.lCodPess, lD1, lD2) = 1 Then
            'Se existe uma suspensão contratual, deve-se alterar a data final do
            'período aquisitivo para a data inicial da suspensão (antes dos 180 dias)
            'para fins de cálculo da provisão de férias proporcional
            lD2 = M_f77DeterFimPerAqs(PES.lCodPess, lD1, lD2)
        End If


        lInd = 0
        ' The competence arrays and the proportional-period date are module state shared with
        ' other routines; they are reset here, and index 0 is left unused because lInd is
        ' incremented before each store.
        ReDim M_vtCompPAIni(0)
        ReDim M_vtCompPAFim(0)
        M_dtPerAqsProporcional = ""

        'Verificar se a data inicial do período aquisitivo atual é inferior 
        'a data da rescisão para calculo proporcional
        Do While DateDiff6("d", lD1, lDtMax) >= 0

            'Verificar se a data final do período aquisitivo atual é inferior a data da
            'resilisão para calculo vencido
            If DateDiff6("d", lD2, lDtMax) >= 0 Then
                lVenc = True
            Else
                lVenc = False
                lD2 = lDtMax
            End If

            lDtIni = DateAdd6("m", 1, lD1)
            lDtFim = DateAdd6("m", -1, lD2)

            ' Counts whole months strictly inside the period by trimming one month from each end
            ' and then adding 1; the leftover days are measured separately below.
            lfetmp = DateDiff6("m", lDtIni, lDtFim) 'Definir número de meses por período
            lfetmp = lfetmp + 1

            lDtIni = lD1
            lDtFim = lD2

            'Alterado para resolver calculo proporcional defeituoso
            Select Case lfetmp

                ' A result of -1 means the period is shorter than about one month, so all of its
                ' days go to the remainder and no whole month is counted.
                Case Is = -1
                    lSepFer = DateDiff6("d", lDtIni, lDtFim) + 1
                    lfetmp = 0

                Case Is >= 0
                    'Verificar qual mês entrara para o calculo de proporcional
                    vIni = DateAdd6("m", -1, lDtFim)
                    ' The remainder runs from the start day placed in the month before the end
                    ' through the end date; if that month is too short for the start day, its last
                    ' day is used instead.
                    lSepFer = oDll.CR_fUltimoDiaMes(Month(vIni), Year(vIni))

                    If Day(lDtIni) > lSepFer Then
                        'Se sim for, tem de achar a data de inicio correta, defasada
                        lDtIni = Format6(Format6(lSepFer, "0#") & "/" & Format6(Month(vIni), "0#") & "/" & Year(vIni), "dd/mm/yyyy")
                        'Como não foi gerado o dia, porém o mês e ano anteriores, eles entram para
                        'comporem meses, então, para a variável não ficar negativa,
                        'gero 30 dias --> dia 2 ao dia 31 de cada mês
                    Else
                        lDtIni = Format6(Format6(Day(lDtIni), "0#") & "/" & Format6(Month(vIni), "0#") & "/" & Year(vIni), "dd/mm/yyyy")
                    End If

                    lSepFer = DateDiff6("d", lDtIni, lDtFim) + 1

                Case Else
                    lfetmp = 0
                    lSepFer = 0
            End Select

            ' Worked example for 01/01/2023 to 20/06/2023: 4 inner months, a remainder of 51 days
            ' from 01/05 becomes 5 months plus 20 days, and 20 >= 15 adds one more month, giving
            ' 6. A full year from 01/01 gives 12.
            If lSepFer > 30 Then
                lfetmp = lfetmp + 1

                If pTpCalcAvos <> 2 Then
                    lSepFer = lSepFer - oDll.CR_fUltimoDiaMes(Month(lDtIni), Year(lDtIni))
                Else
                    ' With pTpCalcAvos 2, the month subtracted is the end month's length, using
                    ' the start year.
                    lSepFer = lSepFer - oDll.CR_fUltimoDiaMes(Month(lDtFim), Year(lDtIni))
                End If
            End If

            If lSepFer >= 15 Then
                lfetmp = lfetmp + 1
            End If

            If lVenc Then
                lPropAtual = lfetmp
                lPropAtual1 = 0
            Else
                lPropAtual1 = lfetmp
                lPropAtual = 0
            End If

            ' Deduction of lost periods is optional and is controlled by the module flag.
            If M_DeducPAFeriasPerdido Then

                lDiasVencPAperdido = 0
                lDiasPropPAperdido = 0

                'Verificação de perda para cálculos vencidos
                If lPropAtual <> 0 Then
                    vIni = lD1
                    vFim = lD2

                    'motivos suportados pela rotina de afastamento
                    M_SArg.Data = vIni
                    ' The two period dates and the number 1 are pushed as arguments before f0047
                    ' is called; a result over 180 marks the expired period as lost.
                    M_s76Push(0)
                    M_SArg.Data = vFim
                    M_s76Push(0)
                    M_SArg.Num = 1
                    M_s76Push(1)

                    If f0047() > 180 Then
                        lDiasVencPAperdido = lDiasVencPAperdido + 1
                        ' A lost period's count is zeroed; when an absence return date is found,
                        ' the next period starts the day after it instead of after lD2.
                        lDRet = M_f76GetDtRetornoAfast(PES.lCodPess, vIni, vFim)
                        If IsDate6(lDRet) Then
                            vFim = lDRet
                        End If

                        lPropAtual = 0
                    Else
                        lInd = lInd + 1
                        ReDim Preserve M_vtCompPAIni(lInd)
                        ReDim Preserve M_vtCompPAFim(lInd)
                        ' Competences are stored as YYYYMM, so 15/03/2023 becomes 202303.
                        M_vtCompPAIni(lInd) = Year(vIni) & Format6(Month(vIni), "0#")

                        ' When the start and end months match, as in 15/03/2023 to 14/03/2024, the
                        ' end competence backs up one month to 202402.
                        If Month(vIni) = Month(vFim) Then
                            lDtAux = DateAdd6("m", -1, vFim)
                        Else
                            lDtAux = vFim
                        End If

                        M_vtCompPAFim(lInd) = Year(lDtAux) & Format6(Month(lDtAux), "0#")
                    End If
                End If

                'Verificação de perda para cálculos proporcionais
                If lPropAtual1 <> 0 Then
                    vIni = lD1
                    ' The proportional check measures up to the payroll end date, not the clipped
                    ' period end.
                    vFim = pDtFimFolha

                    M_SArg.Data = vIni
                    M_s76Push(0)
                    M_SArg.Data = vFim
                    M_s76Push(0)
                    M_SArg.Num = 1
                    M_s76Push(1)

                    If f0047() > 180 Then
                        lDiasPropPAperdido = lDiasPropPAperdido + 1
                        lPropAtual1 = 0
                    ElseIf Not (Day(lD1) = Day(PES.dtIniAqs)) And Not (Month(lD1) = Month(PES.dtIniAqs)) Then
                        'Calcular Data da Admissão para não gerar provisão proporcional
                        M_dtPerAqsProporcional = vIni
                    Else
                        M_dtPerAqsProporcional = ""
                    End If
                End If
            End If

                If lVenc Then
                    ' Expired and proportional results are summed separately across all loop
                    ' passes; M_f77VerifFaltas receives the month count with the period end and
                    ' start.
                    lAvisoVenc = M_f77VerifFaltas(lPropAtual, lD2, lD1)
                    lDVenc = lDVenc + lAvisoVenc
                    lCV = lCV + lCV1
                Else
                    lAvisoProp = M_f77VerifFaltas(lPropAtual1, lD2, lD1)
                    lDProp = lDProp + lAvisoProp
                    lCProp = lCProp + lCProp1
                End If

                'Ajustes antes do próximo laço
                If lDiasVencPAperdido <> 0 And IsDate6(lDRet) Then
                    lD1 = DateAdd6("d", 1, lDRet)

                    lD2 = DateAdd6("yyyy", 1, lD1)
                    lD2 = DateAdd6("d", -1, lD2)
                Else
                    lD1 = DateAdd6("d", 1, lD2)

                    lD2 = DateAdd6("yyyy", 1, lD1)
                    lD2 = DateAdd6("d", -1, lD2)
                End If

                'Definir calculo de suspensão
                If M_f77VerifSuspContr(PES.lCodPess, lD1, lD2) = 1 Then
                    lD2 = M_f77DeterFimPerAqs(PES.lCodPess, lD1, lD2)
                End If
        Loop

        RSC.AvFerVenc = lDVenc
        RSC.AvFerProp = lDProp

        ' The first condition is evaluated before AndAlso, so when no acquisition row was found,
        ' lRs, which is Nothing, is never touched; the row used is wherever the gozo navigation
        ' stopped.
        If lProgAberto And lFeriasAberto AndAlso Not lRs.EOF Then
            'AQUI EH COM EXATIDAO 
            If lRs.Fields("hfgAbonoPecuniario").Value = 0 Then
                ' Days are converted to months at 2.5 days each: 20 days enjoyed plus a balance of
                ' 10 gives 8 + 4 = 12; with an abono, 20 days count as 30 before dividing.
                lvlr = lRs.Fields("hfgDiasGozados").Value / 2.5 + FER.Saldo / 2.5
            Else
                lvlr = Fix(lRs.Fields("hfgDiasGozados").Value / 2 * 3 / 2.5) + FER.Saldo / 2.5
            End If

            ' Both branches keep the sum of expired and proportional unchanged and only move lvlr
            ' into the expired part.
            If RSC.AvFerVenc = 0 Then
                RSC.AvFerVenc = lvlr
                RSC.AvFerProp = RSC.AvFerProp - RSC.AvFerVenc
            Else
                RSC.AvFerProp = RSC.AvFerVenc + RSC.AvFerProp - lvlr
                RSC.AvFerVenc = lvlr
            End If
            M_fCalcFeriasProvAfInterno = True

            ' The competence arrays are cleared whenever this redistribution replaces the expired
            ' value.
            ReDim M_vtCompPAIni(0)
            ReDim M_vtCompPAFim(0)
        Else
            lProgAberto = False
            M_fCalcFeriasProvAfInterno = True
        End If

L0:
        ' Closes the gozo recordset when it is still held; the acquisition recordset was already
        ' released earlier.
        If Not lRs Is Nothing Then
            lRs.Close()
        End If
        lRs = Nothing
        Exit Function

L2:
        FER.DirMax = 0
        FER.Saldo = 0
        FER.Antecip = 0
        RSC.AvFerVenc = 0
        RSC.AvFerProp = 0
        M_fMsgErro(Err.Number, Err.Description, , "Calc. Prov. Férias")
        M_fCalcFeriasProvAfInterno = False
        Resume L0

L3:
        FER.DirMax = 0
        FER.Saldo = 0
        FER.Antecip = 0
        RSC.AvFerVenc = 0
        RSC.AvFerProp = 0
        M_fCalcFeriasProvAfInterno = False
        GoTo L0

    End Function

End Module
