' Counts, for the current person, months of yearly acquisition periods that end after or before
' FPG.DtFimVig and writes the totals into BVR slots whose indices are popped from the argument
' stack. c0091 reads the first period's start from PESSOA_FIS_FUNC and walks consecutive one-year
' periods. For each period it calls fRetornaAfastRemuneradoLP, which finds a type '05' absence
' starting inside the period so the period end can be pushed past it. Whole 12-month periods and
' partial months are summed apart, and when PROGRAMACAO_LIC_PREMIO rows exist, periods paired with
' a row whose plpStatus is above 2 are skipped. Both routines query through goCnxA and on error
' set M_fMaqRTErro and report through M_fMsgErro.
Option Strict Off
Option Explicit On

Imports CRLib80
Imports ADODB
Imports System.Text
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib

    '====================================================================================================

    Sub c0091()
        On Error GoTo TrataErro

        Dim bLicencaPremioOK As Boolean
        Dim rsDado As ADODB.Recordset
        Dim iNumAvosLic As Integer
        Dim sComando As New System.Text.StringBuilder
        Dim sDataAtual As String
        Dim sIniPeriodo As String
        Dim sFimPeriodo As String
        Dim iNumMesesLP As Integer
        Dim Resulta As Integer
        Dim AfaLP As TD_AFA_LP
        Dim iDiasAfa As Integer
        Dim iContaMeses As Integer
        Dim iDiasDesconsLP As Integer
        Dim iContaAnos As Integer
        Dim sMesesLP As String
        Dim iContaPeriodos As Integer
        Dim iCodMeRefLPLanctoFinanc As Double
        Dim iMesesLP As Integer
        Dim iCodMesAvosLanctoFinanc As Double
        Dim iCodMeRefAvoLanctoFinanc As Double
        Dim iTotInden As Integer
        Dim sData As String = ""
        '
        '
        Resulta = M_fMsgErro(0, "", crEnumTipoErro.crTERMINAL, "")
        '
        Call M_s76Pop(1)    ' REMOVE COD. DO PARAMETRO 
        ' Four values are popped in a fixed order, each a BVR index: the first three receive the
        ' numeric results and the fourth receives the formatted start date. Callers must push them
        ' in the reverse order.
        iCodMesAvosLanctoFinanc = M_SArg.Num
        '
        Call M_s76Pop(1)
        iCodMeRefAvoLanctoFinanc = M_SArg.Num
        '
        Call M_s76Pop(1)
        iCodMeRefLPLanctoFinanc = M_SArg.Num
        '
        Call M_s76Pop(1)
        sData = CStr(M_SArg.Num)
        '
        BVR(CInt(sData)).Data = ""
        ' The result slots are zeroed first, so they stay 0 when the stored start date is missing
        ' or invalid and the block below is skipped.
        BVR(iCodMeRefLPLanctoFinanc).Num = 0
        BVR(iCodMeRefAvoLanctoFinanc).Num = 0
        BVR(iCodMesAvosLanctoFinanc).Num = 0
        '
        AfaLP.DataAfastamento = ""
        AfaLP.DataRetorno = ""
        AfaLP.DiasAfastados = 0
        sDataAtual = ""
        '
        sComando.Append("SELECT pffPerAquisitivoLP FROM PESSOA_FIS_FUNC")
        sComando.Append(" WHERE pffCodPessoa=" & PES.lCodPess)
        rsDado = goCnxA.Execute(sComando.ToString)
        If Not rsDado.EOF Then
            ' The formatted date goes into the BVR slot even if it later fails IsDate, but no
            ' counts are produced in that case.
            BVR(CInt(sData)).Data = Format6(("" & rsDado.Fields("pffPerAquisitivoLP").Value), "dd/mm/yyyy")
            sDataAtual = "" & rsDado.Fields("pffPerAquisitivoLP").Value
        End If
        '
        If IsDate(sDataAtual) Then
            rsDado.Close()
            sComando.Clear()
            sComando.Append("SELECT plpInicPerAquisitivo, plpFimPerAquisitivo ")
            sComando.Append(" FROM PROGRAMACAO_LIC_PREMIO ")
            sComando.Append(" WHERE plpCodPessoa=" & PES.lCodPess)
            sComando.Append(" ORDER BY plpInicPerAquisitivo ASC")
            rsDado = goCnxA.Execute(sComando.ToString)
            ' The first query only decides which branch runs: with no programming rows every
            ' period is counted, otherwise rows are paired with periods in date order.
            iContaPeriodos = 1
            sIniPeriodo = sDataAtual
            If (rsDado.EOF) Then
                ' The Or makes the loop run at least five periods even when the start is already
                ' past FPG.DtFimVig, and then keep going while the period start is before that
                ' date.
                While (CDate(sIniPeriodo) < CDate(FPG.DtFimVig)) Or iContaPeriodos < 6
                    If iContaPeriodos = 1 Then
                        ' A period ends the day before the same date a year later: start
                        ' 10/03/2020 gives end 09/03/2021. Later periods start the day after the
                        ' previous end.
                        sFimPeriodo = DateAdd("d", -1, CDate(sIniPeriodo))
                        sFimPeriodo = DateAdd("yyyy", 1, CDate(sFimPeriodo))
                    Else
                        sIniPeriodo = DateAdd("d", 1, CDate(sFimPeriodo))
                        sFimPeriodo = DateAdd("d", -1, CDate(sIniPeriodo))
                        sFimPeriodo = DateAdd("yyyy", 1, CDate(sFimPeriodo))
                    End If
                    AfaLP = fRetornaAfastRemuneradoLP(PES.lCodPess, sIniPeriodo, sFimPeriodo)
                    iDiasDesconsLP = 0
                    iDiasAfa = 0
                    iContaMeses = 0
                    ' Only an absence with a valid return date gives DiasAfastados above 0, so
                    ' periods without one keep their plain one-year end.
                    If AfaLP.DiasAfastados > 0 Then
                        ' iDiasAfa is the part of the period served before the absence, and
                        ' iContaMeses is the number of calendar-month boundaries the absence
                        ' crosses.
                        iDiasAfa = DateDiff("d", CDate(sIniPeriodo), CDate(AfaLP.DataAfastamento))
                        iContaMeses = DateDiff("m", CDate(AfaLP.DataAfastamento), CDate(AfaLP.DataRetorno))
                        For iContaAnos = 0 To iContaMeses - 1
                            sMesesLP = DateAdd("m", iContaAnos, CDate(AfaLP.DataAfastamento))
                            If Month(sMesesLP) = 2 And iContaAnos + 1 < iContaMeses Then
                                ' IsDate on 29/02 of that year is true only in leap years, so each
                                ' leap February lying inside the absence adds one day to the
                                ' extension.
                                If IsDate("29/02/" & Year(sMesesLP)) Then
                                    iDiasDesconsLP = iDiasDesconsLP + 1
                                End If
                            End If
                            If iContaAnos = iContaMeses - 1 And Month(sMesesLP) = 2 Then
                                If AfaLP.DataRetorno = "29/02" & Year(AfaLP.DataRetorno) Then
                                    iDiasDesconsLP = iDiasDesconsLP + 1
                                End If
                            End If
                        Next
                        ' The end becomes the return date plus the days of the year not yet
                        ' served: a period starting 01/01 with an absence from 01/04 to 01/07 has
                        ' iDiasAfa 90, so the end is 01/07 plus 274 days.
                        sFimPeriodo = DateAdd("d", 365 - iDiasAfa - 1 + iDiasDesconsLP, CDate(AfaLP.DataRetorno))
                    End If
                    ' DateDiff with "yyyy" counts calendar-year boundaries only, so any period
                    ' ending in an earlier calendar year than FPG.DtFimVig counts as a full 12
                    ' months.
                    If DateDiff("yyyy", CDate(sFimPeriodo), CDate(FPG.DtFimVig)) > 0 Then
                        iNumMesesLP = 12
                    Else
                        ' Partial months are whole months from period start to FPG.DtFimVig, one
                        ' less when the start day is later in the month: 10/03 to 05/08 gives 5,
                        ' then 4.
                        iNumMesesLP = DateDiff("m", CDate(sIniPeriodo), CDate(FPG.DtFimVig))
                        If Day(sIniPeriodo) > Day(FPG.DtFimVig) Then iNumMesesLP = iNumMesesLP - 1
                        If iNumMesesLP < 0 Then iNumMesesLP = 0
                        ' Months spent absent are taken off, and the result is capped at 12.
                        If iContaMeses > 0 Then iNumMesesLP = iNumMesesLP - iContaMeses
                        If iNumMesesLP > 12 Then iNumMesesLP = 12
                    End If
                    '
                    If iNumMesesLP = 12 Then
                        iMesesLP = iMesesLP + 12
                    ElseIf iNumMesesLP < 12 Then
                        iNumAvosLic = iNumAvosLic + iNumMesesLP
                    End If
                    '
                    iContaPeriodos = iContaPeriodos + 1
                End While
            Else
                rsDado.Close()
                sComando.Clear()
                sComando.Append("SELECT * ")
                sComando.Append(" FROM PROGRAMACAO_LIC_PREMIO ")
                sComando.Append(" WHERE plpCodPessoa=" & PES.lCodPess)
                ' Rows are re-read from the first period's start on, so the cursor's Nth row is
                ' paired with the Nth period by position, not by matching dates.
                sComando.Append(" AND plpInicPerAquisitivo >= " & oDll.CR_fFormatData(CType(sIniPeriodo, Date), M_iClasseBD))
                sComando.Append(" ORDER BY plpInicPerAquisitivo ASC")
                rsDado = goCnxA.Execute(sComando.ToString)
                iContaPeriodos = 1
                Do While (CDate(sIniPeriodo) < CDate(FPG.DtFimVig)) Or iContaPeriodos < 6
                    If iContaPeriodos = 1 Then
                        sFimPeriodo = DateAdd("d", -1, CDate(sIniPeriodo))
                        sFimPeriodo = DateAdd("yyyy", 1, CDate(sFimPeriodo))
                    Else
                        sIniPeriodo = DateAdd("d", 1, CDate(sFimPeriodo))
                        sFimPeriodo = DateAdd("d", -1, CDate(sIniPeriodo))
                        sFimPeriodo = DateAdd("yyyy", 1, CDate(sFimPeriodo))
                    End If
                    AfaLP = fRetornaAfastRemuneradoLP(PES.lCodPess, sIniPeriodo, sFimPeriodo)
                    iDiasDesconsLP = 0
                    iDiasAfa = 0
                    iContaMeses = 0
                    If AfaLP.DiasAfastados > 0 Then
                        iDiasAfa = DateDiff("d", CDate(sIniPeriodo), CDate(AfaLP.DataAfastamento))
                        iContaMeses = DateDiff("m", CDate(AfaLP.DataAfastamento), CDate(AfaLP.DataRetorno))
                        For iContaAnos = 0 To iContaMeses - 1
                            sMesesLP = DateAdd("m", iContaAnos, CDate(AfaLP.DataAfastamento))
                            If Month(sMesesLP) = 2 And iContaAnos + 1 < iContaMeses Then
                                If IsDate("29/02/" & Year(sMesesLP)) Then
                                    iDiasDesconsLP = iDiasDesconsLP + 1
                                End If
                            End If
                            If iContaAnos = iContaMeses - 1 And Month(sMesesLP) = 2 Then
                                If AfaLP.DataRetorno = "29/02" & Year(AfaLP.DataRetorno) Then
                                    iDiasDesconsLP = iDiasDesconsLP + 1
                                End If
                            End If
                        Next
                        sFimPeriodo = DateAdd("d", 365 - iDiasAfa - 1 + iDiasDesconsLP, CDate(AfaLP.DataRetorno))
                    End If
                    '
                    If DateDiff("yyyy", CDate(sFimPeriodo), CDate(FPG.DtFimVig)) <= 0 Then
                        iNumMesesLP = DateDiff("m", CDate(sIniPeriodo), CDate(FPG.DtFimVig))
                        If Day(sIniPeriodo) > Day(FPG.DtFimVig) Then iNumMesesLP = iNumMesesLP - 1
                        If iNumMesesLP < 0 Then iNumMesesLP = 0
                        If iNumMesesLP > 12 Then iNumMesesLP = 12
                        If iContaMeses > 0 Then iNumMesesLP = iNumMesesLP - iContaMeses
                    Else
                        iNumMesesLP = 12
                    End If
                    '
                    If Not rsDado.EOF Then
                        bLicencaPremioOK = True
                        If rsDado.Fields("plpStatus").Value <= 2 Then
                            bLicencaPremioOK = False
                        End If
                    Else
                        bLicencaPremioOK = False
                    End If
                    '
                    If bLicencaPremioOK = False Then
                        If iNumMesesLP = 12 Then
                            iMesesLP = iMesesLP + 12
                        Else
                            iNumAvosLic = iNumAvosLic + iNumMesesLP
                        End If
                    End If
                    '
                    sIniPeriodo = DateAdd("yyyy", 1, CDate(sIniPeriodo)) & ""
                    ' The cursor advances once per period, so after the rows run out every later
                    ' period counts as having no row.
                    If Not rsDado.EOF Then rsDado.MoveNext()
                    iContaPeriodos = iContaPeriodos + 1
                Loop
                '
            End If
            '
            '===
            iTotInden = 0
            ' The indemnity figure is set only when DiasAviso is non-zero and AvInden is 1. For
            ' example, 60 days falls in 45..74 and gives 2, and 90 days gives 3.
            If RSC.DiasAviso <> 0 Then
                If RSC.AvInden = 1 Then
                    If RSC.DiasAviso < 45 Then
                        iTotInden = 1
                    End If
                    If RSC.DiasAviso >= 45 And RSC.DiasAviso < 75 Then
                        iTotInden = 2
                    End If
                    If RSC.DiasAviso >= 75 Then
                        iTotInden = 3
                    End If
                End If
            End If
            '
            BVR(iCodMeRefLPLanctoFinanc).Num = iNumAvosLic
            BVR(iCodMeRefAvoLanctoFinanc).Num = iMesesLP
            BVR(iCodMesAvosLanctoFinanc).Num = iTotInden
        End If
        '
Finaliza:
        ' The state check covers the path where the stored date was invalid and the first
        ' recordset is still open, and the path where an error left it closed or unset.
        If Not rsDado Is Nothing AndAlso rsDado.State = ADODB.ObjectStateEnum.adStateOpen Then rsDado.Close()
        rsDado = Nothing
        Exit Sub
        '
TrataErro:
        ' Errors set the shared failure flag and are reported under the name
        ' BuscaAvosLicencaPremio, then cleanup runs. Results already written to BVR stay as they
        ' were.
        M_fMaqRTErro = True
        Resulta = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crTERMINAL, "BuscaAvosLicencaPremio")
        Resume Finaliza
        '
    End Sub
    '
    '   Criacao da funcao para fazer a busca dos afastamentos de Licenca-Premio obtidos pelas empresas a partir de 1998
    Private Function fRetornaAfastRemuneradoLP(ByVal pCodPessoa As Long, ByVal pIniPeriodo As String, ByVal pFimPeriodo As String) As TD_AFA_LP
        ' Returns the latest type '05' absence that starts within [pIniPeriodo, pFimPeriodo] for
        ' the person. It returns empty dates and 0 days when there is none or its return date is
        ' null or not a date.
        On Error GoTo TrataErro
        '
        Dim sComando As New System.Text.StringBuilder
        Dim rsHist As ADODB.Recordset
        Dim RetTipo As TD_AFA_LP
        '
        RetTipo.DataAfastamento = ""
        RetTipo.DataRetorno = ""
        RetTipo.DiasAfastados = 0
        '
        sComando.Append("SELECT * ")
        sComando.Append(" FROM HIST_AFASTAMENTO ")
        sComando.Append(" WHERE hafCodPessoa = " & pCodPessoa)
        ' Both bounds are inclusive and apply to the start date only, so an absence that begins
        ' inside the period but returns after its end is still found.
        sComando.Append(" AND hafDataInicioAfast >= " & oDll.CR_fFormatData(pIniPeriodo, M_iClasseBD))
        sComando.Append(" AND hafDataInicioAfast <= " & oDll.CR_fFormatData(pFimPeriodo, M_iClasseBD))
        sComando.Append(" AND hafTipoAfastamento = '05' ")
        ' Descending order makes the first row the most recent start in the period, and only that
        ' row is used.
        sComando.Append(" ORDER BY hafDataInicioAfast DESC")
        rsHist = goCnxA.Execute(sComando.ToString)
        If Not rsHist.EOF Then
            If Not IsDBNull(rsHist.Fields("hafDataRetorno").Value) Then
                If IsDate(rsHist.Fields("hafDataRetorno").Value) Then
                    RetTipo.DataAfastamento = "" & rsHist.Fields("hafDataInicioAfast").Value
                    RetTipo.DataRetorno = "" & rsHist.Fields("hafDataRetorno").Value
                    ' DiasAfastados is counted from start to return without the return day, so
                    ' leaving 01/04 and returning 01/07 gives 91.
                    RetTipo.DiasAfastados = DateDiff("d", CDate(rsHist.Fields("hafDataInicioAfast").Value), CDate(rsHist.Fields("hafDataRetorno").Value))
                End If
            End If
        End If
        fRetornaAfastRemuneradoLP = RetTipo
        '
        '
Finaliza:
        ' The Nothing check matters when Execute fails and no recordset was assigned before the
        ' jump to the error handler.
        If Not rsHist Is Nothing Then rsHist.Close()
        rsHist = Nothing
        Exit Function
        '
TrataErro:
        ' On error the function falls through to cleanup without setting its result, so the caller
        ' gets a default TD_AFA_LP.
        M_fMaqRTErro = True
        Call M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crTERMINAL, "fRetornaAfastRemuneradoLP")
        Resume Finaliza
        Resume
    End Function

End Module
