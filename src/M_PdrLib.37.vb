' Works out, for a terminated employee, whether the reference date falls inside an eligibility
' window that opens on a configured structuring date, and if so how many days and months remain
' until the window closes. EstEleicoesDiretoria takes a calculation type and four result slot
' indexes from the shared argument stack and reads company parameters 71 to 75. It derives the
' reference date from the termination and notice data in RSC and writes its results into BVR
' slots. Months are counted twice: once in periods that start on the day of PES.dtIniAqs and once
' in calendar months. Validation and runtime failures set M_fMaqRTErro.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Text
Imports CRLib80
Imports CRLibFAD80
Imports VBLibrary
Imports VB = Microsoft.VisualBasic
Imports ZENLERIO.M_MsgPdrDll

Partial Module M_PdrLib

    Public Sub EstEleicoesDiretoria()

        Dim rsDados As Recordset

        On Error GoTo LbErro

        Dim iRetorno As Short = M_fMsgErro(0, "", crEnumTipoErro.crErroFatal, "")
        Dim sMsg As New StringBuilder
        Dim iCont1 As Short
        Dim vData1, vData2, vData3 As Object
        Dim vData4 As Object
        Dim iNrDias As Short
        Dim iNrMeses1, iNrMeses2 As Short
        Dim iNrDias2 As Short
        Dim sResultado As String = ""
        Dim iDiasCarencia1 As Integer
        Dim iMesesServElig1 As Integer
        Dim iDiasCarencia2 As Integer
        Dim iMesesServElig2 As Integer
        Dim sDtEstruturacao As String = ""
        Dim vDtRef As Object = Nothing
        Dim vDtFimCarencia As Object = Nothing

        ' Arguments come off the stack in reverse order, so the calculation type, popped last, is
        ' the first one the caller pushed; the other four are BVR indexes that receive the
        ' results.
        M_s76Pop(1)
        Dim iTpDado8 As Short = M_SArg.Num

        M_s76Pop(1)
        Dim iTpDado7 As Short = M_SArg.Num

        M_s76Pop(1)
        Dim iTpDado6 As Short = M_SArg.Num

        M_s76Pop(1)
        Dim iTpDado5 As Short = M_SArg.Num

        M_s76Pop(1)
        Dim iTipoCalculo As Short = M_SArg.Num


        ' Outputs are cleared first, so every early exit to LbFim leaves an empty date and zero
        ' counts.
        BVR(iTpDado8).Str = ""

        BVR(iTpDado7).Num = 0
        BVR(iTpDado6).Num = 0
        BVR(iTpDado5).Num = 0

        'buscar parametros

        'PG 71 - Elegibilidade a estab.: Se estáveis (anteriores a 07/10/88) ou não estáveis
        iRetorno = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 71, sResultado)
        ' Parameter 71 must be a date; any empty or invalid parameter here or below reports error
        ' 24 and exits through q_SaiDoCalculo without computing anything.
        If Len(Trim(sResultado)) = 0 Or Not (IsDate(Trim(sResultado))) Then
            iRetorno = M_fMsgErro(24, "", crEnumTipoErro.crErro, "Com.:EstAposentadoria (PG 71)")
            GoTo q_SaiDoCalculo
        End If
        sDtEstruturacao = VB6Methods.Format6(Trim(sResultado), "dd/mm/yyyy", 0, 0)

        'PG 72 - Qtd dias de Carência p/ aposentadoria
        iRetorno = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 72, sResultado)
        If Len(Trim(sResultado)) = 0 Or Not (IsNumeric(Trim(sResultado))) Then
            iRetorno = M_fMsgErro(24, "", crEnumTipoErro.crErro, "Com.:EstAposentadoria (PG 72)")
            GoTo q_SaiDoCalculo
        End If
        ' Parameters 72/73 apply to calculation type 1 and 74/75 to type 2.
        iDiasCarencia1 = Val(Trim(sResultado))

        'PG 73 - Serv. Elig. Estáveis
        iRetorno = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 73, sResultado)
        If Len(Trim(sResultado)) = 0 Or Not (IsNumeric(Trim(sResultado))) Then
            iRetorno = M_fMsgErro(24, "", crEnumTipoErro.crErro, "Com.:EstAposentadoria (PG 73)")
            GoTo q_SaiDoCalculo
        End If
        iMesesServElig1 = Val(Trim(sResultado))


        'PG 74 - Qtd dias de Carência p/ aposentadoria
        iRetorno = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 74, sResultado)
        If Len(Trim(sResultado)) = 0 Or Not (IsNumeric(Trim(sResultado))) Then
            iRetorno = M_fMsgErro(24, "", crEnumTipoErro.crErro, "Com.:EstAposentadoria (PG 74)")
            GoTo q_SaiDoCalculo
        End If
        iDiasCarencia2 = Val(Trim(sResultado))


        'PG 75 - Serv. Elig. NÃO Estáveis
        iRetorno = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 75, sResultado)
        If Len(Trim(sResultado)) = 0 Or Not (IsNumeric(Trim(sResultado))) Then
            iRetorno = M_fMsgErro(24, "", crEnumTipoErro.crErro, "Com.:EstAposentadoria (PG 75)")
            GoTo q_SaiDoCalculo
        End If
        iMesesServElig2 = Val(Trim(sResultado))


        'Pegar data de resc. ou final do aviso prévio
        If RSC.DiasAviso = 0 Then
            ' The reference date is the termination date when there is no notice, the last day of
            ' an indemnified notice (start plus DiasAviso minus 1, so 30 days from 01/03 gives
            ' 30/03), or otherwise the recorded end of notice.
            vDtRef = RSC.dtResc
        Else
            If RSC.AvInden = 1 Then
                vDtRef = DateAdd("d", (RSC.DiasAviso - 1), RSC.dtIniAvi)
            Else
                vDtRef = RSC.dtFimAvi
            End If
        End If

        Select Case iTipoCalculo

            Case 1 'estaveis

                ' Type 1 ends the window iDiasCarencia1 days after the structuring date and leaves
                ' the outputs cleared in three cases: the employee has served fewer than
                ' iMesesServElig1 months by the reference date, the reference date is after the
                ' window's end, or the structuring date falls later than the reference date plus
                ' that many months.
                vDtFimCarencia = DateAdd("d", iDiasCarencia1, sDtEstruturacao)
                ' Caso não tenha meses de serviço elegível não realiza o calculo
                If DateDiff("d", DateAdd("m", iMesesServElig1, PES.dtAdmissao), vDtRef) < 0 OrElse DateDiff("d", vDtRef, vDtFimCarencia) < 0 Then
                    GoTo LbFim
                End If

                If DateDiff("d", DateAdd("m", iMesesServElig1, vDtRef), sDtEstruturacao) > 0 Then   'Electio Iniciada
                    GoTo LbFim
                End If


            Case 2 'Não estáveis

                ' Type 2 applies the same three exclusions using parameters 74 and 75.
                vDtFimCarencia = DateAdd("d", iDiasCarencia2, sDtEstruturacao)
                ' Caso não tenha meses de serviço elegível não realiza o calculo
                If DateDiff("d", DateAdd("m", iMesesServElig2, PES.dtAdmissao), vDtRef) < 0 OrElse DateDiff("d", vDtRef, vDtFimCarencia) < 0 OrElse DateDiff("d", DateAdd("m", iMesesServElig2, vDtRef), sDtEstruturacao) > 0 Then
                    GoTo LbFim
                End If

            ' Any other calculation type produces no result.
            Case Else
                GoTo LbFim
        End Select


        ' The earlier checks already keep this difference at zero or above; the clamp is a further
        ' guard.
        iNrDias = DateDiff("d", vDtRef, vDtFimCarencia)

        If iNrDias < 0 Then iNrDias = 0
        vData1 = vDtFimCarencia
        vData2 = vDtRef
        iNrMeses1 = 0

        ' Finds the start of the dtIniAqs-anchored period that contains the reference date: the
        ' anchor day in the same month, or in the previous month when the anchor day is later in
        ' the month, limited to that month's last day.
        If CInt(Day(PES.dtIniAqs)) <= CInt(Day(vDtRef)) Then
            ' Dates are rebuilt as day/month/year strings, so CDate here depends on the current
            ' culture reading the day first.
            vData3 = CDate(CStr(Day(PES.dtIniAqs)) & "/" & VB6Methods.Format6(Month(vDtRef), "0#", 0, 0) & "/" & Year(vDtRef)).ToString("dd/MM/yyyy")
        Else
            vData3 = CDate(CStr(Math.Min(CInt(Day(PES.dtIniAqs)), CInt(oDll.CR_fUltimoDiaMes(Month(DateAdd("m", -1, vDtRef)), Year(DateAdd("m", -1, vDtRef)))))) & "/" & VB6Methods.Format6(Month(DateAdd("m", -1, vDtRef)), "0#", 0, 0) & "/" & Year(DateAdd("m", -1, vDtRef))).ToString("dd/MM/yyyy")
        End If

        iCont1 = 0
        ' Walks anchored periods up to and including the window's end. Example: anchor day 10,
        ' reference 20/03: the first period starts 10/03, only 11 days have passed, and 20 days
        ' remain through 09/04, so that period counts as one month.
        Do While DateDiff("d", vData2, vData1) >= 0
            iCont1 = iCont1 + 1
            vData4 = DateAdd("d", -1, DateAdd("m", 1, vData3))
            If DateDiff("d", vData4, vData1) < 0 Then
                vData4 = vData1
            End If
            ' In the first period a month is counted only when fewer than 15 days have passed and
            ' at least 15 remain after the reference date.
            If iCont1 = 1 Then
                iNrDias2 = DateDiff("d", vData3, vData2) + 1
                If iNrDias2 < 15 Then
                    iNrDias2 = DateDiff("d", vData2, vData4)
                    If iNrDias2 >= 15 Then
                        iNrMeses1 = iNrMeses1 + 1
                    End If
                End If
            Else
                ' Later periods count when they cover at least 15 days, the last one being cut off
                ' at the window's end.
                iNrDias2 = DateDiff("d", vData2, vData4) + 1
                If iNrDias2 >= 15 Then
                    iNrMeses1 = iNrMeses1 + 1
                End If
            End If
            vData3 = DateAdd("m", 1, vData3)
            ' The next period starts on the anchor day, limited to the month's length (day 31
            ' becomes 28 or 29 in February).
            vData2 = CDate(CStr(Math.Min(CInt(Day(PES.dtIniAqs)), CInt(oDll.CR_fUltimoDiaMes(Month(vData3), Year(vData3))))) & "/" & VB6Methods.Format6(Month(vData3), "0#", 0, 0) & "/" & Year(vData3)).ToString("dd/MM/yyyy")
            vData3 = vData2
        Loop

        vData1 = vDtFimCarencia
        vData2 = vDtRef
        iNrMeses2 = 0
        iCont1 = 0

        ' Repeats the count over calendar months, stopping before the window's end date itself.
        ' Example: reference 20/03, end 10/05: March has 20 days elapsed and is not counted, April
        ' counts (30 days), and May ends at 10/05 with only 10 days, giving 1.
        Do While DateDiff("d", vData2, vData1) > 0

            iCont1 = iCont1 + 1
            ' The month's first day and its last day, the latter cut off at the window's end.
            vData3 = CDate("01" & "/" & VB6Methods.Format6(Month(vData2), "0#", 0, 0) & "/" & Year(vData2)).ToString("dd/MM/yyyy")
            iNrDias2 = oDll.CR_fUltimoDiaMes(Month(vData2), Year(vData2))
            vData4 = CDate(iNrDias2 & "/" & VB6Methods.Format6(Month(vData2), "0#", 0, 0) & "/" & Year(vData2)).ToString("dd/MM/yyyy")

            If DateDiff("d", vData4, vData1) < 0 Then
                vData4 = vData1
            End If

            If iCont1 = 1 Then

                iNrDias2 = DateDiff("d", vData3, vData2) + 1
                If iNrDias2 < 15 Then
                    iNrDias2 = DateDiff("d", vData2, vData4)
                    If iNrDias2 >= 15 Then
                        iNrMeses2 = iNrMeses2 + 1
                    End If
                End If
            Else
                iNrDias2 = DateDiff("d", vData2, vData4) + 1
                If iNrDias2 >= 15 Then
                    iNrMeses2 = iNrMeses2 + 1
                End If
            End If

            ' Moves to the first day of the following month.
            vData3 = DateAdd("m", 1, vData2)
            vData2 = CDate("01" & "/" & VB6Methods.Format6(Month(vData3), "0#", 0, 0) & "/" & Year(vData3)).ToString("dd/MM/yyyy")
        Loop

        ' Results are written only when the employee is eligible: structuring date, calendar
        ' months, anchored months and remaining days.
        BVR(iTpDado8).Str = sDtEstruturacao
        BVR(iTpDado7).Num = iNrMeses2
        BVR(iTpDado6).Num = iNrMeses1
        BVR(iTpDado5).Num = iNrDias

LbFim:
        'Destroi os objetos
        If Not rsDados Is Nothing Then
            rsDados.Close()
        End If
        rsDados = Nothing

        Exit Sub
        'Tratamento de erro
LbErro:
        ' Unexpected runtime errors are reported as fatal, and the routine then exits normally
        ' through LbFim.
        M_fMaqRTErro = True
        iRetorno = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErroFatal, "Comando: EstEleicoesDiretoria " & iTipoCalculo)
        Resume LbFim

q_SaiDoCalculo:
        ' Parameter validation failures have already shown their message here, so only the error
        ' flag is set.
        M_fMaqRTErro = True
        GoTo LbFim
    End Sub

End Module
