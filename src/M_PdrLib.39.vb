' Two routines work out employment-law counts for the current person. Each pops its arguments from
' the shared argument stack through M_s76Pop/M_SArg and clears the BVR slots named by those
' arguments. It then queries the database through goCnxA and writes its results into those slots.
' The first reads the latest CIPA stability end date after the protected start and counts days and
' months up to it. The second adds up absence days of one code inside the original period
' FPG.DtIniVigOrig–FPG.DtFimVigOrig. On any error, each sets M_fMaqRTErro, reports the error and
' still closes its recordset.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VBLibrary
Partial Module M_PdrLib

    ''' <summary>
    ''' Computes the CIPA stability left after termination: the day count, the periods anchored on
    ''' the acquisition day, and the calendar months. A period or month counts only if it holds at
    ''' least 15 days. When no qualifying stability row exists, all four output slots keep their
    ''' cleared values.
    ''' </summary>
    Public Sub c0072()

        On Error GoTo TrataErro1

        Dim iAuxDias As Short
        Dim iAuxTempo As Short
        'Object usado/adaptado de rotinas anterioes onde eram retornadas datas

        Call M_fMsgErro(0, "", 0, "")
        Dim oAuxRs As ADODB.Recordset
        Dim i As Short
        Dim iAuxJ As Short
        Dim iAuxNr As Short
        Dim iAuxNe As Short
        Dim iAuxNm As Short
        Dim sAuxSql As New System.Text.StringBuilder
        Dim oAuxIniEst As Object
        Dim oAuxFimEst As Object
        Dim oAuxIniVig As Object
        Dim iAuxMes As Short
        Dim oAuxRefVig As Object
        Dim oAuxFimVig As Object
        Dim iAuxDiasMes As Short
        'Coloca os valores nas variáveis locais
        Call M_s76Pop(1)
        ' Arguments come off the stack in reverse order: the month slot first, then the slot for
        ' the calendar-month count, the anchored-period count and the day count.
        iAuxNm = M_SArg.Num
        Call M_s76Pop(1)
        iAuxNe = M_SArg.Num
        Call M_s76Pop(1)
        iAuxNr = M_SArg.Num
        Call M_s76Pop(1)
        iAuxJ = M_SArg.Num

        'Inicializa as variáveis de retorno da rotina
        BVR(iAuxNm).Data = ""
        BVR(iAuxNe).Num = 0
        BVR(iAuxNr).Num = 0
        BVR(iAuxJ).Num = 0

        ' The protected start is chosen in this order: the paid notice end (dtIniAvi + DiasAviso −
        ' 1), the worked notice end (dtFimAvi), or the termination date when there is no notice.
        If RSC.DiasAviso <> 0 Then
            If RSC.AvInden = 1 Then                 ' COM AVISO PREVIO INDENIZADO
                oAuxIniEst = DateAdd("d", RSC.DiasAviso - 1, RSC.dtIniAvi)
            Else
                'com Aviso Não Indentizado
                oAuxIniEst = RSC.dtFimAvi
            End If
        Else
            'Sem Aviso Prévio
            oAuxIniEst = RSC.dtResc
        End If

        'Verifica se há estabilidade e se há quantos dias estes estão estabilidadeados 
        sAuxSql.Append("SELECT cipDataFimEstabilidade FROM SAU_CIPA_MEMBRO")
        ' The ORDER BY DESC puts the latest stability end first, and only that first row is used.
        sAuxSql.Append(" WHERE cipCodPessoa = " & PES.lCodPess)
        sAuxSql.Append(" AND cipCodEmpresa = '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        sAuxSql.Append(" AND cipDataFimEstabilidade is not Null")
        sAuxSql.Append(" AND cipDataFimEstabilidade >" & oDll.CR_FormatData(oAuxIniEst, M_iClasseBD))
        sAuxSql.Append(" ORDER BY cipDataFimEstabilidade DESC")
        oAuxRs = goCnxA.Execute(sAuxSql.ToString, , 0)
        If Not oAuxRs.EOF Then
            If Not IsDBNull(oAuxRs.Fields("cipDataFimEstabilidade").Value) Then
                iAuxDias = DateDiff("d", oAuxIniEst, oAuxRs.Fields("cipDataFimEstabilidade").Value)
                ' A negative day count is clamped to 0. The two loops below still run from the
                ' same dates.
                If iAuxDias < 0 Then
                    iAuxDias = 0
                End If
            End If

            oAuxFimEst = oAuxRs.Fields("cipDataFimEstabilidade").Value
            oAuxIniVig = oAuxIniEst
            iAuxTempo = 0
            ' The anchor date keeps the day of PES.dtIniAqs. It is placed in the start's month if
            ' that day has already passed, otherwise in the previous month, clamped to that
            ' month's last day. Example: anchor day 31, start 15/03/2024 gives 29/02/2024.
            If Day(PES.dtIniAqs) <= Day(oAuxIniEst) Then
                oAuxRefVig = CDate(Day(PES.dtIniAqs) & "/" & VB6Methods.Format6(Month(oAuxIniEst), "0#", 0, 0) & "/" & Year(oAuxIniEst)).ToString("dd/MM/yyyy")
            Else
                'pelo menos inicia um contador de mes incompleto
                oAuxRefVig = CDate(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(DateAdd("m", -1, oAuxIniEst)), Year(DateAdd("m", -1, oAuxIniEst))))) & Chr(47) & VB6Methods.Format6(Month(DateAdd("m", -1, oAuxIniEst)), "0#", 0, 0) & Chr(47) & Year(DateAdd("m", -1, oAuxIniEst))).ToString("dd/MM/yyyy")
            End If
            i = 0
            ' Each pass covers one anchored period ending the day before the next anchor, cut at
            ' the stability end. Example: anchor day 10, start 12/03, end 20/05 gives 12/03–09/04,
            ' 10/04–09/05 and 10/05–20/05, so iAuxTempo is 2.
            Do While (DateDiff("d", oAuxIniVig, oAuxFimEst)) >= 0
                i = i + 1
                oAuxFimVig = DateAdd("d", -1, DateAdd("m", 1, oAuxRefVig))
                If DateDiff("d", oAuxFimVig, oAuxFimEst) < 0 Then
                    oAuxFimVig = oAuxFimEst
                End If

                ' The first partial period counts only if fewer than 15 days passed since the
                ' anchor and at least 15 days (exclusive count) remain in it.
                If i = 1 Then
                    iAuxDiasMes = DateDiff("d", oAuxRefVig, oAuxIniVig) + 1
                    If iAuxDiasMes < 15 Then
                        iAuxDiasMes = DateDiff("d", oAuxIniVig, oAuxFimVig)
                        If iAuxDiasMes >= 15 Then iAuxTempo = iAuxTempo + 1
                    End If
                Else
                    iAuxDiasMes = DateDiff("d", oAuxIniVig, oAuxFimVig) + 1
                    If iAuxDiasMes >= 15 Then iAuxTempo = iAuxTempo + 1
                End If
                oAuxRefVig = DateAdd("m", 1, oAuxRefVig)
                ' Dates are built as day/month/year text for CDate. An anchor day missing from the
                ' next month, such as 31 in April, is moved to that month's last day.
                oAuxIniVig = CDate(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(oAuxRefVig), Year(oAuxRefVig)))) & Chr(47) & VB6Methods.Format6(Month(oAuxRefVig), "0#", 0, 0) & Chr(47) & Year(oAuxRefVig)).ToString("dd/MM/yyyy")
                oAuxRefVig = oAuxIniVig
            Loop
            'contador de meses
            oAuxFimEst = oAuxRs.Fields("cipDataFimEstabilidade").Value
            oAuxIniVig = oAuxIniEst
            iAuxMes = 0
            i = 0
            ' This is the same rule on calendar months. The strict > means a start equal to the
            ' end runs no pass. Example: start 20/03, end 10/05 gives March with 20 elapsed days
            ' (skipped), April with 30 days (counted) and 10/05 with 10 days, so iAuxMes is 1.
            Do While (DateDiff("d", oAuxIniVig, oAuxFimEst)) > 0
                i = i + 1
                oAuxRefVig = CDate("01" & Chr(47) & VB6Methods.Format6(Month(oAuxIniVig), "0#", 0, 0) & Chr(47) & Year(oAuxIniVig)).ToString("dd/MM/yyyy")
                iAuxDiasMes = oDll.CR_fUltimoDiaMes(Month(oAuxIniVig), Year(oAuxIniVig))
                oAuxFimVig = CDate(iAuxDiasMes & Chr(47) & VB6Methods.Format6(Month(oAuxIniVig), "0#", 0, 0) & Chr(47) & Year(oAuxIniVig)).ToString("dd/MM/yyyy")
                If DateDiff("d", oAuxFimVig, oAuxFimEst) < 0 Then
                    oAuxFimVig = oAuxFimEst
                End If

                If i = 1 Then
                    iAuxDiasMes = DateDiff("d", oAuxRefVig, oAuxIniVig) + 1
                    If iAuxDiasMes < 15 Then
                        iAuxDiasMes = DateDiff("d", oAuxIniVig, oAuxFimVig)
                        If iAuxDiasMes >= 15 Then iAuxMes = iAuxMes + 1
                    End If
                Else
                    iAuxDiasMes = DateDiff("d", oAuxIniVig, oAuxFimVig) + 1
                    If iAuxDiasMes >= 15 Then iAuxMes = iAuxMes + 1
                End If
                oAuxRefVig = DateAdd("m", 1, oAuxIniVig)
                oAuxIniVig = CDate("01" & Chr(47) & VB6Methods.Format6(Month(oAuxRefVig), "0#", 0, 0) & Chr(47) & Year(oAuxRefVig)).ToString("dd/MM/yyyy")
            Loop
            ' Outputs are the stability end date, the calendar-month count, the anchored-period
            ' count and the day count.
            BVR(iAuxNm).Data = oAuxRs.Fields("cipDataFimEstabilidade").Value
            BVR(iAuxNe).Num = iAuxMes
            BVR(iAuxNr).Num = iAuxTempo
            BVR(iAuxJ).Num = iAuxDias
        End If

TrataErro:
        If Not oAuxRs Is Nothing Then oAuxRs.Close()
        oAuxRs = Nothing

        Exit Sub

' Errors are flagged and reported, then execution resumes at TrataErro so the recordset is still
' closed.
TrataErro1:
        M_fMaqRTErro = True
        Call M_fMsgErro(Err.Number, Err.Description, 0, "Comando: EstCIPA ")
        Resume TrataErro
    End Sub
    ''' <summary>
    ''' Adds up the days of one absence code that fall inside the original period and returns the
    ''' total with the start of the last matching absence. Both stay cleared when no absence
    ''' matches.
    ''' </summary>
    Public Sub c0073()

        On Error GoTo TrataErro1

        Call M_fMsgErro(0, "", 0, "")
        Dim oAuxRs As ADODB.Recordset
        Dim sAuxCodAfast As String = ""
        Dim oAuxEstagioAfast As ADODB.Field
        Dim oAuxContador As Double
        Dim iAuxNc As Short
        Dim sAuxSql As New System.Text.StringBuilder
        Dim oAuxFimVig As Object
        Dim oAuxIniVig As Object
        Dim iAuxDtIni As Short
        Dim oAuxDtFim As ADODB.Field
        Dim oAuxDt As Object

        'Coloca os valores nas variáveis locais
        Call M_s76Pop(1)
        ' Pop order is the count slot, then the date slot, then the absence code as a string
        ' (M_s76Pop(2)).
        iAuxNc = M_SArg.Num
        Call M_s76Pop(1)
        iAuxDtIni = M_SArg.Num
        Call M_s76Pop(2)
        sAuxCodAfast = M_SArg.Str

        'Inicializa as variáveis de retorno da rotina
        BVR(iAuxNc).Num = 0
        BVR(iAuxDtIni).Data = ""

        'Busca os afastamentos no hist_afastamentos
        sAuxSql.Append("SELECT hafDataInicioAfast, hafDataRetorno")
        sAuxSql.Append(" FROM HIST_AFASTAMENTO")
        sAuxSql.Append(" WHERE hafCodPessoa=" & PES.lCodPess)
        sAuxSql.Append(" AND hafCodAfastREMAG = '" & Replace(sAuxCodAfast, "'", "''") & "'")
        ' The filter keeps absences overlapping the period: they start by its end and either have
        ' no return date or return on or after its start.
        sAuxSql.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(FPG.DtFimVigOrig, M_iClasseBD))
        sAuxSql.Append(" AND (hafDataRetorno is Null or hafDataRetorno >=" & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD) & ")")
        sAuxSql.Append(" ORDER BY hafDataInicioAfast ASC")
        oAuxRs = goCnxA.Execute(sAuxSql.ToString, , 0)

        ' These Field objects are bound once and show the current row's values as MoveNext
        ' advances.
        oAuxEstagioAfast = oAuxRs.Fields(0)
        oAuxDtFim = oAuxRs.Fields(1)
        If Not oAuxRs.EOF Then
            Do While Not oAuxRs.EOF
                ' Each absence is clipped to the period. Example: with period 01/03–31/03, an
                ' absence 25/02–05/03 gives 5 days and an open one from 20/03 gives 12, for a
                ' total of 17.
                If DateDiff("d", FPG.DtIniVigOrig, oAuxEstagioAfast.Value) < 0 Then
                    oAuxIniVig = FPG.DtIniVigOrig
                Else
                    oAuxIniVig = oAuxEstagioAfast.Value
                End If
                If IsDBNull(oAuxDtFim.Value) Then
                    oAuxFimVig = FPG.DtFimVigOrig
                ElseIf DateDiff("d", oAuxDtFim.Value, FPG.DtFimVigOrig) < 0 Then
                    oAuxFimVig = FPG.DtFimVigOrig
                Else
                    oAuxFimVig = oAuxDtFim.Value
                End If
                ' The +1 counts both ends, so the return date itself counts as an absence day.
                oAuxContador = oAuxContador + DateDiff("d", oAuxIniVig, oAuxFimVig) + 1
                ' Rows are in ascending start order, so after the loop this holds the latest
                ' absence start.
                oAuxDt = oAuxEstagioAfast.Value
                'mover o registro do recordset
                oAuxRs.MoveNext()
                'dar uma chance ao Sistema Operacional de processar outros eventos
                System.Windows.Forms.Application.DoEvents()
            Loop
            BVR(iAuxNc).Num = oAuxContador
            BVR(iAuxDtIni).Data = oAuxDt
        End If

TrataErro:
        If Not oAuxRs Is Nothing Then oAuxRs.Close()
        oAuxRs = Nothing

        Exit Sub

TrataErro1:

        M_fMaqRTErro = True
        Call M_fMsgErro(Err.Number, Err.Description, 0, "Comando: SalMatAdoção ")
        Resume TrataErro
    End Sub
End Module
