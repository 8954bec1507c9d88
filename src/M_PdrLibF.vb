' Computes weekly totals around each Sunday rest day (DSR) of an attendance period and stores them
' in BVR slots whose indices the caller supplies. c0078 and c0081 each pop slot indices and a code
' string, zero the slots, then derive the period the same way: CPA_PARAMETRO codes 3 and 35 are
' read once into module fields guarded by M_BuscaPerApurFaltas, giving either FPG's validity dates
' or a closing-day window, optionally moved back a month. Both walk the period day by day, close a
' week at a non-Sunday start and at each Sunday, and pass query counts to an assigner keyed by a
' running DSR number.
Option Strict Off
Option Explicit On
Imports CRLib80
Imports ADODB
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib





#If Not ATUALIZADOR Then
    ''' <summary>
    ''' Fills six groups (DSR0 to DSR5) of absence, lateness and holiday totals; group 0 comes from
    ''' the start's week when the period does not begin on a Sunday, and group n from the nth Sunday
    ''' reached.
    ''' </summary>
    Sub c0078() 'FaltasDSR
        On Error GoTo Proc_Erro
        Dim Rst As Recordset
        Dim Rst1 As Recordset
        Dim Rst2 As Recordset
        Dim Rst3 As Recordset

        Dim iNroDSR As Short
        Dim lTotAtrasos As Integer
        Dim lTotFaltas As Integer
        Dim lTotFeriados As Integer
        Dim vDtOcrI As Date
        Dim vDtOcrF As Date

        ' Flags are 0 or 1, set from pTipoFaltas below, and are only handed on to
        ' BuscaFaltasAtrasosC0078.
        Dim bParmFaltasAtrasos As Short
        Dim bParmFaltas6DSR As Short
        Dim bParmFaltas24DSR As Short
        Dim vDtOcrIAux As Object
        Dim iDiasSemana As Integer
        Dim vDataInicio As Object
        Dim vDataFim As Object

        ' M_fMsgErro is called with error 0 before any work, and the handler calls it again with
        ' the real error.
        M_fMsgErro(0, "", , "")

        'Coloca valor nas variaveis
        M_s76Pop(1)
        ' Indices are popped from DSR5 down to DSR0, feriados, atrasos then faltas in each group,
        ' so the caller must supply them in the matching order.
        Dim pFeriadosDSR5 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pAtrasosDSR5 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFaltasDSR5 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFeriadosDSR4 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pAtrasosDSR4 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFaltasDSR4 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFeriadosDSR3 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pAtrasosDSR3 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFaltasDSR3 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFeriadosDSR2 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pAtrasosDSR2 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFaltasDSR2 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFeriadosDSR1 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pAtrasosDSR1 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFaltasDSR1 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFeriadosDSR0 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pAtrasosDSR0 As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pFaltasDSR0 As Integer = M_SArg.Num
        ' The last argument is taken with M_s76Pop(2) and read from M_SArg.Str, not .Num.
        M_s76Pop(2)

        Dim pTipoFaltas As String
        pTipoFaltas = M_SArg.Str

        ' Every slot is reset first because the assigner only adds; a group never reached, such as
        ' DSR0 when the period starts on a Sunday, stays 0.
        BVR(pFeriadosDSR5).Num = 0
        BVR(pAtrasosDSR5).Num = 0
        BVR(pFaltasDSR5).Num = 0
        BVR(pFeriadosDSR4).Num = 0
        BVR(pAtrasosDSR4).Num = 0
        BVR(pFaltasDSR4).Num = 0
        BVR(pFeriadosDSR3).Num = 0
        BVR(pAtrasosDSR3).Num = 0
        BVR(pFaltasDSR3).Num = 0
        BVR(pFeriadosDSR2).Num = 0
        BVR(pAtrasosDSR2).Num = 0
        BVR(pFaltasDSR2).Num = 0
        BVR(pFeriadosDSR1).Num = 0
        BVR(pAtrasosDSR1).Num = 0
        BVR(pFaltasDSR1).Num = 0
        BVR(pFeriadosDSR0).Num = 0
        BVR(pAtrasosDSR0).Num = 0
        BVR(pFaltasDSR0).Num = 0

        ' InStr returns the 1-based position or 0, so each flag is set when its code appears
        ' anywhere in the string as a substring; "3,24" sets the first and third flags.
        If CShort(InStr(pTipoFaltas, "3")) Then
            bParmFaltasAtrasos = 1
        End If
        If CShort(InStr(pTipoFaltas, "6")) Then
            bParmFaltas6DSR = 1
        End If
        If CShort(InStr(pTipoFaltas, "24")) Then
            bParmFaltas24DSR = 1
        End If

        ' The parameters are queried only on the first call of c0078 or c0081; afterwards the
        ' cached fields are reused.
        If Not M_BuscaPerApurFaltas Then
            'PARAMETROS:
            '-3: Dia de fechamento: 17 de [Mês] a 16 de [Mês]
            '-35: 0=terminando no mês de apuração; 1=terminando no mês anterior
            'caso null, assume terminando no mês de apuração
            Rst = goCnxA.Execute("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '" & "000" & "' AND Codigo = " & 3)
            ' A missing row, NULL, non-numeric text or 0 all mean no closing day, which selects
            ' FPG's own validity dates below.
            If Not Rst.EOF Then
                If IsDBNull(Rst.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Not IsNumeric(Rst.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Val(Rst.Fields("Valor").Value) <> 0 Then
                    M_DiaFechaApurFaltas = CShort(Val(Rst.Fields("Valor").Value))
                Else
                    M_DiaFechaApurFaltas = 0
                End If
            Else
                M_DiaFechaApurFaltas = 0
            End If

            ' Same NULL, text and zero rules; a non-zero value moves the whole period back one
            ' month below.
            Rst = goCnxA.Execute("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '" & "000" & "' AND Codigo = " & 35)
            If Not Rst.EOF Then
                If IsDBNull(Rst.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                ElseIf Not IsNumeric(Rst.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                ElseIf Val(Rst.Fields("Valor").Value) <> 0 Then
                    M_PeriodoPonto = CShort(Val(Rst.Fields("Valor").Value))
                Else
                    M_PeriodoPonto = 0
                End If
            Else
                M_PeriodoPonto = 0
            End If
            M_BuscaPerApurFaltas = True
        End If

        If M_DiaFechaApurFaltas = 0 Then
            vDtOcrI = FPG.DtIniVigOrig
            vDtOcrF = FPG.DtFimVigOrig
        Else
            ' The end is the closing day in the month of DtFimVigOrig, clamped to that month's
            ' length and built as a dd/mm/yyyy string: closing day 31 with a February 2023 end
            ' gives 28/02/2023.
            vDtOcrF = Format6(Format6(Math.Min(M_DiaFechaApurFaltas, DateTime.DaysInMonth(Year(CDate(FPG.DtFimVigOrig)), Month(CDate(FPG.DtFimVigOrig)))), "0#", 0, 0) & "/" & Format6(Month(CDate(FPG.DtFimVigOrig)), "0#", 0, 0) & "/" & Year(CDate(FPG.DtFimVigOrig)), Nothing, 0, 0)
            ' The start is the day after the previous month's closing day: one month back, then 1
            ' + closing − day(end) days. Closing 16, end 16/03/2024 gives 16/02/2024 + 1 =
            ' 17/02/2024; closing 31, end 28/02/2023 gives 28/01/2023 + 4 = 01/02/2023.
            vDtOcrI = DateAdd("d", 1 + M_DiaFechaApurFaltas - Day(vDtOcrF), DateAdd("m", -1, vDtOcrF))
        End If

        'desloca o periodo de apuracao para o mes anterior
        If M_PeriodoPonto Then
            ' Both ends move together; DateAdd clamps to the shorter month, so 31/03/2024 becomes
            ' 29/02/2024.
            vDtOcrI = DateAdd("m", -1, vDtOcrI)
            vDtOcrF = DateAdd("m", -1, vDtOcrF)
        End If

        ' Counts Sundays reached so far and selects which group the next totals go to.
        iNroDSR = 0
        vDtOcrIAux = vDtOcrI

        ' Each day is visited once; the first-day branch needs a non-Sunday, so on any day at most
        ' one of the two branches runs.
        Do While vDtOcrIAux <= vDtOcrF
            'trata o primeiro dia
            If CDate(vDtOcrIAux) = vDtOcrI Then
                ' verifica se o primeiro dia nao é domingo
                If Weekday(CDate(vDtOcrIAux)) <> vbSunday Then
                    'volta uma semana
                    vDataInicio = DateAdd("d", -7, vDtOcrIAux)
                    'calcula intervalo do dia para chegar em sabado
                    iDiasSemana = 7 - Weekday(CDate(vDataInicio))

                    'soma os dias que faltam para chegar em sabado
                    vDataFim = DateAdd("d", iDiasSemana, vDataInicio)

                    'pega o domingo que inicia essa semana
                    vDataInicio = DateAdd("d", -6, vDataFim)

                    'busca faltas e atrasos da semana anterior
                    BuscaFaltasAtrasosC0078(bParmFaltasAtrasos, bParmFaltas6DSR, bParmFaltas24DSR, vDataInicio, vDataFim, lTotFaltas, lTotAtrasos)

                    'pega dias da semana que faltam do inicio do mes,
                    'se o primeiro dia for um domingo ele é tratado na parte do domingo
                    vDataInicio = vDtOcrIAux
                    ' After the absence lookup for the whole Sunday–Saturday week before the
                    ' start's week (start Wednesday 14th gives Sunday 4th to Saturday 10th),
                    ' Weekday's Sunday=1 to Saturday=7 makes 7 − Weekday the days left to
                    ' Saturday, so holidays are counted Wednesday 14th to Saturday 17th.
                    iDiasSemana = 7 - Weekday(CDate(vDtOcrIAux))
                    ' BuscaFeriadosC0078 also caps the window at vDtOcrF, so no day past the
                    ' period end is counted.
                    vDataFim = DateAdd("d", iDiasSemana, vDtOcrIAux)
                    'traz feriados da continuação do inicio da semana (iDiasSemana)
                    lTotFeriados = BuscaFeriadosC0078(vDataInicio, vDataFim, vDtOcrF)

                    'atribui valores para suas variaveis adequadamente
                    AtribuiFaltasAtrasosFeriadosC0078(iNroDSR, lTotFaltas, lTotAtrasos, lTotFeriados, pFeriadosDSR5, pAtrasosDSR5, pFaltasDSR5, pFeriadosDSR4, pAtrasosDSR4, pFaltasDSR4, pFeriadosDSR3, pAtrasosDSR3, pFaltasDSR3, pFeriadosDSR2, pAtrasosDSR2, pFaltasDSR2, pFeriadosDSR1, pAtrasosDSR1, pFaltasDSR1, pFeriadosDSR0, pAtrasosDSR0, pFaltasDSR0)
                End If
            End If

            ' Each Sunday closes a week: absences come from the Sunday–Saturday week just ended,
            ' holidays from the week this Sunday opens. For Sunday 18th, absences use 11th–17th
            ' and holidays 18th–24th.
            If Weekday(CDate(vDtOcrIAux)) = vbSunday Then
                ' traz o sabado anterior
                vDataFim = DateAdd("d", -1, vDtOcrIAux)
                'traz o domingo anterior
                vDataInicio = DateAdd("d", -7, vDtOcrIAux)
                ' Incremented before the lookups, so the first Sunday fills group 1; groups stop
                ' at 5 and any later Sunday matches no Case in the assigner.
                iNroDSR = iNroDSR + 1
                'traz faltas e atrasos do dsr
                BuscaFaltasAtrasosC0078(bParmFaltasAtrasos, bParmFaltas6DSR, bParmFaltas24DSR, vDataInicio, vDataFim, lTotFaltas, lTotAtrasos)

                'domingo atual
                vDataInicio = vDtOcrIAux
                'sabado seguinte
                vDataFim = DateAdd("d", 6, vDtOcrIAux)
                ' traz feriados da semana
                lTotFeriados = BuscaFeriadosC0078(vDataInicio, vDataFim, vDtOcrF)

                'atribui faltas atrasos e feriados a variaveis
                AtribuiFaltasAtrasosFeriadosC0078(iNroDSR, lTotFaltas, lTotAtrasos, lTotFeriados, pFeriadosDSR5, pAtrasosDSR5, pFaltasDSR5, pFeriadosDSR4, pAtrasosDSR4, pFaltasDSR4, pFeriadosDSR3, pAtrasosDSR3, pFaltasDSR3, pFeriadosDSR2, pAtrasosDSR2, pFaltasDSR2, pFeriadosDSR1, pAtrasosDSR1, pFaltasDSR1, pFeriadosDSR0, pAtrasosDSR0, pFaltasDSR0)
            End If
            ' vDtOcrIAux is an Object, so it is converted back to Date before stepping one day.
            vDtOcrIAux = CDate(vDtOcrIAux).AddDays(+1)
        Loop
' Reached on normal exit and through Resume from the handler; only Rst is ever assigned, and it is
' still Nothing when the cached parameters skipped the queries.
Proc_FIM:
        If Not Rst Is Nothing Then
            Rst.Close()
        End If
        Rst = Nothing

        If Not Rst1 Is Nothing Then
            Rst1.Close()
        End If
        Rst1 = Nothing
        If Not Rst2 Is Nothing Then
            Rst2.Close()
        End If
        Rst2 = Nothing
        If Not Rst3 Is Nothing Then
            Rst3.Close()
        End If
        Rst3 = Nothing
        Exit Sub

Proc_Erro:
        ' Slots already zeroed or partly summed keep those values; the flag and message are the
        ' only sign of failure.
        M_fMaqRTErro = True

        M_fMsgErro(Err.Number, Err.Description, , "FaltasDSR")
        Resume Proc_FIM
    End Sub

    ''' <summary>
    ''' Returns the number of type-2 calendar days from dtOcrI to dtOcrF and not after dtFinalApur,
    ''' summing the schedule calendar and the branch calendar; an empty or NULL result adds 0.
    ''' </summary>
    Private Function BuscaFeriadosC0078(ByVal dtOcrI As Object, ByVal dtOcrF As Object, ByVal dtFinalApur As Object) As Integer
        Dim Sql As New System.Text.StringBuilder
        Dim Rst As Recordset
        Dim iRet As Integer = 0

        ' The schedule calendar is reached through EMPRESA_DESCRITOR, which links the person's
        ' company to the company whose schedules apply, filtered by the code in BRD(17).Str.
        Sql.Append("SELECT Count(HC.Dia) AS Soma FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
        Sql.Append(" WHERE HC.CodEmpresa=H.CodEmpresa")
        Sql.Append(" AND HC.CodGrupo=H.CodGrupo")
        Sql.Append(" AND HC.CodEmpresa=dcrCodEmpHorar")
        ' Apostrophes are doubled so each value stays one SQL string literal.
        Sql.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        Sql.Append(" AND H.CodHorario='" & Replace(BRD(17).Str, "'", "''") & "'")
        Sql.Append(" AND HC.Dia BETWEEN " & oDll.CR_FormatData(dtOcrI, M_iClasseBD))
        Sql.Append(" AND " & oDll.CR_FormatData(dtOcrF, M_iClasseBD))
        ' The extra bound lets callers pass a whole week running past the period; only its days up
        ' to dtFinalApur count.
        Sql.Append(" AND HC.Dia <= " & oDll.CR_FormatData(dtFinalApur, M_iClasseBD))
        Sql.Append(" AND HC.TipoOcorrencia=2")
        Rst = goCnxA.Execute(Sql.ToString)
        If Not Rst.EOF AndAlso Not IsDBNull(Rst.Fields("Soma").Value) Then
            iRet = Rst.Fields("Soma").Value
        End If
        Rst.Close()

        'Busca feriados de filial caso haja
        Sql.Clear()
        ' Branch days are added to the schedule count, so a date listed in both calendars counts
        ' once in each.
        Sql.Append("select COUNT(CodEmpresa) as Tot from FILIAL_CALENDARIO")
        Sql.Append(" where CodEmpresa = '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        Sql.Append(" and NroFilial = " & PES.iNroFilial)
        Sql.Append(" AND Dia BETWEEN " & oDll.CR_FormatData(dtOcrI, M_iClasseBD))
        Sql.Append(" AND " & oDll.CR_FormatData(dtOcrF, M_iClasseBD))
        Sql.Append(" AND Dia <= " & oDll.CR_FormatData(dtFinalApur, M_iClasseBD))
        Sql.Append(" AND TipoOcorrencia=2")
        Rst = goCnxA.Execute(Sql.ToString)
        If Not Rst.EOF AndAlso Not IsDBNull(Rst.Fields("Tot").Value) Then
            iRet += Rst.Fields("Tot").Value
        End If
        Rst.Close()

        Return iRet
    End Function

    ''' <summary>
    ''' Adds one week's totals to a group's three slots. P1–P18 take the indices in the order c0078
    ''' declares them, so group n uses P(16−3n) for holidays, P(17−3n) for lateness and P(18−3n) for
    ''' absences; group 1 uses P13, P14, P15. Any iNroDSR outside 0–5 changes nothing.
    ''' </summary>
    Private Sub AtribuiFaltasAtrasosFeriadosC0078(ByVal iNroDSR As Short, ByVal lTotFaltas As Integer, ByVal lTotAtrasos As Integer, ByVal lTotFeriados As Integer, ByVal P1 As Integer, ByVal P2 As Integer, ByVal P3 As Integer, ByVal P4 As Integer, ByVal P5 As Integer, ByVal P6 As Integer, ByVal P7 As Integer, ByVal P8 As Integer, ByVal P9 As Integer, ByVal P10 As Integer, ByVal P11 As Integer, ByVal P12 As Integer, ByVal P13 As Integer, ByVal P14 As Integer, ByVal P15 As Integer, ByVal P16 As Integer, ByVal P17 As Integer, ByVal P18 As Integer)

        Select Case iNroDSR
            Case 0
                BVR(P18).Num += lTotFaltas
                BVR(P17).Num += lTotAtrasos
                BVR(P16).Num += lTotFeriados
            Case 1
                BVR(P15).Num += lTotFaltas
                BVR(P14).Num += lTotAtrasos
                BVR(P13).Num += lTotFeriados
            Case 2
                BVR(P12).Num += lTotFaltas
                BVR(P11).Num += lTotAtrasos
                BVR(P10).Num += lTotFeriados
            Case 3
                BVR(P9).Num += lTotFaltas
                BVR(P8).Num += lTotAtrasos
                BVR(P7).Num += lTotFeriados
            Case 4
                BVR(P6).Num += lTotFaltas
                BVR(P5).Num += lTotAtrasos
                BVR(P4).Num += lTotFeriados
            Case 5
                BVR(P3).Num += lTotFaltas
                BVR(P2).Num += lTotAtrasos
                BVR(P1).Num += lTotFeriados
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same period and week walk as c0078, but per group it only counts days carrying one
    ''' of the given occurrence codes, with no holiday lookup, passing six slot indices to
    ''' AtribuiFaltasAtrasosFeriadosC0081.
    ''' </summary>
    Sub c0081() 'NroDiasFaltas
        On Error GoTo Proc_Erro

        Dim Sql As New System.Text.StringBuilder
        Dim Rst As Recordset
        Dim Rst1 As Recordset
        Dim Rst2 As Recordset
        Dim Rst3 As Recordset

        Dim iNroDSR As Short
        Dim lTotFaltas As Short
        Dim vDtOcrI As Date
        Dim vDtOcrF As Date
        Dim vDtOcrIAux As Object

        Dim iDiasSemana As Integer
        Dim vDataInicio As Object
        Dim vDataFim As Object

        M_fMsgErro(0, "", , "")

        'Coloca valor nas variaveis
        Dim pTipoFaltas As String = ""
        M_s76Pop(1)
        ' Six slot indices are popped, then M_s76Pop(2) supplies the comma-separated occurrence
        ' codes for the SQL filter.
        Dim pTotDiasStatus As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pTotDiasObs As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pTotDiasBC As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pTotDiasBanco As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pTotDiasCusto As Integer = M_SArg.Num
        M_s76Pop(1)
        Dim pTotDiasFunc As Integer = M_SArg.Num
        M_s76Pop(2)
        pTipoFaltas = M_SArg.Str

        ' All six are reset before any count is assigned.
        BVR(pTotDiasStatus).Num = 0
        BVR(pTotDiasObs).Num = 0
        BVR(pTotDiasBC).Num = 0
        BVR(pTotDiasBanco).Num = 0
        BVR(pTotDiasCusto).Num = 0
        BVR(pTotDiasFunc).Num = 0

        ' Shares the cache flag and fields with c0078, so whichever runs first loads parameters 3
        ' and 35 for both.
        If Not M_BuscaPerApurFaltas Then
            'PARAMETROS:
            '-3: Dia de fechamento: 17 de [Mês] a 16 de [Mês]
            '-35: 0=terminando no mês de apuração; 1=terminando no mês anterior
            'caso null, assume terminando no mês de apuração
            Sql.Append("SELECT * FROM CPA_PARAMETRO")
            Sql.Append(" WHERE CodEmpresa = '" & "000" & "'")
            Sql.Append(" AND Codigo = " & 3)
            Rst = goCnxA.Execute(Sql.ToString)
            If Not Rst.EOF Then
                If IsDBNull(Rst.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Not IsNumeric(Rst.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Val(Rst.Fields("Valor").Value) <> 0 Then
                    M_DiaFechaApurFaltas = CShort(Val(Rst.Fields("Valor").Value))
                Else
                    M_DiaFechaApurFaltas = 0
                End If
            Else
                M_DiaFechaApurFaltas = 0
            End If
            Sql.Clear()
            Sql.Append("SELECT * FROM CPA_PARAMETRO")
            Sql.Append(" WHERE CodEmpresa = '" & "000" & "'")
            Sql.Append(" AND Codigo = " & 35)
            Rst = goCnxA.Execute(Sql.ToString)
            If Not Rst.EOF Then
                If IsDBNull(Rst.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                ElseIf Not IsNumeric(Rst.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                ElseIf Val(Rst.Fields("Valor").Value) <> 0 Then
                    M_PeriodoPonto = CShort(Val(Rst.Fields("Valor").Value))
                Else
                    M_PeriodoPonto = 0
                End If
            Else
                M_PeriodoPonto = 0
            End If
            M_BuscaPerApurFaltas = True
        End If

        ' Same closing-day window as c0078: closing 16 with a March end gives 17/02 to 16/03.
        If M_DiaFechaApurFaltas = 0 Then
            vDtOcrI = FPG.DtIniVigOrig
            vDtOcrF = FPG.DtFimVigOrig
        Else
            vDtOcrF = Format6(Format6(Math.Min(M_DiaFechaApurFaltas, DateTime.DaysInMonth(Year(CDate(FPG.DtFimVigOrig)), Month(CDate(FPG.DtFimVigOrig)))), "0#", 0, 0) & "/" & Format6(Month(CDate(FPG.DtFimVigOrig)), "0#", 0, 0) & "/" & Year(CDate(FPG.DtFimVigOrig)), Nothing, 0, 0)
            vDtOcrI = DateAdd("d", 1 + M_DiaFechaApurFaltas - Day(vDtOcrF), DateAdd("m", -1, vDtOcrF))
        End If

        'desloca o periodo de apuracao para o mes anterior
        If M_PeriodoPonto Then
            vDtOcrI = DateAdd("m", -1, vDtOcrI)
            vDtOcrF = DateAdd("m", -1, vDtOcrF)
        End If

        iNroDSR = 0
        vDtOcrIAux = vDtOcrI

        ' Group 0 is the week before a non-Sunday start; each Sunday then closes the week that
        ' ended the day before.
        Do While vDtOcrIAux <= vDtOcrF
            'busca dos dias na data inicio do acumulado
            If CDate(vDtOcrIAux) = vDtOcrI Then
                ' caso a data nao comece num domingo busca de dias faltantes ate o dia da
                ' semana do primeiro dia do acumulado
                If Weekday(CDate(vDtOcrIAux)) <> vbSunday Then
                    'busca data da semana passada
                    vDataInicio = DateAdd("d", -7, vDtOcrIAux)
                    'dias que faltam ate o sabado
                    iDiasSemana = 7 - Weekday(CDate(vDataInicio))
                    'caso nao seja sabado ele vai ate o final de semana
                    vDataFim = DateAdd("d", iDiasSemana, vDataInicio)
                    'pega a data de inicio do dia final , terminando assim com um sabado
                    'com os dias iniciais faltantes
                    'posteriormente agrupando estes dias sempre com um sabado ao final
                    vDataInicio = DateAdd("d", -6, vDataFim)

                    'Busca as faltas no periodo definido
                    lTotFaltas = BuscaFaltasAtrasosC0081(vDataInicio, vDataFim, pTipoFaltas)

                    ' Group 0 gets the distinct absence days of the full Sunday–Saturday week
                    ' before the start's week.
                    AtribuiFaltasAtrasosFeriadosC0081(iNroDSR, lTotFaltas, pTotDiasStatus, pTotDiasObs, pTotDiasBC, pTotDiasBanco, pTotDiasCusto, pTotDiasFunc)

                End If
            End If

            'busca das faltas da semana que termina no sabado anterior ao domingo
            If Weekday(CDate(vDtOcrIAux)) = vbSunday Then
                'pega o sabado anterior
                vDataFim = DateAdd("d", -1, vDtOcrIAux)
                ' pega o domingo anterior
                vDataInicio = DateAdd("d", -7, vDtOcrIAux)
                ' Incremented before counting, so the first Sunday is group 1, as in c0078.
                iNroDSR = iNroDSR + 1
                'Faltas da semana anterior
                lTotFaltas = BuscaFaltasAtrasosC0081(vDataInicio, vDataFim, pTipoFaltas)

                AtribuiFaltasAtrasosFeriadosC0081(iNroDSR, lTotFaltas, pTotDiasStatus, pTotDiasObs, pTotDiasBC, pTotDiasBanco, pTotDiasCusto, pTotDiasFunc)
            End If
            vDtOcrIAux = CDate(vDtOcrIAux).AddDays(+1)
        Loop
Proc_FIM:
        If Not Rst Is Nothing Then
            Rst.Close()
        End If
        Rst = Nothing

        If Not Rst1 Is Nothing Then
            Rst1.Close()
        End If
        Rst1 = Nothing
        If Not Rst2 Is Nothing Then
            Rst2.Close()
        End If
        Rst2 = Nothing
        If Not Rst3 Is Nothing Then
            Rst3.Close()
        End If
        Rst3 = Nothing
        Exit Sub

Proc_Erro:
        ' Any error, including the ArgumentException from ListaCodigosC0081 for a malformed code
        ' list, ends here.
        M_fMaqRTErro = True

        M_fMsgErro(Err.Number, Err.Description, , "NroDiasFaltas")
        Resume Proc_FIM
    End Sub

    ''' <summary>
    ''' Returns how many distinct dates from dtOcrI to dtOcrF have at least one of the person's
    ''' occurrences with a code in P7; several occurrences on one day count once.
    ''' </summary>
    Private Function BuscaFaltasAtrasosC0081(ByVal dtOcrI As Object, ByVal dtOcrF As Object, ByVal P7 As Object) As Short

        Dim Rst As Recordset
        Dim iRet As Short = 0
        Dim Sql As New System.Text.StringBuilder

        ' Occurrences are matched to their time-record image by person, Competencia and Indice,
        ' and DISTINCT on the marked date gives one row per day.
        Sql.Append("SELECT Distinct(IP.DataMarcada) AS Dia FROM CPA_OCORRENCIA_PONTO OP, CPA_IMAGEM_PONTO IP")
        Sql.Append(" WHERE OP.CodPessoa = " & PES.lCodPess)
        Sql.Append(" AND OP.CodPessoa = IP.CodPessoa")
        Sql.Append(" AND OP.Competencia = IP.Competencia")
        Sql.Append(" AND OP.Indice = IP.Indice")
        Sql.Append(" AND IP.DataMarcada BETWEEN " & oDll.CR_FormatData(dtOcrI, M_iClasseBD))
        Sql.Append(" AND " & oDll.CR_FormatData(dtOcrF, M_iClasseBD))
        ' The list is rebuilt from parsed integers, so only digits, signs and commas reach the IN
        ' clause.
        Sql.Append(" AND OP.CodOcorrencia IN (" & ListaCodigosC0081(P7) & ")")

        Rst = goCnxA.Execute(Sql.ToString)
        If Not Rst.EOF Then
            ' The query returns dates rather than a count, so rows are counted by stepping through
            ' the recordset.
            While Not Rst.EOF
                iRet += 1
                Rst.MoveNext()
            End While
        End If
        Rst.Close()

        Return iRet
    End Function

    ''' <summary>
    ''' Each comma-separated item must parse as a whole number after trimming, with an optional
    ''' sign; any bad or empty item, including an empty input, throws. " 3, -7" becomes "3,-7".
    ''' </summary>
    Private Function ListaCodigosC0081(ByVal sCodigos As Object) As String
        Dim aCod As New System.Collections.Generic.List(Of String)
        For Each sItem As String In CStr(sCodigos).Split(","c)
            Dim lCod As Long
            If Not Long.TryParse(sItem.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, lCod) Then
                Throw New ArgumentException("CodOcorrencia")
            End If
            ' Invariant culture on parse and output keeps the text independent of the machine's
            ' regional settings.
            aCod.Add(lCod.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", aCod.ToArray())
    End Function
#End If
End Module
