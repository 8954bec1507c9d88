' Works out holiday entitlement days, days lost to absences, gozo and licence splits across
' calendar months, and the next acquisition date for the current employee. The period type passed
' in decides which of several entry blocks runs. Two shared blocks do most of the work: L1713
' computes entitlement and subtracts absences, and L1714 lays the enjoyed days and any restricted
' licence over the calendar. Each entry block pushes a return code on a local stack before jumping
' into a shared block, and L1780 pops that code to resume the caller. All results go into the
' shared FER record, which the blocks read and write in turn, together with the PES, RSC, FPG and
' HPF/HPA records.
Option Strict Off
Option Explicit On

Imports CRLib80
Imports VBLibrary

Partial Module M_PdrLib

    ''' <summary>
    ''' Returns True unless the error handler or OUTERROR runs; OUTERROR is reached when a required
    ''' parameter or history lookup fails. pPeriodo is a String compared with numbers under Option
    ''' Strict Off, so "2" matches Case 2, and any value not listed, such as 1, takes Case Else.
    ''' </summary>
    Public Function M_f76GetDireitoFerias(pPeriodo As String) As Boolean
        'Objetivo...: Buscar o direito de Férias
        Dim Direito As Double
        Dim FTo As Double
        Dim FRu As Double
        Dim lFerGozadas As Double
        Dim lMaxRubr As Double
        Dim Min As Short
        Dim lSusp As Short
        ' Holds return codes for the shared blocks L1713 and L1714. A block that finishes jumps to
        ' L1780, which pops the top code and branches back to the matching label, so pushes and
        ' pops must stay paired or control resumes in the wrong place.
        Dim pilha As New Stack(Of Integer)
        On Error GoTo XERRO
        Dim oParam As New oParamFerias
        Dim lErro As Short = M_fMsgErro(0, "", crEnumTipoErro.Erro, "")
        Dim nRC As Short            'Rubrica de Faltas
        Dim lRecebe As Short
        Dim lMaxFaltas As Double
        Dim lExcedeu As Boolean
        Dim MesBase As Short
        Dim mDiaIniUsu As Short
        ' Fraction of a year, in twelfths, that the base entitlement is scaled by in L1713; it can
        ' differ from lMenor, for example when TratPAQ = 0 forces 12.
        Dim lAvos As Double
        ' Months counted for the period; L1713 uses it as the absence lookup window and to scale
        ' the absence reduction for incomplete years.
        Dim lMenor As Double
        Dim FFer As Double
        Dim lAfa As Short           'Código de Afastamento
        Dim mNroMeses As Double
        Dim LicFer As Short = -1
        Dim TratL As Short = 0
        Dim lDtAqsProp As String = ""
        Dim lFerProp As Boolean
        Dim i As Short
        Dim mAcresceMeses As Integer
        Dim mDtIniMov As String = ""
        Dim lDescAcum As Double
        Dim Anteriores As Double
        Dim FFi As Object = Nothing
        ' Marks the caller for the absence date logic in L1713; 1 and 5 stop FFi from being moved
        ' back one extra month.
        Dim mAcaIni As Short
        Dim mAdmissao As Object = Nothing
        Dim mFimPrest As Object = Nothing
        Dim mDefinirFimPerAqs As String = ""
        oParam.Cnx = goCnxA
        ' Set to True first so that every normal exit through L1712 reports success; only XERRO
        ' and OUTERROR clear it.
        M_f76GetDireitoFerias = True
        lFerProp = False
        lExcedeu = False
        mAcaIni = 0

        Select Case pPeriodo
            ' Vencidas path: a full 12 months, then L15; return code 1 exits through L1712 after
            ' the nested blocks return.
            Case 2 '2 - Anterior com Férias Vencidas
                lMenor = 12
                lAvos = lMenor
                pilha.Push(1)
                GoTo L15
            Case 3 '3 - Anterior com Férias Proporcionais
                lMenor = 12
                lAvos = lMenor
                pilha.Push(2)
                GoTo L18
            Case 4 '4 - Programação de Férias
                pilha.Push(3)
                GoTo L10
            Case 5 '5 - Recálculo de Férias
                ' Recalculation handles the vencidas and proporcionais portions one after the
                ' other; when both RSC fields are zero, nothing runs and the function returns
                ' True.
                If RSC.AvFerVenc > 0 Then 'Por critérios de férias vencidas
                    lMenor = RSC.AvFerVenc
                    lAvos = lMenor
                    ' Absences are looked up up to one month before the end of the acquisition
                    ' period.
                    lDtAqsProp = CStr(DateAdd("m", -1, FER.dtFimAqs))
                    'CASO EXISTA UM AFASTAMENTO VIGÊNCIA DE SUSPENSÃO DE CONTRATO DE TRABALHO E O FIM DA VIGÊNCIA SEJA MENOR QUE O FIM DO PERÍODO AQUISITIVO
                    lSusp = M_f77VerifSuspContr(PES.lCodPess, FER.dtIniAqs, CStr(FER.dtFimAqs))
                    ' A contract suspension in the period replaces the period end with the date
                    ' M_f77DeterFimPerAqs returns.
                    If lSusp = 1 Then
                        mDefinirFimPerAqs = M_f77DeterFimPerAqs(PES.lCodPess, PES.dtIniAqs, CStr(FER.dtFimAqs))
                        FER.dtFimAqs = mDefinirFimPerAqs
                    End If
                    ' L1713 skips the proportional-only extra month shift when mAcaIni is 5.
                    mAcaIni = 5 'IMPEDIR QUE SEJA CONSIDERADO FÉRIAS PROPORCIONAIS
                    pilha.Push(4)
                    GoTo L1713
L1702:
                    ' Return point of code 4: the computed Direito is divided by 2.5 and stored
                    ' with two decimals, then execution continues into the proporcionais check.
                    RSC.AvFerVenc = VB6Methods.Format6(Direito / 2.5, "##0.00", 0, 0)
                End If
                If RSC.AvFerProp > 0 Then
                    lMenor = RSC.AvFerProp
                    lAvos = lMenor
                    ' For the proportional portion, absences are read up to the extended original
                    ' competence instead of the period end.
                    lDtAqsProp = oDll.CR_fExtendCompetencia(CStr(FPG.CompetOriginal))
                    If RSC.AvFerVenc > 0 Then 'Por critérios de férias vencidas
                        'CASO EXISTA UM AFASTAMENTO VIGÊNCIA DE SUSPENSÃO DE CONTRATO DE TRABALHO E O FIM DA VIGÊNCIA SEJA MENOR QUE O FIM DO PERÍODO AQUISITIVO
                        If lSusp = 1 Then
                            ' When the vencidas period had a suspension, the next suspension check
                            ' covers the year after the current period end, and any suspension
                            ' found moves dtFimAqs again.
                            lSusp = M_f77VerifSuspContr(PES.lCodPess, CStr(DateAdd("d", 1, FER.dtFimAqs)), CStr(DateAdd("yyyy", 1, FER.dtFimAqs)))
                            If lSusp = 1 Then
                                mDefinirFimPerAqs = M_f77DeterFimPerAqs(PES.lCodPess, CStr(DateAdd("d", 1, FER.dtFimAqs)), CStr(DateAdd("yyyy", 1, FER.dtFimAqs)))
                                FER.dtFimAqs = mDefinirFimPerAqs
                            End If
                        Else
                            ' Without a prior suspension, the check covers the second year counted
                            ' from dtIniAqs, ending the day before its second anniversary.
                            lSusp = M_f77VerifSuspContr(PES.lCodPess, CStr(DateAdd("yyyy", 1, FER.dtIniAqs)), CStr(DateAdd("d", -1, DateAdd("yyyy", 2, FER.dtIniAqs))))
                        End If
                    Else 'QUANDO NÃO EXISTE PERÍODO AQUISITIVO FECHADO
                        ' With no closed vencidas period, only the first year from dtIniAqs is
                        ' checked.
                        lSusp = M_f77VerifSuspContr(PES.lCodPess, FER.dtIniAqs, CStr(DateAdd("d", -1, DateAdd("yyyy", 1, FER.dtIniAqs))))
                    End If
                    ' Makes L1713 take the proportional absence branch when the absence parameter
                    ' is non-zero.
                    lFerProp = True
                    pilha.Push(5)
                    GoTo L1713
L1704:
                    ' Return point of code 5; same division and format as for vencidas, now stored
                    ' in AvFerProp.
                    RSC.AvFerProp = VB6Methods.Format6(Direito / 2.5, "##0.00", 0, 0)
                End If
            Case Else
                ' Fixed calculation takes the programmed entitlement as is and skips L1713, then
                ' falls through to L1705.
                If FER.CalcFixo = 1 Then
                    FER.DirMax = FER.DirProg
                    FER.dtNovoAqs = DateAdd("d", 1, FER.dtFimAqs)
                Else
                    'Calcula os meses de Trabalho realmente
                    Dim lDias As Double = DateDiff("d", FER.dtIniAqs, FER.dtIniUsu)
                    ' Months worked count 30-day blocks, plus one more for a remainder of at least
                    ' 15 days; 200 days gives 6 full blocks with remainder 20, so 7 months.
                    mNroMeses = Fix(lDias / 30)
                    If (lDias - (mNroMeses * 30)) >= 15 Then
                        mNroMeses = mNroMeses + 1
                    End If
                    lMenor = mNroMeses
                    ' A full year caps the count at 12 and reads absences up to one month before
                    ' the period end.
                    If lMenor >= 12 Then
                        lMenor = 12
                        lAvos = lMenor
                        'BUSCA DAS FALTAS NAS COMPETENCIAS ANTERIORES AO PERIODO DE PAGAMENTO
                        lDtAqsProp = CStr(DateAdd("m", -1, FER.dtFimAqs))
                        mAcaIni = 1
                    Else
                        ' For an incomplete year, absences are read up to one month before
                        ' usufruct starts. With TratPAQ = 0 the entitlement is still scaled as a
                        ' full year.
                        lDtAqsProp = CStr(DateAdd("m", -1, FER.dtIniUsu))
                        lAvos = lMenor
                        If FER.TratPAQ = 0 Then
                            lAvos = 12
                        End If
                    End If
                    ' Suspension is checked over the first year from dtIniAqs, ending the day
                    ' before its anniversary.
                    lSusp = M_f77VerifSuspContr(PES.lCodPess, FER.dtIniAqs, CStr(DateAdd("d", -1, DateAdd("yyyy", 1, FER.dtIniAqs))))
                    pilha.Push(6)
                    GoTo L1713
                End If
' Reached from the stack with code 6, or directly when CalcFixo = 1; either way L1714 then runs
' and returns here with code 7.
L1705:
                pilha.Push(7)
                GoTo L1714
' Return point of code 7, where the next acquisition date is chosen from TratPAQ.
L1706:
                'PARA TRATAR DE PERÍODO AQUISITIVO PROPORCIONAL
                If FER.TratPAQ = 0 Then
                    'RETORNA O PROXIMO PERIODO AQUISITIVO
                    FER.dtNovoAqs = DateAdd("d", 1, FER.dtFimAqs)
                ElseIf FER.TratPAQ = 1 Then
                    'RETORNA O INICIO DO PERÍODO AQUISITIVO
                    FER.dtNovoAqs = FER.dtIniUsu
                Else
                    ' For TratPAQ values other than 0 and 1, the next period restarts at the
                    ' employee's current start, and the days taken are recorded as an advance.
                    FER.dtNovoAqs = PES.dtIniAqs
                    FER.Antecip = FER.DGozo + FER.Abono
                End If
        End Select

' Common exit: every path, including both error labels, ends here, and the parameter object is
' released.
L1712:
        oParam = Nothing
        Exit Function

' Reports the runtime error with its description, marks failure, and resumes at the common exit;
' Err.Raise in L1780 also lands here.
XERRO:
        lErro = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.Erro, "Apuração do Direito de Férias")
        M_f76GetDireitoFerias = False
        Resume L1712

' Failure exit used when a lookup fails; it shows no message of its own, and callers that need one
' call M_fMsgErro first, as for error 154.
OUTERROR:
        M_f76GetDireitoFerias = False
        GoTo L1712

        '
        '**********************************************************************************************************************
        '* ROTINA : LE TABELA DE DESCONTO DE DIAS TRABALHADOS P/ RED.PROG.                                                    *
        '**********************************************************************************************************************
        '
L1713:
        ' Shared block: it reads the parameter set, computes Direito for lAvos twelfths, subtracts
        ' the absence reduction, and writes DPerdidos, Faltas, DirEfet and DirMax. It expects
        ' lMenor, lAvos, lDtAqsProp, lSusp, lFerProp and mAcaIni to have been set by the caller.
        With oParam
            ' A missing parameter 18 leaves i at 0; its value later picks between the absence
            ' table and the percentage reduction.
            .NroParametro = 18
            .NroOcorPar = 1
            .TotalSet = False
            .MontaSet()
            If .Retorno <> 0 Then
                'SEM REGRA DE REDUÇÃO DE PROGRAMAÇÃO DE FÉRIAS
                i = 0
            Else
                i = CShort(.Valor)
            End If

            ' Jornada type 1 with i = 0 takes the weekly-hours table; any other combination takes
            ' the base value from parameter 3.
            If (PES.Horario.TpJornada = 1) And (i = 0) Then
                .NroParametro = 11
                .NroOcorPar = 1
                .TotalSet = False
                .MontaSet()
                If .Retorno <> 0 Then
                    ' Defaults to 7 when parameter 11 is missing; later, only absences above this
                    ' value trigger the percentage reduction.
                    Min = 7
                Else
                    Min = CShort(.Valor)
                End If

                .NroParametro = 12 ' % de Redução
                .NroOcorPar = 1
                .TotalSet = False
                .MontaSet()
                ' The reduction rate defaults to 0.5. Values above 1 are read as percentages, so
                ' 30 becomes 0.3, and 0 becomes 1.
                If .Retorno <> 0 Then
                    lMaxRubr = 0.5
                Else
                    lMaxRubr = CDbl(.Valor)
                    If lMaxRubr > 1 Then
                        lMaxRubr = lMaxRubr / 100
                    End If
                    If lMaxRubr = 0 Then
                        lMaxRubr = 1
                    End If
                End If

                .NroParametro = 10
                .NroOcorPar = 0
                .TotalSet = False
                .MontaSet()
                ' Default entitlement when no table row matches the employee's weekly hours.
                Direito = 18

                'Verifica se tem regra para jornada de horas semanais do Empregado
                'TABELA DE REDUCAO DE FERIAS POR DIAS TRABALHADOS
                While (.Retorno = 0) And (.NroParametro = 10)
                    ' Rows are scanned in read order, and the first row whose value is at least
                    ' the weekly hours gives its Limite as entitlement.
                    If PES.Horario.QHSem <= CDbl(.Valor) Then
                        Direito = .Limite
                        Exit While
                    End If
                    .LeProximo()
                End While
            Else
                'DETERMINA DIREITO PELA TABELA DE FALTAS
                .NroParametro = 3
                .NroOcorPar = 1
                .TotalSet = False
                .MontaSet()
                ' Without parameter 3, the base entitlement cannot be found, so the function fails
                ' after warning 154.
                If .Retorno <> 0 Then
                    lErro = M_fMsgErro(154, "", crEnumTipoErro.Aviso, "Crítica")
                    GoTo OUTERROR
                End If
                Direito = CDbl(.Valor)
            End If
            ' Scales the base by twelfths: base 30 with lAvos 7 gives 17.5. DPerdidos first holds
            ' this full value, CShort rounds 17.5 to 18, and later it has the final Direito
            ' subtracted.
            Direito = Direito / 12 * lAvos
            FER.DPerdidos = CShort(Direito)

            'INFORMAÇÕES USADAS PARA APOIO AO TRATAMENTO PERÍODO AQUISITIVO PROPORCIONAL
            .NroParametro = 5
            .NroOcorPar = 1
            .TotalSet = False
            .MontaSet()
            ' A missing or zero parameter 5 means absences are not counted, and Direito stays
            ' unreduced.
            If .Retorno <> 0 Then
                'SEM FALTAS
                FER.Faltas = 0
            ElseIf CDbl(.Valor) = 0 Then 'Crítica retornou valor zerado
                'SEM FALTAS
                FER.Faltas = 0
            Else                    'A Crítica retornou um valor
                'BUSCA A RUBRICA DE FALTAS
                .NroParametro = 4
                ' Parameter 4 gives the absence rubric, and without it the calculation fails.
                ' Parameters 13 and 8 give the rubric that is offset against absences and the
                ' leave code, each defaulting to 0.
                .NroOcorPar = 1
                .MontaSet()
                If .Retorno <> 0 Then
                    'Crítica não implementada (4,1)
                    nRC = 0
                    GoTo OUTERROR
                End If
                nRC = CShort(.Valor)
                .NroParametro = 13 'CÓDIGO DA RUBRICA DO 13o
                .NroOcorPar = 1
                .MontaSet()
                If .Retorno <> 0 Then
                    lRecebe = 0
                Else
                    lRecebe = CShort(.Valor)
                End If
                .NroParametro = 8
                .NroOcorPar = 1
                .MontaSet()
                If .Retorno <> 0 Then
                    lAfa = 0
                Else
                    lAfa = CShort(.Valor)
                End If

                ' A zero rubric skips all absence handling, leaving Faltas unset and Direito
                ' unreduced.
                If nRC <> 0 Then
                    If lAfa = 0 Then
                        ' Counts above 12 shift the absence end date forward by whole extra years:
                        ' lMenor 30 gives Fix(18/12) = 1 year.
                        If lMenor > 12 Then
                            Anteriores = Fix((lMenor - 12) / 12)
                            FFi = DateAdd("yyyy", Anteriores, lDtAqsProp)
                        Else
                            FFi = lDtAqsProp
                            ' Outside the vencidas and full-year cases, the absence window ends
                            ' one more month earlier.
                            If (mAcaIni <> 5) And (mAcaIni <> 1) And (pPeriodo <> 2) Then
                                FFi = DateAdd("m", -1, FFi)
                            End If
                        End If
                        ' Arguments are pushed in the order BuscaAcm reads them: end date,
                        ' optional suspension start prefixed with "@", an empty string, the
                        ' rubric, 0, and the month count.
                        M_SArg.Data = CStr(FFi)
                        M_s76Push(0)
                        ' With a suspension, the accumulation starts from the suspension-adjusted
                        ' start: one year after dtIniAqs for the proportional part of a
                        ' recalculation with vencidas, otherwise PES.dtIniAqs.
                        If lSusp = 1 Then
                            If lFerProp And (RSC.AvFerVenc > 0) Then
                                M_SArg.Str = "@" & CStr(DateAdd("yyyy", 1, FER.dtIniAqs))
                                M_s76Push(2)
                            Else
                                M_SArg.Str = "@" & PES.dtIniAqs
                                M_s76Push(2)
                            End If
                        Else
                            M_SArg.Str = ""
                            M_s76Push(2)
                        End If
                        M_SArg.Str = ""
                        M_s76Push(2)
                        M_SArg.Num = nRC
                        M_s76Push(1)
                        M_SArg.Num = 0
                        M_s76Push(1)
                        M_SArg.Num = lMenor
                        M_s76Push(1)
                        ' Accumulated absences for the absence rubric; the same arguments with the
                        ' lRecebe rubric follow.
                        FTo = BuscaAcm()
                        M_SArg.Data = CStr(FFi)
                        M_s76Push(0)
                        If lSusp = 1 Then
                            If lFerProp And (RSC.AvFerVenc > 0) Then
                                M_SArg.Str = "@" & CStr(DateAdd("yyyy", 1, FER.dtIniAqs))
                                M_s76Push(2)
                            Else
                                M_SArg.Str = "@" & PES.dtIniAqs
                                M_s76Push(2)
                            End If
                        Else
                            M_SArg.Str = ""
                            M_s76Push(2)
                        End If
                        M_SArg.Str = ""
                        M_s76Push(2)
                        M_SArg.Num = lRecebe
                        M_s76Push(1)
                        M_SArg.Num = 0
                        M_s76Push(1)
                        M_SArg.Num = lMenor
                        M_s76Push(1)
                        FRu = BuscaAcm()
                        ' Net absences are the absence rubric minus the offset rubric, clamped at
                        ' zero.
                        FTo = FTo - FRu
                        If FTo < 0 Then
                            FTo = 0
                        End If
                        If FPG.FolhaComplem = 0 Then
                            ' Builds a yyyymm number from lDtAqsProp, so a March date becomes the
                            ' year followed by 03, for comparison with the original competence.
                            mAcresceMeses = CInt(CStr(Year(CDate(lDtAqsProp))) & VB6Methods.Format6(Month(CDate(lDtAqsProp)), "0#", 0, 0))
                            ' In a recalculation for the competence being paid, the absence
                            ' rubric's current movement value is added, because the accumulation
                            ' does not include it yet.
                            If (pPeriodo = 5) And (FPG.CompetOriginal = mAcresceMeses) Then
                                FTo = FTo + BRB(Val(nRC)).Campo(Val(0))
                            End If
                        End If
                        ' Hours become days by dividing by a day's hours, where a day is the
                        ' monthly hours over 30: 44 hours with 220 monthly hours gives 44 / 7.333
                        ' = 6 days.
                        If FTo > 0 Then
                            lMaxFaltas = PES.Horario.QHMes
                            If lMaxFaltas > 0 Then
                                ' For this configuration, 220 monthly hours are treated as 240, so
                                ' 44 hours give 5.5 days.
                                If M_CSTGLB = "CST0016" AndAlso lMaxFaltas = 220 Then
                                    lMaxFaltas = 240
                                End If
                                'DIAS / HORAS
                                FTo = VB6Methods.Format6(FTo / (lMaxFaltas / 30), "##0.0000", 0, 0)
                            End If
                        End If
                    ElseIf lFerProp Then
                        If RSC.AvFerVenc = 0 Then
                            ' With no vencidas, the proportional window ends the day before lMenor
                            ' months after dtIniAqs; otherwise it ends lMenor months after
                            ' dtFimAqs.
                            lDtAqsProp = CStr(DateAdd("m", lMenor, FER.dtIniAqs))
                            lDtAqsProp = CStr(DateAdd("d", -1, lDtAqsProp))
                        Else
                            lDtAqsProp = CStr(DateAdd("m", lMenor, FER.dtFimAqs))
                        End If
                        ' Three variants differ only in the suspension start passed: none, the
                        ' employee's acquisition start, or one year later.
                        If lSusp = 0 Then 'FALTAS
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, nRC, 1, "", lDtAqsProp, FTo)
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, lRecebe, 1, "", lDtAqsProp, FRu)
                        ElseIf lFerProp And (RSC.AvFerVenc = 0) Then
                            'SUSPENSAO DENTRO DE UM NOVO ANIVERSARIO
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, nRC, 1, "@" & PES.dtIniAqs, lDtAqsProp, FTo)
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, lRecebe, 1, "@" & PES.dtIniAqs, lDtAqsProp, FRu)
                        Else
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, nRC, 1, "@" & CStr(DateAdd("yyyy", 1, PES.dtIniAqs)), lDtAqsProp, FTo)
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, lRecebe, 1, "@" & CStr(DateAdd("yyyy", 1, PES.dtIniAqs)), lDtAqsProp, FRu)
                        End If
                        FTo = FTo - FRu
                        If FTo < 0 Then
                            FTo = 0
                        End If
                        'FALTAS MOVIMENTADAS
                        If FPG.FolhaComplem = 0 Then
                            ' Movements for the current payroll are read from the start of the
                            ' proportional window to lDtAqsProp and added in days, unless the
                            ' payroll is complementary.
                            If RSC.AvFerVenc = 0 Then
                                mDtIniMov = FER.dtIniAqs
                            Else
                                mDtIniMov = CStr(DateAdd("d", 1, FER.dtFimAqs))
                            End If
                            lDescAcum = M_fBuscaRubAcumMov(PES.lCodPess, 0, nRC, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, mDtIniMov, lDtAqsProp)
                            FRu = M_fBuscaRubAcumMov(PES.lCodPess, 0, lRecebe, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, mDtIniMov, lDtAqsProp)
                            lDescAcum = lDescAcum - FRu
                            If lDescAcum < 0 Then
                                lDescAcum = 0
                            End If
                            If lDescAcum > 0 Then
                                lMaxFaltas = PES.Horario.QHMes
                                If lMaxFaltas > 0 Then
                                    'DIAS / HORAS
                                    lDescAcum = VB6Methods.Format6(lDescAcum / (lMaxFaltas / 30), "##0.0000", 0, 0)
                                End If
                                FTo = FTo + lDescAcum
                            End If
                        End If
                    Else
                        If lSusp = 0 Then
                            ' FTo and FRu are seeded with the monthly hours before each
                            ' accumulation call, and the window ends at dtFimAqs.
                            FTo = PES.Horario.QHMes
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, nRC, 1, "", CStr(FER.dtFimAqs), FTo)
                            FRu = PES.Horario.QHMes
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, lRecebe, 1, "", CStr(FER.dtFimAqs), FRu)
                        ElseIf lFerProp And (RSC.AvFerVenc = 0) Then
                            'EMPREGADO ADMITIDO DENTRO DO ANO AQUISITIVO
                            FTo = PES.Horario.QHMes
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, nRC, 1, "@" & PES.dtIniAqs, CStr(FER.dtFimAqs), FTo)
                            FRu = PES.Horario.QHMes
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, lRecebe, 1, "@" & PES.dtIniAqs, CStr(FER.dtFimAqs), FRu)
                        Else
                            FTo = PES.Horario.QHMes
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, nRC, 1, "@" & CStr(DateAdd("yyyy", 1, PES.dtIniAqs)), CStr(FER.dtFimAqs), FTo)
                            FRu = PES.Horario.QHMes
                            lErro = oFAD.CR_fBuscaRubAcum(PES.lCodPess, lMenor, 0, lRecebe, 1, "@" & CStr(DateAdd("yyyy", 1, PES.dtIniAqs)), CStr(FER.dtFimAqs), FRu)
                        End If
                        FTo = FTo - FRu
                        If FTo < 0 Then
                            FTo = 0
                        End If
                        'FALTAS MOVIMENTADAS
                        If FPG.FolhaComplem = 0 Then
                            ' Current payroll movements over the whole acquisition period are
                            ' converted from hours to days and added.
                            lDescAcum = M_fBuscaRubAcumMov(PES.lCodPess, 0, nRC, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, FER.dtIniAqs, FER.dtFimAqs)
                            FRu = M_fBuscaRubAcumMov(PES.lCodPess, 0, lRecebe, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, FER.dtIniAqs, FER.dtFimAqs)
                            lDescAcum = lDescAcum - FRu
                            If lDescAcum < 0 Then
                                lDescAcum = 0
                            End If
                            If lDescAcum > 0 Then
                                'A proporcionalidade é feita sobre dias e não sobre DIAS/HORAS.
                                lMaxFaltas = PES.Horario.QHMes
                                If lMaxFaltas > 0 Then
                                    'DIAS / HORAS
                                    lDescAcum = VB6Methods.Format6(lDescAcum / (lMaxFaltas / 30), "##0.0000", 0, 0)
                                End If
                                FTo = FTo + lDescAcum
                            End If
                        End If
                    End If

                    'TRUNCA EM DUAS DECIMAIS O CÁLCULO DAS FALTAS
                    With oDll
                        ' Absences are truncated, not rounded, to two decimals before being stored
                        ' and compared with the table limits.
                        FTo = .CR_fTrunca(FTo, 2)
                    End With
                    FER.Faltas = FTo

                    'BUSCA A REDUÇÃO DE DIAS DE ACORDO COM AS FALTAS
                    If PES.Horario.TpJornada = 0 Or i = 1 Then
                        ' Table 1 rows are scanned in order, and the first row whose Limite is at
                        ' least the absences gives the days to deduct; no match, or no absences,
                        ' deducts 0.
                        .NroParametro = 1
                        .NroOcorPar = 0
                        .MontaSet()
                        FFer = 0
                        If FTo > 0 Then
                            While (.Retorno = 0) And (.NroParametro = 1)
                                If FTo <= .Limite Then
                                    FFer = .Valor
                                    Exit While
                                End If
                                .LeProximo()
                            End While
                        End If

                        'Somente para o caso de Férias Proporcionais
                        If lMenor >= 12 Then
                            ' For fewer than 12 months, the deduction is scaled by twelfths: 6
                            ' days over 8 months gives 4.
                            FFer = VB6Methods.Format6(FFer, "##0.00", 0, 0)
                        Else
                            FFer = VB6Methods.Format6(FFer / 12 * lMenor, "##0.00", 0, 0)
                        End If
                        Direito = Direito - FFer
                    ElseIf FTo > Min Then
                        ' The weekly-hours path cuts the whole entitlement by the reduction rate
                        ' once absences exceed Min: 18 at rate 0.5 gives 9, never below 0.
                        Direito = VB6Methods.Format6(Direito - (Direito * lMaxRubr), "#,##0.00", 0, 0)
                        If Direito < 0 Then
                            Direito = 0
                        End If
                    End If
                End If
            End If
        End With
        ' DPerdidos ends as the scaled base minus the final entitlement; for example 30 - 24 = 6
        ' days lost. Any advance already taken is then removed from the effective entitlement.
        FER.DPerdidos = FER.DPerdidos - Direito
        FER.DirEfet = Direito - FER.Antecip
        FER.DirMax = FER.DirEfet
        GoTo L1780

        '
        '**********************************************************************************************************************
        '* CALCULA VALOR REAL DE DIAS GOZADOS                                                                                 *
        '**********************************************************************************************************************
L1714:
        ' Shared block: caps the days taken at DirMax, works out the balance, usufruct and licence
        ' dates, and splits both across up to three calendar months. Licence fields are cleared
        ' first so that earlier values never carry over.
        FER.Licenca = 0
        FER.dtIniLic = ""
        FER.dtFimLic = ""
        FER.LRMes = 0
        FER.LRMesS = 0
        FER.LRMesSS = 0

        'VERIFICA SE DIREITO É MAIOR QUE FERIAS GOZADAS
        If FER.DGozo + FER.Abono > FER.DirMax Then
            ' When the days taken exceed the entitlement, the excess becomes restricted licence
            ' only for programming with TratL = 1.
            lExcedeu = True
            If (TratL = 1) And (pPeriodo = 4) Then
                FER.Licenca = VB6Methods.Abs6(VB6Methods.Format6(FER.DGozo + FER.Abono - FER.DirMax, "#,##0.00", 0, 0))
            End If
            If FER.TemAb = 1 Then 'Com Abono Pecuniario
                'Determina o valor das ferias propriamente ditas.
                FER.Abono = FER.DirMax / 3
                ' With abono, a third of the entitlement becomes abono: DirMax 30 gives Abono 10
                ' and DGozo 20.
                FER.DGozo = FER.DirMax - FER.Abono
            Else
                FER.DGozo = FER.DirMax
            End If
        End If

        ' The proporcionais path always reports a zero balance.
        If pPeriodo = 3 Then
            FER.Saldo = 0
        Else
            FER.Saldo = VB6Methods.Format6(FER.DirMax - (FER.DGozo + FER.Abono), "#,##0.00", 0, 0)
        End If

        '
        '**********************************************************************************************************************
        '* CALCULA LICENCA COM RESTRICOES P/ FALTAS E DETERMINA DATA DE RETORNO DO EMPREGADO (1,2,3 meses)                     *
        '**********************************************************************************************************************
        MesBase = Month(FER.dtIniUsu)

        ' With no enjoyable days, the monthly split is zero, and any licence occupies the given
        ' usufruct dates.
        If FER.DGozo = 0 Then ' SEM DIREITO A FÉRIAS GOZADAS
            FER.FMes = 0
            FER.FMesS = 0
            FER.FMesSS = 0
            If FER.Licenca > 0 Then
                FER.dtIniLic = FER.dtIniUsu
                FER.dtFimLic = FER.dtFimUsu
                FER.dtRet = DateAdd("d", 1, FER.dtFimLic)
            End If
            GoTo L1780
        Else
            ' The usufruct end counts whole days inclusively: 20 days starting on the 10th end on
            ' the 29th.
            FER.dtFimUsu = DateAdd("d", Fix(FER.DGozo) - 1, FER.dtIniUsu)

            If FER.Licenca > 0 Then 'COM LICENCA RESTRITAS
                ' Licence days are rounded half up, so 4.5 becomes 5; the licence starts the day
                ' after usufruct ends, and the return date is the day after the licence.
                FER.Licenca = Fix(FER.Licenca + 0.5)
                FER.dtIniLic = DateAdd("d", 1, FER.dtFimUsu)
                FER.dtFimLic = DateAdd("d", Fix(FER.Licenca) - 1, FER.dtIniLic)
                FER.dtRet = DateAdd("d", 1, FER.dtFimLic)
            ElseIf lExcedeu Or (pPeriodo = 4) And (FER.TemAb = 1) Then
                ' And binds tighter than Or here, so this runs when the entitlement was exceeded,
                ' or for programming with abono.
                FER.dtRet = DateAdd("d", 1, FER.dtFimUsu) 'RETORNA SE IRA TRABALHAR
            End If
        End If

        '
        '******************************************** RELAÇÃO DE GOZO **********************************************************************
        '*
        '*       00/00/000 -- -- --'LLLLLLLLLL| 00/00/000 -- -- --
        '*       00/00/000 -- -- --|LLLLLLLLLL| 00/00/000 -- -- --
        '*       00/00/000 -- -- --|LLLLLLLLLL 00/00/000 -- -- --
        '*
        '*************************************************************************************************************************************

        'COMPARA OS MESES
        Dim mFimUsu As Short = Month(FER.dtFimUsu)
        ' lErro is reused to hold the number of months between usufruct start and end.
        mDiaIniUsu = Day(FER.dtIniUsu)
        lErro = mFimUsu - MesBase

        ' Adding 12 handles a December-to-January span: 1 - 12 = -11 becomes 1.
        If lErro < 0 Then
            lErro = lErro + 12
        End If

        ' A difference above 2 matches no case, and the monthly fields keep their previous values.
        Select Case lErro
            ' COM FERIAS GOZADAS - RELACAO DE GOZO
            Case 0
                FER.FMes = FER.DGozo
                FER.FMesS = 0
                FER.FMesSS = 0
            ' First month gets the days from the start date to its last day: a start on the 20th
            ' of a 30-day month gives 11, and the remainder goes to the next month.
            Case 1
                FER.FMes = oDll.CR_fUltimoDiaMes(MesBase, Year(FER.dtIniUsu)) - mDiaIniUsu + 1
                FER.FMesS = FER.DGozo - FER.FMes
                FER.FMesSS = 0
            ' Across three months, the middle month is counted whole, and the third gets what is
            ' left.
            Case 2
                FER.FMes = oDll.CR_fUltimoDiaMes(MesBase, Year(FER.dtIniUsu)) - mDiaIniUsu + 1
                FER.FMesS = oDll.CR_fUltimoDiaMes(MesBase + 1, Year(FER.dtIniUsu))
                FER.FMesSS = FER.DGozo - (FER.FMes + FER.FMesS)
        End Select

        'CALCULA A RELAÇÃO DE LICENÇA RESTRITAS
        If FER.Licenca > 0 Then
            ' The licence uses the same month split, measured from its own start and end dates.
            MesBase = Month(FER.dtIniLic)
            Dim mFimLic As Short = Month(FER.dtFimLic)
            mDiaIniUsu = Day(FER.dtIniLic)
            lErro = mFimLic - MesBase
            If lErro < 0 Then
                lErro = lErro + 12
            End If
            Select Case lErro
                Case 0
                    FER.LRMes = FER.Licenca
                    FER.LRMesS = 0
                    FER.LRMesSS = 0
                Case 1
                    FER.LRMes = oDll.CR_fUltimoDiaMes(MesBase, Year(FER.dtIniLic)) - mDiaIniUsu + 1
                    FER.LRMesS = FER.Licenca - FER.LRMes
                    FER.LRMesSS = 0
                Case 2
                    FER.LRMes = oDll.CR_fUltimoDiaMes(MesBase, Year(FER.dtIniLic)) - mDiaIniUsu + 1
                    FER.LRMesS = oDll.CR_fUltimoDiaMes(MesBase + 1, Year(FER.dtIniLic))
                    FER.LRMesSS = FER.Licenca - (FER.LRMes + FER.LRMesS)
            End Select
        End If

        GoTo L1780

        '
        '**********************************************************************************************************************
        '* LEITURA DO CONTROLE DE PERIODO DE GOZO DISPONIVEL PARA FERIAS                                                      *
        '* BUSCA AS FÉRIAS PROGRAMADAS E AS GOZADAS NO ANO TRABALHADO                                                         *
        '**********************************************************************************************************************
L15:
        ' Vencidas entry: a fixed calculation uses the programmed entitlement and goes straight to
        ' the gozo checks.
        If FER.CalcFixo = 1 Then
            FER.DirMax = FER.DirProg
            GoTo L17
        End If
        ' The acquisition history must load, or the calculation fails.
        If M_fBuscaHistAqs(PES.lCodPess) <> 1 Then
            GoTo OUTERROR
        End If

        'FÉRIAS PROGRAMADAS
        If M_fBuscaProgFer(1) <> 0 Then
            ' With a programming found, the days already taken are its gozo plus abono; otherwise
            ' a positive programmed entitlement is used as is.
            lFerGozadas = HPF.DGozo + HPF.Abono
        ElseIf FER.DirProg > 0 Then
            FER.DirMax = FER.DirProg
            GoTo L17
        Else
            GoTo OUTERROR
        End If

        'BUSCA EFETIVA GOZADA NO ANO TRABALHADO
        lDtAqsProp = CStr(DateAdd("m", -1, FER.dtFimAqs))
        ' Code 8 returns to L1721 after the entitlement is computed.
        pilha.Push(8)
        GoTo L1713
L1721:
        ' The remaining entitlement is the effective entitlement minus the days already taken; a
        ' negative result fails the calculation.
        FER.DirMax = FER.DirEfet - lFerGozadas
        If FER.DirMax < 0 Then
            GoTo OUTERROR
        End If
L17:
        ' For a calculated entitlement, the requested gozo is capped at what remains.
        If FER.CalcFixo = 0 Then
            'VERIFICA SE O DIREITO É MENOR QUE AS FALTAS + FERIAS
            If FER.DGozo + FER.Abono > FER.DirMax Then
                FER.DGozo = FER.DirMax
            End If
        End If

        'PARA TRATAR DE PERÍODO AQUISITIVO PROPORCIONAL
        If FER.TratPAQ = 1 Then 'Desconsidera adiantamento
            'RETORNA O INICIO DO PERÍODO AQUISITIVO
            FER.dtNovoAqs = FER.dtIniUsu
        Else
            'RETORNA O PROXIMO PERIODO AQUISITIVO
            FER.dtNovoAqs = DateAdd("d", 1, FER.dtFimAqs)
        End If
        ' Code 9 returns through Continue While, which pops code 1 and exits.
        pilha.Push(9)
        GoTo L1714

L18:
        ' Proporcionais entry: it mirrors L15, but also accepts a previous-period balance as an
        ' advance already taken.
        If FER.CalcFixo = 1 Then
            FER.DirMax = FER.DirProg
            GoTo L20
        End If
        If M_fBuscaHistAqs(PES.lCodPess) <> 1 Then
            GoTo OUTERROR
        End If

        'FÉRIAS PROGRAMADAS
        If M_fBuscaProgFer(2) <> 0 Then
            ' HPA's entitlement minus its balance gives the days already used.
            lFerGozadas = HPF.DGozo + HPF.Abono
        ElseIf HPA.Saldo > 0 Then
            'HPA informa que foi pago adiantamento de férias no aquisitivo anterior
            lFerGozadas = HPA.DirMax - HPA.Saldo
        ElseIf FER.DirProg > 0 Then
            FER.DirMax = FER.DirProg
            GoTo L20
        Else
            GoTo OUTERROR
        End If

        ' Code 10 returns to L1722, where the days already used are subtracted.
        lDtAqsProp = CStr(DateAdd("m", -1, FER.dtFimAqs))
        pilha.Push(10)
        GoTo L1713
L1722:
        FER.DirMax = FER.DirEfet - lFerGozadas
        If FER.DirMax < 0 Then
            GoTo OUTERROR
        End If
L20:
        ' Unlike the vencidas path, any mismatch sets gozo to the full remaining entitlement, not
        ' only an excess.
        If FER.CalcFixo = 0 Then
            'VERIFICA SE O DIREITO É DIFERENTE DE FERIAS + FALTAS
            If FER.DGozo + FER.Abono <> FER.DirMax Then
                FER.DGozo = FER.DirMax   'LIBERA DIREITO INTEGRAL
            End If
        End If

        'PARA TRATAR DE PERÍODO AQUISITIVO PROPORCIONAL
        If FER.TratPAQ = 1 Then 'Desconsidera adiantamento
            'RETORNA O INICIO DO PERÍODO AQUISITIVO
            FER.dtNovoAqs = FER.dtIniUsu
        Else
            'RETORNA O PROXIMO PERIODO AQUISITIVO
            FER.dtNovoAqs = DateAdd("d", 1, FER.dtFimAqs)
        End If
        ' Code 11 pops through to code 2 and exits.
        pilha.Push(11)
        GoTo L1714

        '**********************************************************************************************************************
        '* LEITURA DO ARQUIVO FERIAS SUSPENSAO                                                                                *
        '**********************************************************************************************************************
L10:
        ' Programming entry: parameter 6 decides whether the entitlement is computed and applied,
        ' and parameter 7 enables restricted licence for excess days; both default to 0.
        With oParam
            .NroParametro = 6
            .NroOcorPar = 1
            .TotalSet = False
            .MontaSet()
            If .Retorno <> 0 Then
                LicFer = 0
            Else
                LicFer = CShort(.Valor)
            End If

            .NroParametro = 7
            .NroOcorPar = 1
            .MontaSet()
            If .Retorno <> 0 Then
                TratL = 0
            Else
                TratL = CShort(.Valor)
            End If
        End With

        ' The period starts at the employee's acquisition start and is numbered 1.
        FER.DirEfet = 0   'INICIALIZA DIREITO EFETIVO
        FER.dtIniAqs = PES.dtIniAqs
        FER.Periodo = 1
        'mAdmissao é utilizado como variável temporária
        mAdmissao = PES.dtAdmissao
        ' The first monthly block runs from admission to the day before the same day in the next
        ' month.
        mFimPrest = DateAdd("d", -1, DateAdd("m", 1, mAdmissao))
        mNroMeses = 0

        ' Each block that ends by the usufruct start counts as one month. The block in progress
        ' counts when at least 15 days of it have passed: admission on the 10th and usufruct on
        ' the 30th two months later gives 3.
        While True
            If DateDiff("d", mFimPrest, FER.dtIniUsu) >= 0 Then
                mNroMeses = mNroMeses + 1
            Else
                If DateDiff("d", mAdmissao, FER.dtIniUsu) >= 15 Then
                    mNroMeses = mNroMeses + 1
                End If
                Exit While
            End If
            mAdmissao = DateAdd("d", 1, mFimPrest)
            mFimPrest = DateAdd("d", -1, DateAdd("m", 1, mAdmissao))
        End While

        lMenor = mNroMeses
        lAvos = lMenor

        ' Fewer than 12 months: with none, there is no entitlement and a zero-length period.
        ' Otherwise the period ends the day before usufruct, and the entitlement is computed
        ' through L1713.
        If lMenor < 12 Then
            If lMenor = 0 Then
                FER.DirMax = 0
                FER.dtFimAqs = FER.dtIniAqs
            Else
                FER.dtFimAqs = DateAdd("d", -1, FER.dtIniUsu)
                lDtAqsProp = CStr(DateAdd("m", -1, FER.dtFimAqs))
                pilha.Push(12)
                GoTo L1713
L1723:
            End If
            ' Code 13 returns to L1724 after the gozo split.
            pilha.Push(13)
            GoTo L1714
L1724:
            ' A positive entitlement starts the next period at usufruct; otherwise the period
            ' start is kept.
            If FER.DirMax > 0 Then
                FER.dtNovoAqs = FER.dtIniUsu
            Else
                FER.dtNovoAqs = FER.dtIniAqs
            End If
            GoTo L1780
        End If

        ' A full year: the period end is one year after the acquisition start, unless a suspension
        ' moves it.
        lMenor = 12
        lAvos = lMenor

        'DATA FIM DO AQUISITIVO (TRATAMENTO DE PERÍODO AQUISITIVO PROPORCIONAL)
        'CASO EXISTA UM AFASTAMENTO VIGÊNCIA DE SUSPENSÃO DE CONTRATO DE TRABALHO E O FIM DA VIGÊNCIA SEJA MENOR QUE O FIM DO PERÍODO AQUISITIVO
        FER.dtFimAqs = DateAdd("yyyy", 1, PES.dtIniAqs)
        lSusp = M_f77VerifSuspContr(PES.lCodPess, PES.dtIniAqs, CStr(FER.dtFimAqs))
        If lSusp = 1 Then
            mDefinirFimPerAqs = M_f77DeterFimPerAqs(PES.lCodPess, PES.dtIniAqs, CStr(FER.dtFimAqs))
            FER.dtFimAqs = mDefinirFimPerAqs
        End If

        FER.dtNovoAqs = PES.dtIniAqs

        'BUSCAR FALTAS NO PERÍODO AQUISITIVO
        lDtAqsProp = CStr(DateAdd("m", -1, FER.dtFimAqs))
        ' lDtAqsProp is taken from the anniversary date before one day is removed to make the end
        ' inclusive.
        FER.dtFimAqs = DateAdd("d", -1, FER.dtFimAqs)
        ' Usufruct in a month before the period end is treated as an advance, and no entitlement
        ' is computed.
        If DateDiff("m", FER.dtFimAqs, FER.dtIniUsu) < 0 Then
            FER.Antecip = FER.DGozo + FER.Abono
            pilha.Push(14)
            GoTo L1714
        End If
        ' With parameter 6 set, the entitlement is computed, then split into gozo and abono,
        ' before the gozo block runs.
        If LicFer <> 0 Then
            FER.dtNovoAqs = DateAdd("d", 1, FER.dtFimAqs)
            pilha.Push(15)
            GoTo L1713
L1725:
            If FER.TemAb = 1 Then
                FER.Abono = FER.DirMax / 3
                FER.DGozo = FER.DirMax - FER.Abono
            Else
                FER.DGozo = FER.DirMax
            End If
            pilha.Push(16)
            GoTo L1714
        Else
            ' Otherwise the current DirMax is recorded as an advance.
            FER.Antecip = FER.DirMax
            pilha.Push(17)
            GoTo L1714
        End If

L1780:
        While True
            ' An empty stack here raises an error, which the XERRO handler reports as a failure.
            If pilha.Count = 0 Then
                Err.Raise(3)
            End If
            ' Return codes 1 to 3 end the entry paths. Codes 9, 11, 14, 16 and 17 mark the end of
            ' a nested block and pop again to reach their entry code. Every other code jumps to
            ' its return label.
            Select Case pilha.Pop()
                Case 1
                    GoTo L1712
                Case 2
                    GoTo L1712
                Case 3
                    GoTo L1712
                Case 4
                    GoTo L1702
                Case 5
                    GoTo L1704
                Case 6
                    GoTo L1705
                Case 7
                    GoTo L1706
                Case 8
                    GoTo L1721
                Case 9
                    Continue While
                Case 10
                    GoTo L1722
                Case 11
                    Continue While
                Case 12
                    GoTo L1723
                Case 13
                    GoTo L1724
                Case 14
                    Continue While
                Case 15
                    GoTo L1725
                Case 16
                    Continue While
                Case 17
                    Continue While
            End Select
            Exit While
        End While
    End Function

End Module
