' Runs payroll-engine commands that pop their arguments from a shared argument stack, read or
' change payroll tables through goCnxA, and hand results back in BVR slots or as return values.
' Each M_s76Pop call is followed by a read of M_SArg: mode 1 reads Num, mode 2 reads Str and mode
' 0 reads Data, so every routine must pop in the order its caller pushed. Each routine first
' resets the error state with M_fMsgErro(0), and on failure reports through M_fMsgErro and sets
' M_fMaqRTErro for the caller to check. BuscaCache and BuscaAcm pick between an in-memory linked
' list of totals, bounded by M_dRTotDtInic and M_dRTotDtFim, and a database query or f0014.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Text
Imports CRLib80

Partial Module M_PdrLib

    ''' <summary>
    ''' Splits a popped total equally across the dependant rows of rubric BRD(56).Num in
    ''' FICHAFINANC_DETALHE_BENEF for the current person and payroll, giving the remainder to the
    ''' last row. A zero total deletes those rows instead. The labels act as a subroutine:
    ''' proDependente pushes a marker, proelemento writes one update and pops the marker to choose
    ''' where control goes next.
    ''' </summary>
    Public Sub CalcRatBenef()
        Dim rs As ADODB.Recordset
        ' Return markers for proelemento: 2 means add dtValor to dtAcumulado before moving on, and
        ' 1, pushed only for the last row, skips the accumulation.
        Dim pilha As New Stack(Of Integer)
        On Error GoTo TrataErro
        Dim sCmdSql As New StringBuilder
        Dim strSQL As New StringBuilder
        Call M_fMsgErro(0)
        Call M_s76Pop(1)
        Dim i As Short
        Dim icont As Short
        Dim dtValor As Double
        Dim dtAcumulado As Double
        'Rubrica de Empresa usa para ratear (Total)
        Dim dtTotalMovViag As Double = M_SArg.Num
        If Not IsNumeric(dtTotalMovViag) Then
            dtTotalMovViag = 0
        End If

        ' A zero total removes the dependant rows rather than updating them to zero, then leaves
        ' through the cleanup label.
        If dtTotalMovViag = 0 Then
            strSQL.Clear()
            strSQL.Append("DELETE FROM FICHAFINANC_DETALHE_BENEF")
            strSQL.Append(" WHERE finCodPessoa=" & PES.lCodPess)
            strSQL.Append(" AND finTipoFolha='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
            strSQL.Append(" AND finTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
            strSQL.Append(" AND finDataCompet=" & FPG.Competencia)
            strSQL.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
            strSQL.Append(" AND finCaracFolha=" & FPG.FolhaComplem)
            strSQL.Append(" AND finCodigoRubrica = " & BRD(56).Num)
            goCnxA.Execute(strSQL.ToString)
            GoTo fimRotina
        End If

        strSQL.Clear()
        strSQL.Append("SELECT * FROM FICHAFINANC_DETALHE_BENEF")
        strSQL.Append(" WHERE ")
        strSQL.Append(" finCodPessoa = " & PES.lCodPess)
        strSQL.Append(" AND finTipoFolha ='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
        strSQL.Append(" AND finTipoFolhaSecund ='" & Replace(FPG.CodFolha, "'", "''") & "'")
        strSQL.Append(" AND finDataCompet = " & FPG.Competencia)
        strSQL.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        strSQL.Append(" AND finCaracFolha = " & FPG.FolhaComplem)
        strSQL.Append(" AND finCodigoRubrica = " & BRD(56).Num)
        strSQL.Append(" ORDER BY finNroDependente ASC")

        ' This first read only counts the rows by walking them to EOF, so the same query is run
        ' again below for the pass that updates them.
        rs = goCnxA.Execute(strSQL.ToString, , 0)

        If rs.EOF Then
            GoTo fimRotina
        End If

        ' icont is at least 1 here because the EOF check above already exited on an empty result,
        ' so the division below never divides by zero.
        icont = 0
        Do While Not rs.EOF
            icont = icont + 1
            rs.MoveNext()
        Loop

        'Ajustar campo valor
        dtValor = oDll.CR_fTrunca(dtTotalMovViag / icont, 2)

        rs.Close()
        rs = Nothing
        rs = goCnxA.Execute(strSQL.ToString, , 0)

        i = 0
        dtAcumulado = 0
        ' Enters the loop at its EOF test, so the first row is handled through proDependente like
        ' every later one.
        GoTo TrataProximo

proDependente:
        i = i + 1
        ' The last row takes the total minus what the earlier rows received: with the example
        ' above, 100.00 - 66.66 = 33.34, so the parts add up exactly to the total.
        If i = icont Then
            dtValor = oDll.CR_fTrunca(dtTotalMovViag - dtAcumulado, 2)
            pilha.Push(1)
        Else
            pilha.Push(2)
        End If
        GoTo proelemento

' Reached only through marker 2, so the last row's remainder is never added to dtAcumulado.
TrataDtValor:
        dtAcumulado = dtAcumulado + dtValor
TrataPilha:
        rs.MoveNext()
TrataProximo:
        If Not rs.EOF Then GoTo proDependente

        ' When M_iClasseBD is 2, the updates were batched in sCmdSql during the loop and are sent
        ' here in a single Execute.
        If sCmdSql.Length > 0 Then
            goCnxA.Execute(sCmdSql.ToString)
        End If

fimRotina:
        ' rs is still Nothing if an error occurs before the first Execute, so the close is
        ' guarded.
        If Not rs Is Nothing Then
            rs.Close()
        End If
        rs = Nothing
        Exit Sub

TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CR_MsgCritico, "Comando: CalcRatBenef")
        M_fMaqRTErro = True
        Resume fimRotina

' Reached only by GoTo from proDependente. It updates the current row, identified by
' finNroDependente together with the same key filter the SELECT used.
proelemento:
        strSQL.Clear()
        strSQL.Append("UPDATE FICHAFINANC_DETALHE_BENEF SET ")
        strSQL.Append("finValorMonetario = " & oDll.CR_DesformatVlr(dtValor))
        strSQL.Append(" WHERE ")
        strSQL.Append(" finCodPessoa = " & PES.lCodPess)
        strSQL.Append(" AND finNroDependente = " & rs.Fields("finNroDependente").Value)
        strSQL.Append(" AND finTipoFolha ='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
        strSQL.Append(" AND finTipoFolhaSecund ='" & Replace(FPG.CodFolha, "'", "''") & "'")
        strSQL.Append(" AND finDataCompet = " & FPG.Competencia)
        strSQL.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        strSQL.Append(" AND finCaracFolha = " & FPG.FolhaComplem)
        strSQL.Append(" AND finCodigoRubrica = " & BRD(56).Num)

        ' For database class 2, each statement is appended with a ";" and a line break and runs
        ' after the loop. For other classes each update runs at once.
        If (M_iClasseBD = 2) Then
            sCmdSql.AppendLine(strSQL.ToString & ";")
        Else
            goCnxA.Execute(strSQL.ToString)
        End If

        ' With no return marker on the stack, raising error 3 sends control to TrataErro instead
        ' of falling off the end of the routine.
        If pilha.Count = 0 Then Err.Raise(3)

        Select Case pilha.Pop
            Case 1 : GoTo TrataPilha
            Case 2 : GoTo TrataDtValor
        End Select
    End Sub

    'Comando: Busca Status (ID:1654)
    Public Sub BuscaStatus()
        ' Copies the numeric, date and string values of one PESSOA_STATUS row for the person into
        ' BVR slots. It pops the string slot, the date slot, the numeric slot and then the
        ' parameter number. A slot index below 0 means that output is not wanted.
        Dim rs As ADODB.Recordset
        Dim strSQL As String

        On Error GoTo TrataErro
        Call M_fMsgErro(0)
        Call M_s76Pop(1)
        Dim sOrgCodStr As Short
        sOrgCodStr = M_SArg.Num   'Destino do resultado STR
        Call M_s76Pop(1)
        Dim sOrgCodData As Short
        sOrgCodData = M_SArg.Num  'Destino do resultado DATA
        Call M_s76Pop(1)
        Dim iDestinoResultado As Short
        iDestinoResultado = M_SArg.Num
        Call M_s76Pop(1)
        Dim rubDestino As Short
        rubDestino = M_SArg.Num

        'Initialise variable
        If iDestinoResultado > -1 Then
            ' Resetting the wanted slots before the query means a missing row leaves 0 or an empty
            ' string, not values from an earlier call.
            BVR(iDestinoResultado).Num = 0
        End If

        If sOrgCodData > -1 Then
            BVR(sOrgCodData).Data = ""
        End If

        If sOrgCodStr > -1 Then
            BVR(sOrgCodStr).Str = ""
        End If

        strSQL = "SELECT * FROM PESSOA_STATUS " & _
         "WHERE pstCodPessoa=" & PES.lCodPess & " AND " & _
                 "pstNroParametro=" & rubDestino

        rs = goCnxA.Execute(strSQL, , 0)

        ' Only the first row read is used, and the query has no ORDER BY, so if several rows
        ' match, which one is used is not fixed.
        If Not rs.EOF Then
            If iDestinoResultado > -1 Then
                BVR(iDestinoResultado).Num = oDll.CR_fFormataValor(rs.Fields("pstValorNumerico").Value)
            End If

            If sOrgCodData > -1 Then
                ' Prefixing "" turns a Null field into an empty string before it is formatted as
                ' dd/mm/yyyy.
                BVR(sOrgCodData).Data = VBLibrary.VB6Methods.Format6("" & rs.Fields("pstValorData").Value, "dd/mm/yyyy", 0, 0)
            End If

            If sOrgCodStr > -1 Then
                BVR(sOrgCodStr).Str = "" & rs.Fields("pstValorString").Value
            End If
        End If

' Reached both by falling through and by Resume from TrataErro, so the recordset is closed on both
' paths.
trata_Retorno:
        If Not rs Is Nothing Then
            rs.Close()
        End If
        rs = Nothing  'Liberação do objeto do bloco de memória

        Exit Sub

TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CR_MsgCritico, "Comando: BuscaStatus")
        M_fMaqRTErro = True
        Resume trata_Retorno
    End Sub

    '----------------------------------------------------------------
    Public Function DataUltimoDissidio() As Object
        '----------------------------------------------------------------
        'Retornar a data do último dissídio

        On Error GoTo TrataErro
        ' Returns sinDataDissidio for the person's union code. When no union row exists, or the
        ' stored value is not a date, it reports warning 1003, returns "" and sets M_fMaqRTErro.
        Call M_fMsgErro(0)

        Dim rs As Recordset
        Dim strSQL As New StringBuilder

        'Effective query
        strSQL.Append("SELECT sinDataDissidio FROM SINDICATO")
        strSQL.Append(" WHERE sinCodSindicato ='" & Replace(PES.sCodSindicato, "'", "''") & "'")
        rs = goCnxA.Execute(strSQL.ToString, , 0)

        If Not (rs.EOF) Then
            If Not (IsDate(rs.Fields("sinDataDissidio").Value)) Then
                Call M_fMsgErro(1003, "A data do último dissídio não é válida! (Sind.: " & PES.sCodSindicato & ")", CRLib80.crEnumTipoErro.CR_MsgAviso, "Função: DataUltimoDissidio")
                GoTo TrataFalha
            End If
            ' The field value is returned as stored; it is not converted with CDate.
            DataUltimoDissidio = rs.Fields("sinDataDissidio").Value
        Else
            Call M_fMsgErro(1003, "Sindicato inexistente! (Sind.: " & PES.sCodSindicato & ")", CRLib80.crEnumTipoErro.CR_MsgAviso, "Função: DataUltimoDissidio")
            GoTo TrataFalha
        End If

trataExecucao:
        If Not rs Is Nothing Then
            rs.Close()
        End If
        rs = Nothing
        Exit Function

TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CR_MsgCritico, "Função: DataUltimoDissidio")
        DataUltimoDissidio = ""
        M_fMaqRTErro = True
        Resume trataExecucao

' Handles the expected failures whose warning was already reported, so it uses GoTo rather than
' Resume because no error is active.
TrataFalha:
        DataUltimoDissidio = ""
        M_fMaqRTErro = True
        GoTo trataExecucao
    End Function

    '---------------------------------------------------------------------
    Public Function NroPontosBeneficio() As Short
        '---------------------------------------------------------------------
        'Descrição : Total de pontos utilizados como base de cálculo para os benefícios (Troca de Faixa por pontos)
        Dim rs As ADODB.Recordset
        ' Pops a benefit code and returns the points used (bhiNroPtsUsados) from BNF_HIST_INDIV
        ' for the person. A blank code, or no matching row, returns 0.
        Dim strSQL As New StringBuilder

        On Error GoTo TrataErro
        Call M_fMsgErro(0)

        'Pega o codigo do beneficio passado por parametro
        Dim sStatusDeBeneficioVal As String = ""
        Call M_s76Pop(2)
        sStatusDeBeneficioVal = M_SArg.Str
        If Trim$(sStatusDeBeneficioVal) = "" Then
            NroPontosBeneficio = 0
        Else
            'Campos para query
            strSQL.Append("SELECT bhiNroPtsUsados")

            'Query
            strSQL.Append(" FROM BNF_HIST_INDIV")
            strSQL.Append(" WHERE bhiCodPessoa=" & PES.lCodPess)
            strSQL.Append(" AND bhiCodBeneficio ='" & Replace(sStatusDeBeneficioVal, "'", "''") & "'")

            'Tipo ocorrencia de beneficio, 00-Revisao de Renda Mensal Inicia, 01-Revisao de Renda 1 guando já tinha beneficio anterior, 02-Manutencao da Renda Mensal.
            strSQL.Append(" AND bhiDataOcorrencia>=" & oDll.CR_FormatData("01/01/2001", M_iClasseBD))
            strSQL.Append(" AND (bhiTipoOcorrencia=0")
            strSQL.Append(" OR bhiTipoOcorrencia=1)")
            ' Descending type order puts type 1 rows first, so the row read is a type 1 occurrence
            ' whenever one exists.
            strSQL.Append(" ORDER BY bhiTipoOcorrencia DESC") 'last Ocurrence

            rs = goCnxA.Execute(strSQL.ToString, , 0)

            If Not (rs.EOF) Then
                'Comando: Numero Pontos Benef - NroPontosBeneficio (ID:1643)
                'Retorna o total acumulado de pontos
                NroPontosBeneficio = 0 & rs.Fields("bhiNroPtsUsados").Value
            Else
                NroPontosBeneficio = 0
            End If
        End If

trataExecucao:
        If Not rs Is Nothing Then
            rs.Close()
        End If
        rs = Nothing
        Exit Function

TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CR_MsgCritico, "Função: NroPontosBeneficio")
        M_fMaqRTErro = True
        Resume trataExecucao
    End Function

    '---------------------------------------------------------------------
    Public Function DataUltimoFinalFerias() As Object
        '---------------------------------------------------------------------
        'Retornar a data de termino de ferias hjose apenas 1 mês antes devido a competencia

        On Error GoTo TrataErro
        Call M_fMsgErro(0)

        ' Returns the result of M_fDtUldDiaGozoFerias as a string. On an error it returns "" and
        ' sets M_fMaqRTErro.
        DataUltimoFinalFerias = CStr(M_fDtUldDiaGozoFerias())
        Exit Function

trataExecucao:
        Exit Function

TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CR_MsgCritico, "Função: DataUltimoFinalFerias")
        DataUltimoFinalFerias = ""
        M_fMaqRTErro = True
        Resume trataExecucao
    End Function

    '---------------------------------------------------------------------
    Public Function BuscaCache() As Double
        '---------------------------------------------------------------------
        'Busca o valor da rubrica na lista de totais em memória;
        'fora do período carregado usa a busca no banco (Busca)

        On Error GoTo TrataErro
        ' Pops a field selector (0 for reference, otherwise monetary value), rubric, search date,
        ' payroll characteristic, payroll code and default date. Dates inside the loaded period
        ' are answered from memory; dates outside it go to f0014.
        Call M_fMsgErro(0)

        Dim dValor As Double
        Dim bDataInformada As Boolean = False
        Dim icont As Short
        Dim dtBusca As Date
        Dim iCampo As Short
        Dim iRubrica As Short
        Dim sDataBusca As String = ""
        Dim sCaracFolha As String = ""
        Dim sSiglaFolha As String = ""
        Dim sDataPadrao As String = ""

        Call M_s76Pop(1)
        iCampo = M_SArg.Num
        Call M_s76Pop(1)
        iRubrica = M_SArg.Num
        Call M_s76Pop(0)
        sDataBusca = M_SArg.Data
        Call M_s76Pop(1)
        sCaracFolha = M_SArg.Num
        Call M_s76Pop(2)
        sSiglaFolha = M_SArg.Str
        Call M_s76Pop(0)
        sDataPadrao = M_SArg.Data

        BuscaCache = 0

        ' A characteristic of "9" is cleared, which means any characteristic matches below.
        If sCaracFolha = "9" Then
            sCaracFolha = ""
        End If

        ' An empty search date means matching by the month of the default date, not by an exact
        ' day.
        If sDataBusca <> "" Then
            If Not IsDate(sDataBusca) Then
                Call M_fMsgErro(22, "", CRLib80.crEnumTipoErro.CR_MsgErro, "Função: Busca")
                GoTo TrataFalha
            End If
            bDataInformada = True
        End If

        If sSiglaFolha = "" Then
            Call M_fMsgErro(42, "", CRLib80.crEnumTipoErro.CR_MsgErro, "Função: Busca")
            GoTo TrataFalha
        End If

        If bDataInformada Then
            ' Memory is used when the date falls inside the period, both ends included. Example:
            ' with a period from the 1st of one month to the last day of the second month after
            ' it, a date in the middle month gives two non-negative DateDiff values.
            If Not (DateDiff("d", sDataBusca, M_dRTotDtFim) < 0 Or DateDiff("d", M_dRTotDtInic, sDataBusca) < 0) Then
                GoTo BuscaMemoria
            End If
            'Fora do período em memória
            BuscaCache = f0014(iCampo, iRubrica, sDataBusca, sCaracFolha, sSiglaFolha, sDataPadrao)
            ' f0014 reports failure only through M_fMaqRTErro. On success its value is returned
            ' directly.
            If Not M_fMaqRTErro Then
                Exit Function
            End If
            GoTo TrataFalha
        End If

        ' Without a search date, the default date decides the source, and f0014 still receives the
        ' empty sDataBusca.
        If DateDiff("d", sDataPadrao, M_dRTotDtFim) < 0 Or DateDiff("d", M_dRTotDtInic, sDataPadrao) < 0 Then
            BuscaCache = f0014(iCampo, iRubrica, sDataBusca, sCaracFolha, sSiglaFolha, sDataPadrao)
            If Not M_fMaqRTErro Then
                Exit Function
            End If
            GoTo TrataFalha
        End If

BuscaMemoria:
        dValor = 0
        If bDataInformada Then
            dtBusca = CDate(sDataBusca)
        Else
            dtBusca = CDate(sDataPadrao)
        End If

        ' Walks the rubric's list of totals from BRB(iRubrica).EndTot, following Link until it
        ' reaches -1.
        icont = BRB(iRubrica).EndTot
        Do While icont <> -1
            ' Busca na lista encadeada o registro da data
            If (Trim$(sCaracFolha) = "" Or Val(sCaracFolha) = BRTot(icont).CaracFolha) And sSiglaFolha = BRTot(icont).CodFolha Then
                If bDataInformada Then
                    ' An explicit date must match the day exactly. Otherwise DateDiff in months is
                    ' 0 only for the same month of the same year.
                    If DateDiff("d", BRTot(icont).DataInic, dtBusca) = 0 Then
                        If Val(iCampo) = 0 Then
                            dValor = BRTot(icont).Ref
                        Else
                            dValor = BRTot(icont).Vlr
                        End If
                    End If
                ElseIf DateDiff("m", BRTot(icont).DataInic, dtBusca) = 0 Then
                    If Val(iCampo) = 0 Then
                        dValor = BRTot(icont).Ref
                    Else
                        dValor = BRTot(icont).Vlr
                    End If
                End If
            End If
            icont = BRTot(icont).Link
        Loop

        BuscaCache = dValor
        Exit Function

trataExecucao:
        Exit Function

TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CR_MsgCritico, "Função: Busca (cache)")
        M_fMaqRTErro = True
        Resume trataExecucao

' The validation failures (codes 22 and 42) were already reported, so this path only zeroes the
' result and sets the flag.
TrataFalha:
        BuscaCache = 0
        M_fMaqRTErro = True
        Exit Function
    End Function

    ''' <summary>
    ''' Sums the reference or monetary values of a rubric over a window of competence months, taken
    ''' from FICHAFINANC_DETALHE or from the in-memory totals. It pops the month count, field
    ''' selector, rubric, characteristic, payroll code and reference date.
    ''' </summary>
    Public Function BuscaAcm() As Double
        '-----------------------------------------------------------------------
        'Descrição:   Proposta: 0275/2000 - Condições de Média - REGRA TOTAL
        'Atualizaçao: 06/12/2002
        ' 19/04/04 Data Real devido a Retroativo - Rodar Total com um mês.

        Dim rs As ADODB.Recordset
        On Error GoTo TrataErro
        Dim strSQL As New StringBuilder
        Dim bComparaAnoMes As Boolean
        Dim icont As Short
        Dim dataTmp As Date
        Dim soPeriodo1 As Integer
        Dim soPeriodo2 As Integer
        Dim dDtIniGoz As String = ""
        Dim sDtAtual As String = ""
        Call M_fMsgErro(0)
        Dim dblSR As Double
        Dim iNroMeses As Short
        Dim iCampo As Short
        Dim iCodRubrica As Short
        Dim iNroPesFC0030 As String = ""
        Dim sSiglaFolha As String = ""
        Dim dPadraoData As String = ""

        Call M_s76Pop(1)
        iNroMeses = M_SArg.Num
        Call M_s76Pop(1)
        iCampo = M_SArg.Num
        Call M_s76Pop(1)
        iCodRubrica = M_SArg.Num
        Call M_s76Pop(1)
        iNroPesFC0030 = M_SArg.Num
        Call M_s76Pop(2)
        sSiglaFolha = M_SArg.Str
        Call M_s76Pop(0)
        dPadraoData = M_SArg.Data

        If Not (IsDate(dPadraoData)) Then
            Call M_fMsgErro(22, "", CRLib80.crEnumTipoErro.CR_MsgErro, "Função: BuscaAcm")
            GoTo TrataFalha
        End If
        sDtAtual = dPadraoData

        ' Competences are compared as yyyymm integers: month 7 of a year gives that year followed
        ' by 07, so numeric order matches date order.
        soPeriodo2 = Year(CDate(sDtAtual)) & VBLibrary.VB6Methods.Format6(Month(CDate(sDtAtual)), "0#", 0, 0)

        ' A payroll code starting with "@" carries the window's start date in its last 10
        ' characters. The payroll filter is then dropped.
        If Left(sSiglaFolha, 1) = "@" Then
            dDtIniGoz = Right(sSiglaFolha, 10)
            soPeriodo1 = Year(CDate(dDtIniGoz)) & VBLibrary.VB6Methods.Format6(Month(CDate(dDtIniGoz)), "0#", 0, 0)
            sSiglaFolha = ""
        Else
            'Pegar data(ano) inicial para querry busca historica
            dDtIniGoz = DateAdd("m", (iNroMeses * -1) + 1, sDtAtual)
            soPeriodo1 = Year(CDate(dDtIniGoz)) & VBLibrary.VB6Methods.Format6(Month(CDate(dDtIniGoz)), "0#", 0, 0)
        End If

        bComparaAnoMes = True
        'pegar do RRD a data da pregunta

        Dim soPeriodo3 As Integer = Year(M_dRTotDtInic) & VBLibrary.VB6Methods.Format6(Month(M_dRTotDtInic), "0#", 0, 0)
        Dim soPeriodo4 As Integer = Year(M_dRTotDtFim) & VBLibrary.VB6Methods.Format6(Month(M_dRTotDtFim), "0#", 0, 0)
        ' Memory is used only when the window starts after the loaded period's first month and
        ' ends before its last month.
        If soPeriodo1 <= soPeriodo3 Or soPeriodo2 >= soPeriodo4 Then
            bComparaAnoMes = False
        End If

        'Variavel global determina execucao total ou total acumulado - só usar execução TOTAL no calculo de 13 caso quando cliente for CST0004
        If M_CSTGLB <> "CST0004" Then
            bComparaAnoMes = False
        End If

        'Faz soma dos valores referencia ou monetários - TOTAL
        dblSR = 0

        If (Not bComparaAnoMes) Then

            'Campos para query
            strSQL.Append("SELECT sum(finValorReferencia) as SR, Sum(finValorMonetario) As SV")

            'Query
            strSQL.Append(" FROM FICHAFINANC_DETALHE WHERE ")
            strSQL.Append(" finCodPessoa=" & PES.lCodPess)
            strSQL.Append(" AND finDataCompet >= " & soPeriodo1)
            strSQL.Append(" AND finDataCompet <= " & soPeriodo2)

            ' The payroll code and characteristic filter apply only when a code is given, and a
            ' blank characteristic becomes 0.
            If Trim$(sSiglaFolha) <> "" Then
                If Trim$(iNroPesFC0030) = "" Then
                    iNroPesFC0030 = 0
                End If

                strSQL.Append(" AND finTipoFolhaSecund='" & Replace(sSiglaFolha, "'", "''") & "'")
                strSQL.Append(" AND finCaracFolha=" & iNroPesFC0030)
            End If

            strSQL.Append(" AND finCodigoRubrica=" & iCodRubrica)

            rs = goCnxA.Execute(strSQL.ToString, , 0)

            If Not (rs.EOF) Then
                If (iCampo = 0) Then
                    ' SUM returns Null when no rows match, and the "0 &" prefix turns that into 0.
                    dblSR = oDll.CR_fFormataValor(0 & rs.Fields("SR").Value)
                Else
                    dblSR = oDll.CR_fFormataValor(0 & rs.Fields("sV").Value)
                End If
            End If

            'Calculo Acumulado - REGRA
        Else
            Dim iCmpVig As Integer

            icont = BRB(iCodRubrica).EndTot
            Do While icont <> -1
                ' Busca na lista encadeada os registros analisando, somando.
                If Trim$(sSiglaFolha) = "" Or ((Trim$(iNroPesFC0030) = "" Or Val(iNroPesFC0030) = BRTot(icont).CaracFolha) And sSiglaFolha = BRTot(icont).CodFolha) Then
                    dataTmp = BRTot(icont).DataInic
                    iCmpVig = Year(dataTmp) & VBLibrary.VB6Methods.Format6(Month(dataTmp), "0#", 0, 0)
                    ' Both ends of the yyyymm window are inclusive, as in the SQL path.
                    If iCmpVig >= soPeriodo1 And iCmpVig <= soPeriodo2 Then
                        If Val(iCampo) = 0 Then
                            dblSR = dblSR + BRTot(icont).Ref
                        Else
                            dblSR = dblSR + BRTot(icont).Vlr
                        End If
                    End If
                End If
                icont = BRTot(icont).Link
            Loop

        End If

        ' Only the in-memory sum is rounded to 6 decimals. The database sum is returned unrounded.
        If (Not bComparaAnoMes) Then
            'Método Acumulado com benefício somente - Usado para o cálculo de férias
            BuscaAcm = dblSR
        Else
            BuscaAcm = Math.Round(dblSR, 6)
        End If

trataExecucao:
        If Not rs Is Nothing Then
            rs.Close()
        End If
        rs = Nothing
        Exit Function

TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.CR_MsgCritico, "Função:Busca Valores Acumulados")
        M_fMaqRTErro = True
        Resume trataExecucao

' Reached after the date validation failure, which is already reported. It returns 0 with
' M_fMaqRTErro set.
TrataFalha:
        BuscaAcm = 0
        M_fMaqRTErro = True
        GoTo trataExecucao
    End Function

End Module
