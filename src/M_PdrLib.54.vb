' Works out licence-period dates, checks for and removes certain licence records, opens ADODB
' connections, and implements two numbered commands, c0097 and c0098. Each command pops its
' arguments through M_s76Pop/M_SArg and writes its results into BVR slots. c0097 builds a date
' window from CPA_PARAMETRO codes 3 and 35, which are cached behind the M_BuscaPerApurFaltas flag.
' It then walks that window day by day and, for each week, asks BuscaDiasExtras how many distinct
' marked days carry the given occurrence codes. AtribuiDiasExtrasc0097 adds 1 to that week's slot
' only when the count is exactly 5. c0098 stores the sum of ipdValor for the current person and
' competence.
Option Strict Off
Option Explicit On

Imports System.Text
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports VBLibrary
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib


    
    ''' <summary>
    ''' Returns pffPerAquisitivoLP for the person as text, or "" when there is no row or the query
    ''' fails; errors are reported through M_fMsgErro, not raised.
    ''' </summary>
    Private Function fBuscaInicioPerAqsLP(ByVal pCodPessoa As Integer) As String
        On Error GoTo Erro_fBuscaInicioPerAqsLP

        Dim csql As New System.Text.StringBuilder
        Dim prs As ADODB.Recordset

        fBuscaInicioPerAqsLP = ""

        csql.Append("SELECT pffPerAquisitivoLP FROM PESSOA_FIS_FUNC WHERE")
        csql.Append(" pffCodPessoa = " & pCodPessoa)
        prs = goCnxA.Execute(csql.ToString)
        fBuscaInicioPerAqsLP = ""
        If Not prs.EOF Then
            ' Concatenating with "" turns a DBNull column into "" instead of raising.
            fBuscaInicioPerAqsLP = "" & prs.Fields("pffPerAquisitivoLP").Value
        End If

Sair_fBuscaInicioPerAqsLP:
        ' prs is still Nothing if Execute raised, so the guard keeps cleanup from failing inside
        ' the error path.
        If Not prs Is Nothing Then prs.Close()
        prs = Nothing

        Exit Function

Erro_fBuscaInicioPerAqsLP:
        M_fMsgErro(Err.Number, Err.Description, , "fBuscaInicioPerAqsLP")
        Resume Sair_fBuscaInicioPerAqsLP
        Resume

    End Function

    ''' <summary>
    ''' Starts from the person's date in PESSOA_FIS_FUNC and may move it back to an earlier
    ''' plpInicPerAquisitivo, counted in whole five-year blocks. It returns that date unchanged when
    ''' no reference start is found or the year gap is not positive, and "" if the person has no
    ''' date.
    ''' </summary>
    Private Function fEnquadraPeriodoLP(ByVal pCodPessoa As Integer, ByVal pCompetLP As Integer) As String
        On Error GoTo Erro_fEnquadraPeriodoLP

        Dim csql As New System.Text.StringBuilder
        Dim prs As ADODB.Recordset

        Dim dFimPerAqLP As String
        Dim sInicio As String
        Dim iInd As Short
        Dim iCont As Short

        sInicio = ""

        dFimPerAqLP = "" & fBuscaInicioPerAqsLP(pCodPessoa)

        fEnquadraPeriodoLP = ""
        csql.Append("SELECT plpInicPerAquisitivo, plpFimPerAquisitivo, ")
        csql.Append(" plpInicUsofruicao, plpCompetPagamento ")
        csql.Append(" FROM PROGRAMACAO_LIC_PREMIO ")
        csql.Append(" WHERE plpCodPessoa = " & pCodPessoa)
        csql.Append(" AND plpCompetLP = " & pCompetLP)
        csql.Append(" ORDER BY plpInicPerAquisitivo ASC")
        prs = goCnxA.Execute(csql.ToString)
        ' The reference start is the earliest acquisition start programmed for this competence.
        If Not prs.EOF Then sInicio = "" & prs.Fields("plpInicPerAquisitivo").Value

        ' With nothing programmed for the competence, the day after the person's latest programmed
        ' period end is used instead.
        If sInicio = "" Then
            csql.Clear()
            csql.Append("SELECT plpFimPerAquisitivo ")
            csql.Append(" FROM PROGRAMACAO_LIC_PREMIO ")
            csql.Append(" WHERE plpCodPessoa = " & pCodPessoa)
            csql.Append(" ORDER BY plpFimPerAquisitivo DESC")
            prs.Close()
            prs = goCnxA.Execute(csql.ToString)
            sInicio = ""
            If Not prs.EOF Then
                sInicio = "" & DateAdd("d", 1, CDate(prs.Fields("plpFimPerAquisitivo").Value))
            End If
        End If

        If sInicio <> "" And dFimPerAqLP <> "" Then
            ' Example: person date 15/03/2020 and start 10/01/2010 give 2020-2010=10. Month 1 is
            ' below month 3, so iInd becomes 9.
            iInd = CShort(Year(CDate(dFimPerAqLP)) - Year(CDate(sInicio)))
            If Month(CDate(sInicio)) < Month(CDate(dFimPerAqLP)) Then iInd -= 1
        End If
        If sInicio <> "" Then
            If iInd > 0 Then
                'Verifica se ocorreu data anterior a 1 alteração entre os Períodos Aquisitivos
                If CDate(sInicio) < CDate(dFimPerAqLP) Then
                    ' Rounds up to a multiple of five: 9/5=1.8 becomes 2, so iInd=10.
                    iInd = RoundUp(iInd / 5)
                    iInd = iInd * 5

                    csql.Clear()
                    csql.Append("SELECT plpInicPerAquisitivo ")
                    csql.Append(" FROM PROGRAMACAO_LIC_PREMIO ")
                    csql.Append(" WHERE plpCodPessoa = " & pCodPessoa)
                    csql.Append(" AND plpInicPerAquisitivo <= " & oDll.CR_FormatData(dFimPerAqLP, M_iClasseBD))
                    csql.Append(" ORDER BY plpInicPerAquisitivo DESC")
                    prs.Close()
                    prs = goCnxA.Execute(csql.ToString)
                    ' Walks starts on or before the person's date, newest first. If the newest is
                    ' not the person's date itself, one step is already consumed. The row at
                    ' position iInd (counting from 0) supplies the result. With fewer rows, the
                    ' person's date is kept.
                    Do While prs.EOF = False
                        If iCont = 0 Then
                            If prs.Fields("plpInicPerAquisitivo").Value <> dFimPerAqLP Then
                                iInd -= 1
                            End If
                        End If
                        If iCont = iInd Then
                            dFimPerAqLP = "" & prs.Fields("plpInicPerAquisitivo").Value

                            Exit Do
                        End If
                        iCont += 1
                        prs.MoveNext()
                    Loop
                End If
            End If
        End If

        sInicio = CStr(dFimPerAqLP)

        fEnquadraPeriodoLP = sInicio

Sair_fEnquadraPeriodoLP:
        ' The State check matters when an error struck between Close and the next Execute, leaving
        ' prs closed but not Nothing.
        If Not prs Is Nothing AndAlso prs.State = ADODB.ObjectStateEnum.adStateOpen Then prs.Close()
        prs = Nothing

        Exit Function

Erro_fEnquadraPeriodoLP:
        M_fMsgErro(Err.Number, Err.Description, , "fEnquadraPeriodoLP")
        Resume Sair_fEnquadraPeriodoLP
        Resume

    End Function

    ''' <summary>
    ''' Rounds positive values up by negating, flooring with Int and taking the absolute value: 1.8
    ''' becomes -1.8, then -2, then 2. Zero stays 0. A negative input comes back positive, with -1.2
    ''' giving 2.
    ''' </summary>
    Private Function RoundUp(ByVal value As Double) As Integer
        If value > 0 Then value = value * -1
        value = Int(value)
        RoundUp = System.Math.Abs(value)
    End Function
    ''' <summary>
    ''' True when a type 7, status 6 row exists for the person in HIST_LIC_PREMIO_GOZO, or failing
    ''' that in PROGRAMACAO_LIC_PREMIO. It has no error handler, so query failures reach the caller.
    ''' </summary>
    Private Function ExisteHistRescLP(ByVal pCodPessoa As Integer) As Boolean
        Dim csql As StringBuilder = New StringBuilder
        Dim rs As Recordset
        ExisteHistRescLP = False
        csql.Append("SELECT hlgCodPessoa FROM HIST_LIC_PREMIO_GOZO")
        csql.Append(" WHERE hlgCodPessoa= " & pCodPessoa)
        csql.Append(" AND hlgTipoLicenca = 7")
        csql.Append(" AND hlgStatus = 6")
        rs = goCnxA.Execute(csql.ToString)
        If Not rs.EOF Then
            ExisteHistRescLP = True
        Else
            csql.Clear()
            csql.Append("SELECT plpCodPessoa FROM PROGRAMACAO_LIC_PREMIO")
            csql.Append(" WHERE plpCodPessoa= " & pCodPessoa)
            csql.Append(" AND plpTipoLicenca = 7")
            csql.Append(" AND plpStatus = 6")
            ' The first recordset is closed before the variable is reused for the second query.
            rs.Close()
            rs = goCnxA.Execute(csql.ToString)
            If Not rs.EOF Then
                ExisteHistRescLP = True
            End If
        End If
        rs.Close()
        rs = Nothing
    End Function
    ''' <summary>
    ''' Deletes, for PES.lCodPess rather than a parameter, the same type 7, status 6 rows that
    ''' ExisteHistRescLP looks for, in both tables. Failures propagate to the caller.
    ''' </summary>
    Private Sub sRemoveHistRescLP()
        Dim csql As StringBuilder = New StringBuilder
        csql.Append("DELETE FROM HIST_LIC_PREMIO_GOZO")
        csql.Append(" WHERE hlgCodPessoa= " & PES.lCodPess)
        csql.Append(" AND hlgTipoLicenca = 7")
        csql.Append(" AND hlgStatus = 6")
        goCnxA.Execute(csql.ToString)
        csql.Clear()
        csql.Append("DELETE FROM PROGRAMACAO_LIC_PREMIO")
        csql.Append(" WHERE plpCodPessoa= " & PES.lCodPess)
        csql.Append(" AND plpTipoLicenca = 7")
        csql.Append(" AND plpStatus = 6")
        goCnxA.Execute(csql.ToString)
    End Sub
    ''' <summary>
    ''' Creates the connection when the ByRef argument is Nothing, so the caller gets the new object
    ''' back. It opens the connection only when it is not already open.
    ''' </summary>
    Sub SetaConexaoPDR(ByRef pBDConexaoDestino As ADODB.Connection, ByVal pBDClasse As Short, ByVal pBDCnxString As String, Optional ByVal pModoCliente As Boolean = False)
        If (IsNothing(pBDConexaoDestino)) Then
            pBDConexaoDestino = New ADODB.Connection
        End If

        With pBDConexaoDestino
            ' Timeout and cursor location are set only before Open, because ADO applies them to
            ' the connection being opened.
            If (.State <> ADODB.ObjectStateEnum.adStateOpen) Then
                .ConnectionTimeout = 300

                'BDE Server requer DynamicCursor do Conn. para Comandos SQL, exceto p/ CR Client
                If (pBDClasse = 2) And (Not pModoCliente) Then
                    .CursorLocation = ADODB.CursorLocationEnum.adUseServer
                Else
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                End If

                .Open(pBDCnxString)
            End If

            ' For class 1 the Oracle session date format is set on every call, even on an already
            ' open connection.
            If (pBDClasse = 1) Then
                .Execute("ALTER SESSION SET NLS_DATE_FORMAT='DD/MM/YYYY'")
            End If
        End With
    End Sub
    ''' <summary>
    ''' Expects six BVR slot numbers followed by a comma-separated list of occurrence codes on the
    ''' argument stack, popped in that order. Any failure sets M_fMaqRTErro and ends the command.
    ''' </summary>
    Sub c0097()
        On Error GoTo Erro_Cmd

        Dim rsOcorrencia As ADODB.Recordset
        Dim rsPonto As ADODB.Recordset
        Dim rsAux As ADODB.Recordset
        Dim rsTmp As ADODB.Recordset

        M_fMsgErro()

        Dim DataFimPer As Object = Nothing
        Dim IndSemana As Short
        Dim iQtdeDias As Short
        Dim iNroDias As Integer
        Dim DataAuxFim As Object = Nothing
        Dim DataIniPer As Object = Nothing
        Dim dtInicio As Date, dtFim As Date
        Dim iDom As Integer, iSeg As Integer, iTer As Integer, iQua As Integer, iQui As Integer, iSex As Integer
        Dim sCodOcorrenciasFaltas As String = String.Empty

        M_s76Pop(1) ' -> iDom
        iDom = CInt(M_SArg.Num)
        M_s76Pop(1) ' -> iSeg
        iSeg = CInt(M_SArg.Num)
        M_s76Pop(1) ' -> iTer
        iTer = CInt(M_SArg.Num)
        M_s76Pop(1) ' -> iQua
        iQua = CInt(M_SArg.Num)
        M_s76Pop(1) ' -> iQui
        iQui = CInt(M_SArg.Num)
        M_s76Pop(1) ' -> iSex
        iSex = CInt(M_SArg.Num)
        M_s76Pop(2) ' -> Códigos Ocorrencias Faltas para desconto
        sCodOcorrenciasFaltas = M_SArg.Str


        ' Slots are reset first because AtribuiDiasExtrasc0097 adds to them instead of assigning.
        BVR(iDom).Num = 0
        BVR(iSeg).Num = 0
        BVR(iTer).Num = 0
        BVR(iQua).Num = 0
        BVR(iQui).Num = 0
        BVR(iSex).Num = 0

        ' Parameters 3 and 35 are read only on the first run. A missing, null, non-numeric or zero
        ' value becomes 0.
        If M_BuscaPerApurFaltas = False Then

            rsTmp = goCnxA.Execute("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '000' AND Codigo = " & 3)
            If Not rsTmp.EOF Then
                If IsDBNull(rsTmp.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Not IsNumeric(rsTmp.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                Else
                    If Val(rsTmp.Fields("Valor").Value) <> 0 Then
                        M_DiaFechaApurFaltas = CShort(Val(rsTmp.Fields("Valor").Value))
                    Else
                        M_DiaFechaApurFaltas = 0
                    End If
                End If
            Else
                M_DiaFechaApurFaltas = 0
            End If
            rsTmp.Close()
            rsTmp = goCnxA.Execute("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '000' AND Codigo = " & 35)
            If Not rsTmp.EOF Then
                If IsDBNull(rsTmp.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                ElseIf Not IsNumeric(rsTmp.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                Else
                    If Val(rsTmp.Fields("Valor").Value) <> 0 Then
                        M_PeriodoPonto = CShort(Val(rsTmp.Fields("Valor").Value))
                    Else
                        M_PeriodoPonto = 0
                    End If
                End If
            Else
                M_PeriodoPonto = 0
            End If
            M_BuscaPerApurFaltas = True
        End If

        'Testa o Dia de Fechamento do Mês
        If M_DiaFechaApurFaltas = 0 Then
            ' Day 0 means the window is the original validity range in FPG.
            dtInicio = FPG.DtIniVigOrig
            dtFim = FPG.DtFimVigOrig
        Else
            ' The closing day is capped at the month's length. With day 31 and an end in February
            ' 2023, dtFim is 28/02/2023. One month back is 28/01, and adding 1+31-28=4 days gives
            ' dtInicio 01/02/2023.
            dtFim = Format6(Format6(System.Math.Min(CInt(M_DiaFechaApurFaltas), Date.DaysInMonth(Year(FPG.DtFimVigOrig), Month(FPG.DtFimVigOrig))), "0#") & _
                        "/" & Format6(Month(FPG.DtFimVigOrig), "0#") & _
                        "/" & Year(FPG.DtFimVigOrig), Nothing)
            dtInicio = DateAdd("d", 1 + M_DiaFechaApurFaltas - Day(dtFim), DateAdd("m", -1, dtFim))
        End If
        'Testa se Não começa no Dia 01
        If M_PeriodoPonto <> 0 Then
            ' A nonzero parameter 35 moves the whole window back one month.
            dtInicio = DateAdd("m", -1, dtInicio)
            dtFim = DateAdd("m", -1, dtFim)
        End If


        '-------------------------------------------
        'Procura as Ocorrências da Pessoa ao Período 
        '-------------------------------------------
        IndSemana = 0
        DataAuxFim = dtInicio
        Do While DataAuxFim <= dtFim
            ' Domingo Semana em Aberto
            If CDate(DataAuxFim) = dtInicio Then
                ' When the window does not start on a Sunday, the full Sunday-to-Saturday week
                ' before the start's week is counted as week 0. For a start on Wed 21/02/2024,
                ' 14/02 minus its weekday 4 lands on Saturday 17/02, so the range is 11/02 to
                ' 17/02.
                If Weekday(CDate(DataAuxFim)) <> vbSunday Then
                    DataIniPer = DateAdd("d", -7, DataAuxFim)
                    iNroDias = vbSaturday - Weekday(CDate(DataIniPer))
                    DataFimPer = DateAdd("d", iNroDias, DataIniPer)
                    iQtdeDias = BuscaDiasExtras(DateAdd("d", -6, DataFimPer), DataFimPer, sCodOcorrenciasFaltas)
                    ' A week adds 1 only when exactly five distinct days were found; any other
                    ' count adds 0.
                    If iQtdeDias = 5 Then
                        iQtdeDias = 1
                    Else
                        iQtdeDias = 0
                    End If

                    AtribuiDiasExtrasc0097(IndSemana, iQtdeDias, iDom, iSeg, _
                                    iTer, iQua, iQui, iSex)
                End If
            End If

            '-----------------------------------------
            '| Daqui pra frente é Domingo a Domingo  |
            '-----------------------------------------
            If Weekday(CDate(DataAuxFim)) = vbSunday Then
                ' Each Sunday inside the window, dtFim included, closes the preceding
                ' Sunday-to-Saturday week. IndSemana grows by one per Sunday, and the first Sunday
                ' gives 1.
                DataFimPer = DateAdd("d", -1, DataAuxFim)
                Dim dtIniSemana As Object = DateAdd("d", -7, DataAuxFim)
                IndSemana += 1
                iQtdeDias = BuscaDiasExtras(dtIniSemana, DataFimPer, sCodOcorrenciasFaltas)
                If iQtdeDias = 5 Then
                    iQtdeDias = 1
                Else
                    iQtdeDias = 0
                End If
                AtribuiDiasExtrasc0097(IndSemana, iQtdeDias, iDom, iSeg, _
                                    iTer, iQua, iQui, iSex)
            End If
            DataAuxFim = CDate(DataAuxFim).AddDays(1)
        Loop

Sair_Cmd:
        If Not rsOcorrencia Is Nothing Then rsOcorrencia.Close()
        rsOcorrencia = Nothing

        If Not rsPonto Is Nothing Then rsPonto.Close()
        rsPonto = Nothing

        If Not rsAux Is Nothing Then rsAux.Close()
        rsAux = Nothing

        ' rsTmp is still open from the parameter 35 query, so it is closed here when the
        ' parameters were just loaded.
        If Not rsTmp Is Nothing AndAlso rsTmp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTmp.Close()
        rsTmp = Nothing

        Exit Sub

Erro_Cmd:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, crExclamation, "NroDiasExtras")
        Resume Sair_Cmd
    End Sub
    ''' <summary>
    ''' Pops one slot number and stores the instalment total there. A failure sets M_fMaqRTErro.
    ''' </summary>
    Sub c0098()
        On Error GoTo Erro_Cmd

        Dim rsOcorrencia As ADODB.Recordset

        M_fMsgErro()

        Dim iVar As Double
        M_s76Pop(1) ' -> iVar
        iVar = M_SArg.Num

        BVR(CInt(iVar)).Num = BuscaTotalParcelasConsigaLinx()

Sair_Cmd:
        If Not rsOcorrencia Is Nothing Then rsOcorrencia.Close()
        rsOcorrencia = Nothing

        Exit Sub

Erro_Cmd:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, crExclamation, "BuscaTotalParcelasConsigaLinx")
        Resume Sair_Cmd
    End Sub
    ''' <summary>
    ''' Sums ipdValor for the current person and FPG.CompetOriginal. It returns 0 when
    ''' M_f77ExisteColunaTabela does not return True for the table with "*".
    ''' </summary>
    Private Function BuscaTotalParcelasConsigaLinx() As Double
        Dim csql As New StringBuilder
        Dim rs As Recordset
        Dim dbTotParcelas As Double = 0
        If M_f77ExisteColunaTabela("CONSIGALINX_INFORME_DETALHE", "*") Then
            csql.Append("SELECT ipdValor FROM CONSIGALINX_INFORME_DETALHE")
            csql.Append(" WHERE ipdCodPessoa=" & PES.lCodPess)
            csql.Append(" AND ipdCompetencia = " & FPG.CompetOriginal)
            csql.Append(" ORDER BY ipdIdContrato ASC")
            Dim fld As ADODB.Field
            rs = goCnxA.Execute(csql.ToString)
            Try
                ' The Field object is taken once and read after each MoveNext, so it yields the
                ' current row's value each time.
                fld = rs.Fields(0)
                Do While Not rs.EOF
                    dbTotParcelas += fld.Value
                    rs.MoveNext()
                Loop
            Finally
                rs.Close()
                rs = Nothing
            End Try
        Else
            dbTotParcelas = 0
        End If
        Return dbTotParcelas
    End Function
    ''' <summary>
    ''' Maps week index to slot in reverse: 0 to P6, 1 to P5, and so on up to 5 to P1. Indexes above
    ''' 5 are ignored. In c0097, P6 is iSex and P1 is iDom.
    ''' </summary>
    Private Sub AtribuiDiasExtrasc0097(ByVal iNroSem As Short, ByVal iNroDias As Short, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object, ByVal P4 As Object, ByVal P5 As Object, ByVal P6 As Object)
        Select Case iNroSem
            Case 0
                BVR(CInt(P6)).Num += iNroDias
            Case 1
                BVR(CInt(P5)).Num += iNroDias
            Case 2
                BVR(CInt(P4)).Num += iNroDias
            Case 3
                BVR(CInt(P3)).Num += iNroDias
            Case 4
                BVR(CInt(P2)).Num += iNroDias
            Case 5
                BVR(CInt(P1)).Num += iNroDias
        End Select
    End Sub
    ''' <summary>
    ''' Counts distinct DataMarcada days, with both dates inclusive, on which the current person has
    ''' an occurrence whose code is in the P7 list.
    ''' </summary>
    Private Function BuscaDiasExtras(ByVal dtOcrI As Object, ByVal dtOcrF As Object, ByVal P7 As Object) As Short
        Dim csql As New System.Text.StringBuilder
        Dim rsOcorrencia As ADODB.Recordset
        Dim QtdeDias As Short
        QtdeDias = 0

        csql.Append("SELECT Distinct(IP.DataMarcada) AS Dia FROM CPA_OCORRENCIA_PONTO OP, CPA_IMAGEM_PONTO IP")
        csql.Append(" WHERE OP.CodPessoa = " & PES.lCodPess)
        csql.Append(" AND OP.CodPessoa = IP.CodPessoa")
        csql.Append(" AND OP.Competencia = IP.Competencia")
        csql.Append(" AND OP.Indice = IP.Indice")

        ' Dates are written into the SQL text through oDll.CR_FormatData, while the codes below
        ' are sent as parameters.
        csql.Append(" AND IP.DataMarcada BETWEEN " & oDll.CR_FormatData(CStr(dtOcrI), M_iClasseBD))
        csql.Append(" AND " & oDll.CR_FormatData(CStr(dtOcrF), M_iClasseBD))
        Dim cmdOcorrencia As New ADODB.Command
        Dim sMarcadores As New System.Text.StringBuilder
        Dim sCodigo As String
        ' Each comma-separated item is trimmed and loses one pair of surrounding single quotes,
        ' then gets its own "?" placeholder and adVarChar parameter. The size is at least 1.
        For Each sItem As String In Split(CStr(P7), ",")
            sCodigo = Trim(sItem)
            If sCodigo.Length >= 2 AndAlso sCodigo.StartsWith("'") AndAlso sCodigo.EndsWith("'") Then
                sCodigo = sCodigo.Substring(1, sCodigo.Length - 2)
            End If
            If sMarcadores.Length > 0 Then sMarcadores.Append(", ")
            sMarcadores.Append("?")
            cmdOcorrencia.Parameters.Append(cmdOcorrencia.CreateParameter("", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, System.Math.Max(1, sCodigo.Length), sCodigo))
        Next
        csql.Append(" AND OP.CodOcorrencia IN (" & sMarcadores.ToString & ")")
        cmdOcorrencia.ActiveConnection = goCnxA
        cmdOcorrencia.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmdOcorrencia.CommandText = csql.ToString
        rsOcorrencia = cmdOcorrencia.Execute()
        If Not rsOcorrencia.EOF Then
            ' Because of DISTINCT, each row is one day, so the row count is the day count.
            Do Until rsOcorrencia.EOF
                QtdeDias += 1
                rsOcorrencia.MoveNext()
            Loop
        End If
        rsOcorrencia.Close()
        rsOcorrencia = Nothing
        Return QtdeDias
    End Function
 
End Module
