' Computes date-based figures for a termination from the date stored in the Cmp field chosen by
' global parameter 57. It extends that date by a configured number of days and measures how that
' window overlaps the termination start. Four result slots are popped from the argument stack as
' BVR indices, cleared, and filled only when every date condition holds. Two month-by-month loops
' count months with at least 15 days in the window: first acquisition-period months anchored on
' PES.dtIniAqs, then calendar months. Failures set M_fMaqRTErro and leave through a shared cleanup
' label.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VBLibrary
Imports VB = Microsoft.VisualBasic


Partial Module M_PdrLib

	
Public Sub c0068()
	
	Dim RS As Recordset
	Dim TmpVar_3, TmpVar_4, TmpVar_5, TmpVar_6 As Short
	Dim StrSql As String
	Dim ultimo_dia_mes_anterior As Object
	Dim primeiro_dia_mes_atual As Object
	Dim num_dias_mes As Short
	Dim QtdDiasDb As Short
	Dim aqs_antecipa As Short
	Dim result As Object
	Dim dias_rescisao As Short
	Dim data_inicio_rescisao As Object
	Dim esnult_prox As Object
	Dim esnult_atual As Object
	Dim dt_inic_est_sol_l As Object
    Dim data_adquiridos As Object

Dim v_dias_retornoFer As Integer
Dim v_dias_meses_retornoFer As Integer

Dim i As Short


On Error GoTo Mtratar_erro
	
	Call M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroBasic, "")
    Dim Sql As New System.Text.StringBuilder()
    ' The four pops give, in order, the BVR indices for the date text, the calendar-month count,
    ' the acquisition-month count and the day count.
    Call M_s76Pop(1)
	TmpVar_3 = M_SArg.Num
    Call M_s76Pop(1)
	TmpVar_4 = M_SArg.Num
    Call M_s76Pop(1)
	TmpVar_5 = M_SArg.Num
    Call M_s76Pop(1)
	TmpVar_6 = M_SArg.Num

	' Outputs are reset first, so the error exits and unmet date conditions return empty text and
	' zero counts.
	BVR(TmpVar_3).Data = ""
	BVR(TmpVar_4).Num = 0
	BVR(TmpVar_5).Num = 0
	BVR(TmpVar_6).Num = 0

    Dim auxq As Short = oFAD.CR_fGetParamGEF(0, "", 0, 57, StrSql)

    ' Parameter 57 is read without a company code and must be numeric; it names the Cmp field
    ' number to search.
    If Len(Trim(StrSql)) = 0 Or Not (IsNumeric(Trim(StrSql))) Then
        Call M_fMsgErro(24, "", CRLib80.crEnumTipoErro.crErroLogico, "Comando: EstLicCasamentoa (Falta Parâmetro Global 57 ou Inválido)")
        GoTo Mtratar_erro_MsgErro
    End If

    Dim qcodcmp As Short
    qcodcmp = Val(Trim(StrSql))
    Dim dt_casamento_recente As String = ""

    ' Every entry is scanned and the last matching NroCmp wins; with no match the date stays
    ' empty.
    For i = 0 To UBound(Cmp)
        If Cmp(i).NroCmp = qcodcmp Then
            dt_casamento_recente = VB6Methods.Format6(Cmp(i).Valor, "dd/mm/yyyy", 0, 0)
        End If
    Next
    ' A value that is not a date, including the empty string, is returned as-is and no counts are
    ' produced.
    If IsDate(dt_casamento_recente) = False Then
        BVR(TmpVar_3).Data = dt_casamento_recente
    Else

        'obter dias de uso da licenca p/ Casamento
            auxq = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 80, StrSql)

        If Len(Trim(StrSql)) = 0 Or Not (IsNumeric(Trim(StrSql))) Then
            Call M_fMsgErro(24, "", CRLib80.crEnumTipoErro.crErroLogico, "Com.:EstRetornoFerias (PG 80)")
            GoTo Mtratar_erro_MsgErro
        End If
        ' Parameter 80 is read with the company code and gives the days added to the date to reach
        ' the window end; parameter 81 gives the months used in two of the checks below.
        v_dias_retornoFer = Val(Trim(StrSql))

        'obter as qdas de meses de retorno
        auxq = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 81, StrSql)

        If Len(Trim(StrSql)) = 0 Or Not (IsNumeric(Trim(StrSql))) Then
            Call M_fMsgErro(24, "", CRLib80.crEnumTipoErro.crErroLogico, "Com.:EstRetornoFerias (PG 81)")
            GoTo Mtratar_erro_MsgErro
        End If
        v_dias_meses_retornoFer = Val(Trim(StrSql))


        'Obtendo data inicio da suspensão
        If RSC.DiasAviso <> 0 Then
            ' With AvInden = 1 the start is the notice start plus DiasAviso - 1, e.g. notice from
            ' 01/03 with 30 days gives 30/03; otherwise the notice end; with no notice days, the
            ' termination date.
            If RSC.AvInden = 1 Then
                data_inicio_rescisao = DateAdd("d", RSC.DiasAviso - 1, RSC.dtIniAvi)
            Else
                data_inicio_rescisao = RSC.dtFimAvi
            End If
        Else
            data_inicio_rescisao = RSC.dtResc
        End If

    data_adquiridos = DateAdd("d", v_dias_retornoFer, dt_casamento_recente)

        ' All three must hold: admission plus the month count on or before the start, the start on
        ' or before the window end, and the date no later than the start plus the month count.
        If DateDiff("d", DateAdd("m", v_dias_meses_retornoFer, PES.dtAdmissao), data_inicio_rescisao) >= 0 Then
            If DateDiff("d", data_inicio_rescisao, data_adquiridos) >= 0 Then
                If DateDiff("d", _
            DateAdd("m", v_dias_meses_retornoFer, data_inicio_rescisao), dt_casamento_recente) <= 0 Then
                    dias_rescisao = DateDiff("d", data_inicio_rescisao, data_adquiridos)
                    If dias_rescisao < 0 Then
                        dias_rescisao = 0
                    End If
                    dt_inic_est_sol_l = data_adquiridos
                esnult_atual = data_inicio_rescisao
                    aqs_antecipa = 0

                    ' esnult_prox becomes the acquisition-month start containing the termination
                    ' start: in the same month once the anchor day is reached, otherwise one month
                    ' back, counted from dtIniAqs.
                    If Day(PES.dtIniAqs) <= Day(data_inicio_rescisao) Then
                        esnult_prox = CDate(CStr(Day(PES.dtIniAqs)) & "/" & VB6Methods.Format6(Month(data_inicio_rescisao), "0#", 0, 0) & "/" & CStr(Year(data_inicio_rescisao))).ToString("dd/MM/yyyy")
                    Else
                        esnult_prox = CDate(DateAdd("m", DateDiff("m", PES.dtIniAqs, data_inicio_rescisao) - 1, PES.dtIniAqs)).ToString("dd/MM/yyyy")
                    End If
                    ' Example: anchor day 10, start 20/03, window end 25/04: period 10/03 has 11
                    ' elapsed days, so the 20 remaining days to 09/04 count; period 10/04-25/04
                    ' has 16 days and counts; aqs_antecipa is 2.
                    i = 0
                    Do While True
                        If DateDiff("d", esnult_atual, dt_inic_est_sol_l) < 0 Then
                            Exit Do
                        End If
                        i = i + 1
                        result = DateAdd("d", -1, DateAdd("m", 1, esnult_prox))
                        If DateDiff("d", result, dt_inic_est_sol_l) < 0 Then
                            result = dt_inic_est_sol_l
                        End If
                        ' In the first period, days elapsed up to the start are measured
                        ' inclusively; only when fewer than 15 are the remaining days, counted
                        ' exclusively, checked, so a period mostly used before the start is not
                        ' counted.
                        If i = 1 Then
                            num_dias_mes = DateDiff("d", esnult_prox, esnult_atual) + 1
                            If num_dias_mes < 15 Then
                                num_dias_mes = DateDiff("d", esnult_atual, result) 'Trunca os dias
                                If num_dias_mes >= 15 Then
                                    aqs_antecipa = aqs_antecipa + 1
                                End If
                            End If
                        Else
                            num_dias_mes = DateDiff("d", esnult_atual, result) + 1 'Trunca os dias
                            If num_dias_mes >= 15 Then
                                aqs_antecipa = aqs_antecipa + 1
                            End If
                        End If
                        ' Recomputing from dtIniAqs rather than adding a month to the previous
                        ' value keeps an anchor day like 31 from drifting to 28 after February.
                        esnult_prox = DateAdd("m", DateDiff("m", PES.dtIniAqs, esnult_prox) + 1, PES.dtIniAqs)
                        esnult_atual = CDate(esnult_prox).ToString("dd/MM/yyyy")
                    Loop

                    'Verifica se existem dias de adquiridos
                    dt_inic_est_sol_l = data_adquiridos
                    esnult_atual = data_inicio_rescisao
                    QtdDiasDb = 0
                    i = 0
                    ' Same dates in calendar months: March has 20 days up to the start, not under
                    ' 15, so it is skipped; 01/04-25/04 gives 25 days, so QtdDiasDb is 1. The loop
                    ' stops once the month start reaches the window end.
                    Do While True
                        If DateDiff("d", esnult_atual, dt_inic_est_sol_l) <= 0 Then
                            Exit Do
                        End If
                        i = i + 1
                        primeiro_dia_mes_atual = CDate("01/" & VB6Methods.Format6(Month(esnult_atual), "0#", 0, 0) & "/" & CStr(Year(esnult_atual))).ToString("dd/MM/yyyy")
                        ' The result is used as the day number of the current month's last date,
                        ' which is then clamped to the window end.
                        num_dias_mes = oDll.CR_fUltimoDiaMes(Month(esnult_atual), Year(esnult_atual))
                        ultimo_dia_mes_anterior = CDate(CStr(num_dias_mes) & "/" & VB6Methods.Format6(Month(esnult_atual), "0#", 0, 0) & "/" & CStr(Year(esnult_atual))).ToString("dd/MM/yyyy")
                        If DateDiff("d", ultimo_dia_mes_anterior, dt_inic_est_sol_l) < 0 Then
                            ultimo_dia_mes_anterior = dt_inic_est_sol_l
                        End If
                        If i = 1 Then
                            num_dias_mes = DateDiff("d", primeiro_dia_mes_atual, esnult_atual) + 1
                            If num_dias_mes < 15 Then
                                num_dias_mes = DateDiff("d", esnult_atual, ultimo_dia_mes_anterior) 'Trunca os dias
                                If num_dias_mes >= 15 Then
                                    QtdDiasDb = QtdDiasDb + 1
                                End If
                            End If
                        Else
                            num_dias_mes = DateDiff("d", esnult_atual, ultimo_dia_mes_anterior) + 1
                            If num_dias_mes >= 15 Then
                                QtdDiasDb = QtdDiasDb + 1
                            End If
                        End If
                        ' Adding a month and taking day 1 moves to the next calendar month.
                        primeiro_dia_mes_atual = DateAdd("m", 1, esnult_atual)
                        esnult_atual = CDate("01/" & VB6Methods.Format6(Month(primeiro_dia_mes_atual), "0#", 0, 0) & "/" & CStr(Year(primeiro_dia_mes_atual))).ToString("dd/MM/yyyy")
                    Loop

                    BVR(TmpVar_3).Data = dt_casamento_recente
                    BVR(TmpVar_4).Num = QtdDiasDb
                    BVR(TmpVar_5).Num = aqs_antecipa
                    BVR(TmpVar_6).Num = dias_rescisao

                End If
            End If
        End If
    End If

' Shared exit for the success path and both error paths; closes the recordset if one is open.
Mmonta_sql:
	
	If Not RS Is Nothing Then
		
		RS.Close()
		
	End If
	
	RS = Nothing
	Exit Sub
	
Mtratar_erro: 
	
	' Runtime errors are reported with their number and text, then Resume continues at cleanup.
	M_fMaqRTErro = True
	Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.crErroBasic, "Comando: EstLicCasamento ")
	Resume Mmonta_sql

Mtratar_erro_MsgErro: 
	
	' Parameter errors were already reported, so only the failure flag is set.
	M_fMaqRTErro = True
	GoTo Mmonta_sql
End Sub
End Module
