' Estimates, for an employee's termination, the span from a base date to the expected retirement
' date, as a stack-driven command whose results go into BVR slots. C0065 pops its argument slots,
' takes two field numbers from global parameters and finds their values in Cmp, then reads age and
' service limits from company parameters. It builds the base date from the termination record RSC
' and tests eligibility using PES dates. It then counts days, acquisition months and calendar
' months up to the expected date. Every exit passes through C0065_Exit, and failures set
' M_fMaqRTErro.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Text
Imports VBLibrary.VB6Methods


Partial Module M_PdrLib

    'Parâmetros de Sistema (GBL)

    ' Tipo Maq


    Public Sub C0065()
        Dim rs As Recordset = Nothing
        On Error GoTo C0065_Err
        Dim a As Short
        a = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.CRErroInterno, "")
        Dim sSQL As New StringBuilder()
        Dim iBVR8 As Short
        Dim iBVR7 As Short
        Dim iBVR6 As Short
        Dim iBVR5 As Short
        Dim iBVR4 As Short
        Dim iCmp As Short
        Dim dtData1 As Object = Nothing
        Dim dtMesAq1 As Object = Nothing
        Dim dtMesAq2 As Object = Nothing
        Dim vInd As Object = Nothing
        Dim nDifMes As Short
        Dim dInicio As Object = Nothing
        Dim nDias As Short
        Dim sComAq As String = ""
        Dim nCodCmp1 As Short
        Dim nCodCmp2 As Short
        Dim dtData2 As Object = Nothing
        Dim vIndeniz As String = ""
        Dim i As Short
        Dim k As Short
        Dim J As Short
        '--------------------- Ler Argumento ----------------
        M_s76Pop(1) ' 8
        ' Arguments come off the stack in this order: five BVR indices that receive the results,
        ' then the retirement type k. With k = 1 the men's parameters are used, and with k = 2 the
        ' women's.
        iBVR8 = CShort(M_SArg.Num)
        M_s76Pop(1) ' 7
        iBVR7 = CShort(M_SArg.Num)
        M_s76Pop(1) ' 6
        iBVR6 = CShort(M_SArg.Num)
        M_s76Pop(1) ' 5
        iBVR5 = CShort(M_SArg.Num)
        M_s76Pop(1) ' 4
        iBVR4 = CShort(M_SArg.Num)
        M_s76Pop(1) ' tipo da aposentadoria
        k = CShort(M_SArg.Num)
        '================================ INICIALIZAR VARIAVEIS ==============================
        BVR(iBVR8).Str = ""
        ' The outputs are cleared first, so any early exit leaves them empty or zero except the
        ' single value set just before that exit.
        BVR(iBVR7).Data = ""
        BVR(iBVR6).Num = 0
        BVR(iBVR5).Num = 0
        BVR(iBVR4).Num = 0
        '================================ FIM INICIALIZAR VARIAVEIS ============================
        '--------------------------------- Obter Descrição dos Códigos dos Campos Global -----
        a = CShort(oFAD.CR_fGetParamGEF(0, "", 0, 55, sComAq)) ' Campo Data Prevista Aposentadoria
        ' Parameter 55 must be a non-blank number, because it is the field number searched for in
        ' Cmp. If it is not, error 24 is reported and C0065_Err_1 sets the failure flag.
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Comando: EstAposentadoria (Falta Parâmetro Global 55 ou Inválido)")
            GoTo C0065_Err_1
        End If
        nCodCmp1 = CShort(Val(Trim(sComAq))) ' Data Prev

        sComAq = ""
        a = CShort(oFAD.CR_fGetParamGEF(0, "", 0, 56, sComAq)) ' Campo Já possui previdência
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Comando: EstAposentadoria (Falta Parâmetro Global 56 ou Inválido)")
            GoTo C0065_Err_1
        End If
        nCodCmp2 = CShort(Val(Trim(sComAq))) ' Ja possui previdencia

        '--------------------------------- Inicializar Variaveis ------------------------------
        dtData1 = ""
        vIndeniz = ""
        '---------------------------------- Verificar Data Prevista Aposentadoria -----------------
        For i = 0 To UBound(Cmp)
            Select Case Cmp(i).NroCmp
                Case nCodCmp1   'Data Prevista Aposentadoria
                    dtData1 = Format6(Cmp(i).Valor, "dd/mm/yyyy", 0, 0)
                Case nCodCmp2   'Já possui previdencia privada (Sim/Não)?
                    vIndeniz = Trim(CStr(Cmp(i).Valor))
            End Select
        Next i

        '--------------------- Caso o campo não tenha valor -> devolve o conteúdo e sai --------------------------

        If Not IsDate(dtData1) Then
            ' A missing or invalid date is handed back as it is, and every other output stays
            ' cleared.
            BVR(iBVR7).Data = CStr(dtData1)
            GoTo C0065_Exit
        End If

        ' A yes answer, in either case, returns only that flag and skips the whole calculation.
        If UCase(vIndeniz) = "S" Then
            BVR(iBVR8).Str = vIndeniz
            GoTo C0065_Exit
        End If


        ' Unlike 55 and 56, these limits are read with scope 1 and the company code.
        a = CShort(oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 65, sComAq)) ' Máximo Percentual Médio
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Com.:EstAposentadoria (PG 65)")
            GoTo C0065_Err_1
        End If
        Dim nPerMed As Integer = CInt(Val(Trim(sComAq)))

        a = CShort(oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 66, sComAq)) ' Tempo de Serviço Homem (meses)
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Com.:EstAposentadoria (PG 66)")
            GoTo C0065_Err_1
        End If
        Dim nTempoServHomem As Integer = CInt(Val(Trim(sComAq)))

        a = CShort(oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 67, sComAq)) ' Idade do Homem
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Com.:EstAposentadoria (PG 67)")
            GoTo C0065_Err_1
        End If
        Dim nIdadeHomem As Integer = CInt(Val(Trim(sComAq)))

        a = CShort(oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 68, sComAq))
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Com.:EstAposentadoria (PG 68)")
            GoTo C0065_Err_1
        End If
        Dim nParam68 As Integer = CInt(Val(Trim(sComAq)))

        a = CShort(oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 69, sComAq)) ' Tempo de Serviço Mulher (meses)
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Com.:EstAposentadoria (PG 69)")
            GoTo C0065_Err_1
        End If
        Dim nTempoServMulher As Integer = CInt(Val(Trim(sComAq)))

        a = CShort(oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 70, sComAq)) ' Idade Mulher
        If Len(Trim(sComAq)) = 0 Or Not IsNumeric(Trim(sComAq)) Then
            a = M_fMsgErro(24, "", CRLib80.crEnumTipoErro.CRErroDefinicao, "Com.:EstAposentadoria (PG 70)")
            GoTo C0065_Err_1
        End If
        Dim nIdadeMulher As Integer = CInt(Val(Trim(sComAq)))

        '============================ Formatar data base
        If RSC.DiasAviso <> 0 Then
            ' Base date: an indemnified notice (AvInden = 1) ends DiasAviso - 1 days after its
            ' start, so a notice starting 01/03 with 30 days ends 30/03. Otherwise the stored
            ' notice end is used, and with no notice days the termination date is used.
            If RSC.AvInden = 1 Then
                dInicio = DateAdd("d", RSC.DiasAviso - 1, RSC.dtIniAvi)
            Else
                dInicio = RSC.dtFimAvi
            End If
        Else
            dInicio = RSC.dtResc
        End If

        '============================ Verificar data prevista de aposentadoria

        If k = 1 Then
            ' The command proceeds only if, at the base date, the person has reached the age and
            ' the service months. The expected date must also fall between the base date and the
            ' base date plus the service months. With 24 months and base 05/04/2024, a date after
            ' 05/04/2026 exits with the outputs cleared.
            If DateDiff("d", DateAdd("yyyy", nIdadeHomem, PES.DtNasc), dInicio) < 0 OrElse _
               DateDiff("d", DateAdd("m", nTempoServHomem, PES.dtAdmissao), dInicio) < 0 OrElse _
               DateDiff("d", dInicio, dtData1) < 0 Then
                GoTo C0065_Exit
            End If
            If DateDiff("d", DateAdd("m", nTempoServHomem, dInicio), dtData1) > 0 Then
                GoTo C0065_Exit
            End If
        ElseIf k = 2 Then
            ' Same four tests as for k = 1, using the women's limits.
            If DateDiff("d", DateAdd("yyyy", nIdadeMulher, PES.DtNasc), dInicio) < 0 OrElse _
               DateDiff("d", DateAdd("m", nTempoServMulher, PES.dtAdmissao), dInicio) < 0 OrElse _
               DateDiff("d", dInicio, dtData1) < 0 OrElse _
               DateDiff("d", DateAdd("m", nTempoServMulher, dInicio), dtData1) > 0 Then
                GoTo C0065_Exit
            End If
        Else
            GoTo C0065_Exit
        End If

        '======================================================================================
        '========= Verificar quais meses contém mais de 15 dias no periodo aquisitivo =========
        '======================================================================================

        nDifMes = CShort(DateDiff("d", dInicio, dtData1))
        ' nDifMes holds days, not months. The checks above already exit when the value would be
        ' negative.
        If nDifMes < 0 Then nDifMes = 0

        '---------------------------------- Para data do rescisao --------------------------------
        dtData2 = dtData1
        vInd = dInicio
        Dim iAux As Short = 0

        ' The acquisition month starts on the day of PES.dtIniAqs, in the base date's month, or in
        ' the previous month when that day falls after the base day. For example, start day 10 and
        ' base 05/04 give 10/03. The string is read back by CDate, so it needs a day-first
        ' culture. A start day the month lacks, such as 31 in April, falls on that month's last day.
        If Day(CDate(PES.dtIniAqs)) <= Day(CDate(dInicio)) Then
            dtMesAq1 = CDate(CStr(Day(CDate(PES.dtIniAqs))) & "/" & Format6(Month(CDate(dInicio)), "0#", 0, 0) & "/" & CStr(Year(CDate(dInicio)))).ToString("dd/MM/yyyy")
        Else
            dtMesAq1 = CDate(CStr(Math.Min(Day(CDate(PES.dtIniAqs)), CInt(oDll.CR_fUltimoDiaMes(Month(DateAdd("m", -1, dInicio)), Year(DateAdd("m", -1, dInicio)))))) & "/" & Format6(Month(DateAdd("m", -1, dInicio)), "0#", 0, 0) & "/" & CStr(Year(DateAdd("m", -1, dInicio)))).ToString("dd/MM/yyyy")
        End If
        i = 0
        ' Walks acquisition windows while the cursor is on or before the expected date, counting
        ' in iAux the windows with at least 15 days. For start day 10, base 05/04/2024 and
        ' expected date 20/06/2024: the window 10/03–09/04 is not counted (27 days had already
        ' passed), 10/04–09/05 and 10/05–09/06 are counted, and 10/06–20/06 (11 days) is not, so
        ' iAux = 2.
        Do While DateDiff("d", vInd, dtData2) >= 0 'Enquanto a data estiver dentro do parametro
            i = i + 1
            ' A window ends the day before the same day one month later, cut short at the expected
            ' date.
            dtMesAq2 = DateAdd("d", -1, DateAdd("m", 1, dtMesAq1))
            If DateDiff("d", dtMesAq2, dtData2) < 0 Then
                dtMesAq2 = dtData2
            End If
            ' The first window counts only when fewer than 15 of its days had passed by the base
            ' date and at least 15 days remain after it. The remaining days are counted without
            ' the base day itself.
            If i = 1 Then 'Primeira interação onde podia ter mais de 15
                a = CShort(DateDiff("d", dtMesAq1, vInd) + 1)
                If a < 15 Then
                    a = CShort(DateDiff("d", vInd, dtMesAq2))
                    If a >= 15 Then iAux = iAux + 1
                End If
            Else
                ' Later windows start on the cursor, so both ends are counted.
                a = CShort(DateDiff("d", vInd, dtMesAq2) + 1)
                If a >= 15 Then iAux = iAux + 1
            End If

            dtMesAq1 = DateAdd("m", 1, dtMesAq1)
            ' The next start is clamped to the length of the month and then restored. With start
            ' day 31: 31/01/2024, then 29/02, then 31/03.
            vInd = DateSerial(Year(CDate(dtMesAq1)), Month(CDate(dtMesAq1)), Math.Min(Day(CDate(PES.dtIniAqs)), Date.DaysInMonth(Year(CDate(dtMesAq1)), Month(CDate(dtMesAq1))))).ToString("dd/MM/yyyy")
            dtMesAq1 = vInd
        Loop

        '======================================================================================
        '========= Verificar quais meses contém mais de 15 dias no periodo de recisao =========
        '======================================================================================

        dtData2 = dtData1
        vInd = dInicio
        Dim iAuxMes As Short = 0
        i = 0
        ' Same count over calendar months, into iAuxMes. The loop uses a strict comparison, so it
        ' stops once the cursor reaches the expected date. For base 05/04/2024 and expected date
        ' 20/06/2024: April (5 days passed, 25 remain), May, and 01/06–20/06 (20 days) are all
        ' counted, so iAuxMes = 3.
        Do While DateDiff("d", vInd, dtData2) > 0 'Enquanto a Data Recisao estiver dentro do parametro

            i = i + 1
            dtMesAq1 = CDate("01/" & Format6(Month(CDate(vInd)), "0#", 0, 0) & "/" & CStr(Year(CDate(vInd)))).ToString("dd/MM/yyyy")
            a = oDll.CR_fUltimoDiaMes(CShort(Month(CDate(vInd))), CShort(Year(CDate(vInd))))
            ' The window is the cursor's whole calendar month, with its last day taken from
            ' CR_fUltimoDiaMes.
            dtMesAq2 = CDate(CStr(a) & "/" & Format6(Month(CDate(vInd)), "0#", 0, 0) & "/" & CStr(Year(CDate(vInd)))).ToString("dd/MM/yyyy")

            If DateDiff("d", dtMesAq2, dtData2) < 0 Then
                dtMesAq2 = dtData2
            End If
            If i = 1 Then 'Primeira interação onde podia ter mais de 15

                a = CShort(DateDiff("d", dtMesAq1, vInd) + 1)
                If a < 15 Then
                    a = CShort(DateDiff("d", vInd, dtMesAq2))
                    If a >= 15 Then iAuxMes = iAuxMes + 1
                End If
            Else
                a = CShort(DateDiff("d", vInd, dtMesAq2) + 1)
                If a >= 15 Then iAuxMes = iAuxMes + 1
            End If

            dtMesAq1 = DateAdd("m", 1, vInd)
            ' The cursor moves to the first day of the following month.
            vInd = CDate("01/" & Format6(Month(CDate(dtMesAq1)), "0#", 0, 0) & "/" & CStr(Year(CDate(dtMesAq1)))).ToString("dd/MM/yyyy")
        Loop
        '================================== Carregar Variáveis
        BVR(iBVR8).Str = vIndeniz
        BVR(iBVR7).Data = CStr(dtData1)
        BVR(iBVR6).Num = iAuxMes
        BVR(iBVR5).Num = iAux
        BVR(iBVR4).Num = nDifMes
' Every path, whether normal, early or error, ends here.
C0065_Exit:
        If rs IsNot Nothing Then
            rs.Close()
        End If
        rs = Nothing
        Exit Sub
' Runtime errors set the failure flag, are reported along with the retirement type, and then
' resume at the shared exit.
C0065_Err:
        M_fMaqRTErro = True
        a = M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CRErroInterno, "Comando: EstAposentadoria " & k)
        Resume C0065_Exit

' Parameter errors were already reported where they occurred, so only the flag is set here.
C0065_Err_1:
        M_fMaqRTErro = True
        GoTo C0065_Exit
    End Sub
End Module
