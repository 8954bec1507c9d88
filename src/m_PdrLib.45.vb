' Two stack-driven commands that pop their arguments through M_s76Pop into M_SArg and flag
' failures by setting M_fMaqRTErro, with messages sent through M_fMsgErro. c0067 finds a base date
' from the RSC notice fields, checks it against the date returned by M_fDtUldDiaGozoFerias and the
' company parameters 76 to 79, and writes a date and three day or month counts into the BVR slots
' whose indices it was given. f0020A totals a rubric's BRTot entries over a date window, or hands
' the work to f0020 when the window or its arguments call for it.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VBLibrary.VB6Methods

Imports CRLib80.CRBiblioteca
Imports CRLibFAD80.CRFncAccessoDados
Imports CRSql80.CRBancoDados
Imports CRLib80.CRT_Formulario
Imports CRLib80.CRT_Menu
Imports ZENLERIO.M_GEFGEN
Imports CRLib80.CRT_GEFPDR

Partial Module M_PdrLib



    Public Sub c0067()

        Dim rs As ADODB.Recordset

        On Error GoTo TrataErro

        Call M_fMsgErro(0, "", CR_ERRO_CRITICO, "")

        Dim dTmp2 As Short
        Dim i As Short
        Dim icc As Short
        Dim icc1 As Short
        Dim icc2 As Short
        Dim icc3 As Short
        Dim dtBase As Object
        Dim dTmpBase1 As Object
        Dim dTmp20 As Object
        Dim nDiasRetorno As Short
        Dim nProxCalc As Short
        Dim nCentena As Short
        Dim dTmp1 As Object
        Dim dTmp10 As Object
        Dim dTmp3 As Short

        Dim cParam As String = ""
        Dim nDiasPrazo1 As Integer
        Dim nMesesPrazo1 As Integer
        Dim nDiasPrazo2 As Integer
        Dim nMesesPrazo2 As Integer

        Dim dDtUlDiaGozoFerias As String

        Dim dRetDtPrazoOrgNovo As Object

        ' Five values are popped, each as Num: the four BVR slot indices and then the selector i,
        ' which picks parameter set 1 or 2.
        M_s76Pop(1)
        icc3 = CShort(M_SArg.Num)
        M_s76Pop(1)
        icc2 = CShort(M_SArg.Num)
        M_s76Pop(1)
        icc1 = CShort(M_SArg.Num)
        M_s76Pop(1)
        icc = CShort(M_SArg.Num)
        M_s76Pop(1)
        i = CShort(M_SArg.Num)

        ' Outputs are cleared first, so every early exit, including a non-date vacation end,
        ' leaves an empty date and zero counts.
        BVR(icc3).Data = ""
        BVR(icc2).Num = 0
        BVR(icc1).Num = 0
        BVR(icc).Num = 0

        ' Parameters 76 and 77 hold the days and months for selector 1, and 78 and 79 hold those
        ' for selector 2. A blank or non-numeric value stops the command with error 24 naming the
        ' parameter.
        Call oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 76, cParam)

        If Len(Trim(cParam)) = 0 Or Not IsNumeric(Trim(cParam)) Then
            Call M_fMsgErro(24, "", CR_ERRO_NORMAL, "Com.:EstRetornoFerias (PG 76)")
            GoTo ErroTrap
        Else
            nDiasPrazo1 = CInt(Val(Trim(cParam)))
        End If

        Call oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 77, cParam)

        If Len(Trim(cParam)) = 0 Or Not IsNumeric(Trim(cParam)) Then
            Call M_fMsgErro(24, "", CR_ERRO_NORMAL, "Com.:EstRetornoFerias (PG 77)")
            GoTo ErroTrap
        Else
            nMesesPrazo1 = CInt(Val(Trim(cParam)))
        End If

        Call oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 78, cParam)

        If Len(Trim(cParam)) = 0 Or Not IsNumeric(Trim(cParam)) Then
            Call M_fMsgErro(24, "", CR_ERRO_NORMAL, "Com.:EstRetornoFerias (PG 78)")
            GoTo ErroTrap
        Else
            nDiasPrazo2 = CInt(Val(Trim(cParam)))
        End If

        Call oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 79, cParam)

        If Len(Trim(cParam)) = 0 Or Not IsNumeric(Trim(cParam)) Then
            Call M_fMsgErro(24, "", CR_ERRO_NORMAL, "Com.:EstRetornoFerias (PG 79)")
            GoTo ErroTrap
        Else
            nMesesPrazo2 = CInt(Val(Trim(cParam)))
        End If

        ' With notice days, the base is the notice start plus DiasAviso minus one when AvInden is
        ' 1, otherwise the notice end. Without notice days, it is the dtResc date.
        If RSC.DiasAviso Then
            If RSC.AvInden = 1 Then
                dtBase = DateAdd("d", RSC.DiasAviso - 1, RSC.dtIniAvi)
            Else
                dtBase = RSC.dtFimAvi
            End If
        Else
            dtBase = RSC.dtResc
        End If

        dDtUlDiaGozoFerias = CStr(M_fDtUldDiaGozoFerias())

        If IsDate(dDtUlDiaGozoFerias) Then

            ' The command skips when the base falls before admission plus the months parameter, or
            ' after the new deadline, or when the vacation end lies more than that many months
            ' past the base. Any selector other than 1 or 2 also skips.
            If i = 1 Then

                dRetDtPrazoOrgNovo = DateAdd("d", nDiasPrazo1, dDtUlDiaGozoFerias)

                If DateDiff("d", DateAdd("m", nMesesPrazo1, PES.dtAdmissao), dtBase) < 0 OrElse DateDiff("d", dtBase, dRetDtPrazoOrgNovo) < 0 Then GoTo proximo

                If DateDiff("d", DateAdd("m", nMesesPrazo1, dtBase), dDtUlDiaGozoFerias) > 0 Then GoTo proximo

            ElseIf i = 2 Then

                dRetDtPrazoOrgNovo = DateAdd("d", nDiasPrazo2, dDtUlDiaGozoFerias)

                If DateDiff("d", DateAdd("m", nMesesPrazo2, PES.dtAdmissao), dtBase) < 0 OrElse DateDiff("d", dtBase, dRetDtPrazoOrgNovo) < 0 OrElse DateDiff("d", DateAdd("m", nMesesPrazo2, dtBase), dDtUlDiaGozoFerias) > 0 Then GoTo proximo

            Else
                GoTo proximo
            End If

            nDiasRetorno = DateDiff("d", dtBase, dRetDtPrazoOrgNovo)

            If nDiasRetorno < 0 Then nDiasRetorno = 0

            dTmpBase1 = dRetDtPrazoOrgNovo
            dTmp20 = dtBase
            nCentena = 0
            ' dTmp1 is the latest date on or before the base date whose day matches the start day
            ' of the acquisition period, or the last day of a month too short to have that day.
            If Day(PES.dtIniAqs) <= Day(dtBase) Then
                dTmp1 = CDate(Day(PES.dtIniAqs) & "/" & Format6(Month(dtBase), "0#") & "/" & Year(dtBase)).ToString("dd/MM/yyyy")
            Else
                dTmp1 = CDate(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(DateAdd("m", -1, dtBase)), Year(DateAdd("m", -1, dtBase))))) & "/" & Format6(Month(DateAdd("m", -1, dtBase)), "0#") & "/" & Year(DateAdd("m", -1, dtBase))).ToString("dd/MM/yyyy")
            End If
            dTmp2 = 0

            ' The loop walks periods anchored on the acquisition start day and counts each one
            ' holding at least 15 days between the base and the deadline. In the first period it
            ' counts only if fewer than 15 days had passed by the base. Example: start day 10,
            ' base 05/03/2024 and deadline 20/04/2024 give 10/02 to 09/03 with 25 days passed, so
            ' no count. Then 10/03 to 09/04 has 31 days, which counts. Then 10/04 to 20/04 has 11
            ' days, so nCentena is 1.
            Do While DateDiff("d", dTmp20, dTmpBase1) >= 0

                dTmp2 = dTmp2 + 1
                dTmp10 = DateAdd("d", -1, DateAdd("m", 1, dTmp1))
                If DateDiff("d", dTmp10, dTmpBase1) < 0 Then dTmp10 = dTmpBase1
                If dTmp2 = 1 Then
                    dTmp3 = DateDiff("d", dTmp1, dTmp20) + 1
                    If dTmp3 < 15 Then
                        dTmp3 = DateDiff("d", dTmp20, dTmp10)
                        If dTmp3 >= 15 Then
                            nCentena = nCentena + 1
                        End If
                    End If
                Else
                    dTmp3 = DateDiff("d", dTmp20, dTmp10) + 1
                    If dTmp3 >= 15 Then
                        nCentena = nCentena + 1
                    End If
                End If
                dTmp1 = DateAdd("m", 1, dTmp1)
                ' The day is capped at the month's last day, so a start day of 31 becomes 30 in a
                ' 30-day month.
                dTmp20 = CDate(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(dTmp1), Year(dTmp1)))) & "/" & Format6(Month(dTmp1), "0#") & "/" & Year(dTmp1)).ToString("dd/MM/yyyy")
                dTmp1 = dTmp20

            Loop

            dTmpBase1 = dRetDtPrazoOrgNovo
            dTmp20 = dtBase
            nProxCalc = 0
            dTmp2 = 0
            ' The same count over calendar months, with a strict test, so a deadline equal to the
            ' base counts nothing. With the example above, March has 5 days passed and 26
            ' remaining, which counts. April runs to the deadline with 20 days, which counts, so
            ' nProxCalc is 2.
            Do While DateDiff("d", dTmp20, dTmpBase1) > 0

                dTmp2 = dTmp2 + 1
                ' Dates are built as day/month/year strings and parsed back with CDate.
                dTmp1 = CDate("01/" & Format6(Month(dTmp20), "0#") & "/" & Year(dTmp20)).ToString("dd/MM/yyyy")
                dTmp3 = oDll.CR_fUltimoDiaMes(Month(dTmp20), Year(dTmp20))
                dTmp10 = CDate(dTmp3 & "/" & Format6(Month(dTmp20), "0#") & "/" & Year(dTmp20)).ToString("dd/MM/yyyy")

                If DateDiff("d", dTmp10, dTmpBase1) < 0 Then dTmp10 = dTmpBase1
                If dTmp2 = 1 Then
                    dTmp3 = DateDiff("d", dTmp1, dTmp20) + 1
                    If dTmp3 < 15 Then
                        dTmp3 = DateDiff("d", dTmp20, dTmp10)
                        If dTmp3 >= 15 Then
                            nProxCalc = nProxCalc + 1
                        End If
                    End If
                Else
                    dTmp3 = DateDiff("d", dTmp20, dTmp10) + 1
                    If dTmp3 >= 15 Then
                        nProxCalc = nProxCalc + 1
                    End If
                End If
                dTmp1 = DateAdd("m", 1, dTmp20)
                dTmp20 = CDate("01/" & Format6(Month(dTmp1), "0#") & "/" & Year(dTmp1)).ToString("dd/MM/yyyy")

            Loop

            BVR(icc3).Data = dDtUlDiaGozoFerias
            BVR(icc2).Num = nProxCalc
            BVR(icc1).Num = nCentena
            BVR(icc).Num = nDiasRetorno

        End If
' Shared exit for success, skips and both error paths.
proximo:

        If Not rs Is Nothing Then

            rs.Close()

        End If

        rs = Nothing

        Exit Sub

' Runtime errors are reported with the selector value, then execution resumes at the shared exit.
' Outputs keep whatever had been written before the error.
TrataErro:

        M_fMaqRTErro = True
        Call M_fMsgErro(Err.Number, Err.Description, CR_ERRO_CRITICO, "Comando: EstRetornoFerias " & CStr(i))

        Resume proximo

' Reached after a parameter message has already been raised, so only the error flag is set here.
ErroTrap:

        M_fMaqRTErro = True

        GoTo proximo

    End Sub

    ''' <summary>
    ''' Pops start, end, selector, type, a date and a rubric index, in that order. The date is
    ''' popped with M_s76Pop(0) and read from Data.
    ''' </summary>
    Public Function f0020A() As Double
        On Error GoTo ErroTrap

        Call M_fMsgErro(0, "", CR_ERRO_CRITICO, "")

        Dim cDtTmp As String
        Dim nInsc As Short
        Dim dCalcInic As Date
        Dim nRubrica As Short
        Dim i As Short
        Dim iType As Short
        Dim nInic As Short
        Dim nFim As Integer
        Dim cCalcFim As String
        Dim nPosRub As Short

        cDtTmp = ""

        Call M_s76Pop(1)
        nInic = CShort(M_SArg.Num)
        Call M_s76Pop(1)
        nFim = CInt(M_SArg.Num)
        Call M_s76Pop(1)
        i = CShort(M_SArg.Num)
        Call M_s76Pop(1)
        iType = CShort(M_SArg.Num)
        Call M_s76Pop(0)
        cDtTmp = M_SArg.Data
        Call M_s76Pop(1)
        nRubrica = CShort(M_SArg.Num)

        f0020A = 0

        ' A rubric without FlagTot returns 0 with no error.
        If Not BRB(nRubrica).FlagTot Then GoTo FimFunc

        If Not IsDate(cDtTmp) Then
            Call M_fMsgErro(22, "", CR_ERRO_NORMAL, "Função: Totaliza")
            GoTo ErroDt
        End If

        ' The window ends on the last day of the month. Both month and year are compared when
        ' picking the period end or the payment date.
        cCalcFim = CStr(oDll.CR_fUltimoDiaMes(Month(cDtTmp), Year(cDtTmp))) & "/" & Format6(Month(cDtTmp), "0#") & "/" & Year(cDtTmp)
        ' When type is 0 and the date shares month and year with DtFimVigOrig, the window ends on
        ' that date instead of the month's end. Other types use M_dDtPagto in the same way.
        ' Example: 10/05/2024 with DtFimVigOrig 25/05/2024 gives a window of 10/05 to 25/05.
        If Val(iType) = 0 Then
            If Month(cDtTmp) = Month(FPG.DtFimVigOrig) And Year(cDtTmp) = Year(FPG.DtFimVigOrig) Then cCalcFim = CStr(FPG.DtFimVigOrig)
        Else
            If Month(cDtTmp) = Month(M_dDtPagto) And Year(cDtTmp) = Year(M_dDtPagto) Then cCalcFim = M_dDtPagto
        End If

        ' A window reaching past M_dRTotDtFim, or starting before M_dRTotDtInic, is passed to
        ' f0020. If that sets the error flag, the result is forced to 0.
        If DateDiff("d", cCalcFim, M_dRTotDtFim) < 0 Or DateDiff("d", M_dRTotDtInic, cDtTmp) < 0 Then

            f0020A = f0020(nInic, nFim, i, iType, cDtTmp, nRubrica)

            If M_fMaqRTErro Then GoTo ErroDt

            GoTo FimFunc

        Else

            ' A payment-date total in the same month as M_dRTotDtInic is also passed to f0020.
            If Month(cDtTmp) = Month(M_dRTotDtInic) And Year(cDtTmp) = Year(M_dRTotDtInic) And Val(iType) = 1 Then

                f0020A = f0020(nInic, nFim, i, iType, cDtTmp, nRubrica)

                If M_fMaqRTErro Then GoTo ErroDt

                GoTo FimFunc

            End If

        End If

        ' Any nonzero end argument is passed to f0020, and only a zero end uses the local list
        ' walk.
        If Val(nFim) Then

            f0020A = f0020(nInic, nFim, i, iType, cDtTmp, nRubrica)

        Else
            f0020A = 0
            nInsc = BRB(nRubrica).EndTot
            ' BRTot entries for the rubric form a chain that starts at EndTot and follows Link
            ' until -1. An EndTot of -1 returns 0.
            Do While nInsc <> -1
                If Val(iType) = 0 Then
                    dCalcInic = (BRTot(nInsc).DataInic)
                Else
                    dCalcInic = (BRTot(nInsc).DataPgto)
                End If
                ' An entry is counted when its start or payment date lies from the popped date
                ' through cCalcFim, both ends inclusive. Selector 0 adds Ref, and any other value
                ' adds Vlr.
                If DateDiff("d", dCalcInic, cDtTmp) <= 0 And DateDiff("d", dCalcInic, cCalcFim) >= 0 Then
                    If Val(i) = 0 Then
                        f0020A = f0020A + BRTot(nInsc).Ref
                    Else
                        f0020A = f0020A + BRTot(nInsc).Vlr
                    End If
                End If
                nInsc = BRTot(nInsc).Link
            Loop

        End If

FimFunc:

        Exit Function

' The message is reported and execution resumes at FimFunc, so the function returns the partial
' total reached so far.
ErroTrap:

        Call M_fMsgErro(Err.Number, Err.Description, CR_ERRO_CRITICO, "Função: Totaliza")

        M_fMaqRTErro = True

        Resume FimFunc

' Date and delegation failures return 0 with the error flag set.
ErroDt:

        f0020A = 0

        M_fMaqRTErro = True

    End Function

End Module
