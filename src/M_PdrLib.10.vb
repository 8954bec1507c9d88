' Three routines in this module support the payroll calculation. M_fLimpaDados undoes what a
' calculation left in the database for the person in PES: consignment flags, situation rows,
' TPFLH_FER history, termination fields and the calculation log. It reads shared globals (PES,
' FPG, SIT, FER, RSC) and runs its SQL on goCnxA. It sets sMsg before each stage so that its
' single error handler can report where it failed. M_f76RegraIndependente checks one rule's type,
' and M_fSetMonitor loads or updates the fMonitor form.
Option Strict Off
Option Explicit On

Imports CRLib80
Imports CRLibFAD80

Partial Module M_PdrLib


    ''' <summary>
    ''' Returns True when cleanup finishes, including the early exit for sheet types other than
    ''' TPFLH_FER and TPFLH_RES. Returns False when any step raises an error.
    ''' </summary>
    Public Function M_fLimpaDados(ByVal pTpFolha As Short) As Boolean

        On Error GoTo TrataErro

        Dim sMsg As String
        Dim rs As ADODB.Recordset
        Dim sSql As String
        Dim bTrans1 As Boolean
        Dim bTrans2 As Boolean
        Dim bExisteSit As Boolean
        Dim bExisteAqs As Boolean
        Dim bRetorno As Boolean
        Dim sSitAtual As String
        Dim iQdrVagasOld As Integer
        Dim sEndFil As String

        Dim vLoteConsig, vParcConsig, vValConsig, vStaConsig As ADODB.Field


        Dim oSql As System.Text.StringBuilder = New System.Text.StringBuilder

        ' Runs for every sheet type, before the type check, and only when M_f77ExisteColunaTabela
        ' reports CONSIGALINX_INFORME_DETALHE with "*". These statements are not inside the
        ' transaction opened further down.
        If M_f77ExisteColunaTabela("CONSIGALINX_INFORME_DETALHE", "*") Then
            oSql.Append("SELECT ipdIdLote, ipdIdParcela, ipdValor, ipdStatusDesconto FROM CONSIGALINX_INFORME_DETALHE ")
            oSql.Append(" WHERE ipdCodPessoa = " & PES.lCodPess)
            oSql.Append(" AND ipdCompetencia = " & FPG.CompetOriginal)
            oSql.Append(" ORDER BY ipdIdContrato ASC")
            rs = goCnxA.Execute(oSql.ToString)

            ' The Field objects are bound once, and their Value follows the current row as
            ' MoveNext advances.
            vLoteConsig = rs.Fields(0)
            vParcConsig = rs.Fields(1)
            vValConsig = rs.Fields(2)
            vStaConsig = rs.Fields(3)

            While Not rs.EOF
                ' Only rows with a nonzero discount status trigger the reset. The UPDATE filters
                ' on person and competence only, so it zeroes every detail row of that pair. The
                ' DELETE removes just the notification for the current row's lot and installment.
                If vStaConsig.Value <> 0 Then
                    oSql.Clear()
                    oSql.Append("UPDATE CONSIGALINX_INFORME_DETALHE SET ipdStatusDesconto = 0, ipdValorIncluidoNaFolha = 0 ")
                    oSql.Append(String.Format(" WHERE ipdCodPessoa={0} AND ipdCompetencia = {1}", PES.lCodPess, FPG.CompetOriginal))
                    goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)
                    oSql.Clear()
                    ' Lot and installment are converted to text with single quotes doubled,
                    ' because they are embedded in quoted SQL literals.
                    oSql.Append(String.Format("DELETE FROM CONSIGALINX_INFORME_NOTIFICA WHERE ipnIdLote = '{0}' AND ipnIdParcela = '{1}'", Replace(Convert.ToString(vLoteConsig.Value), "'", "''"), Replace(Convert.ToString(vParcConsig.Value), "'", "''")))
                    goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)
                End If
                rs.MoveNext()
            End While
        End If

        ' Other sheet types stop here with True, and the consignment recordset is closed at saida.
        If pTpFolha <> TPFLH_FER And pTpFolha <> TPFLH_RES Then
            M_fLimpaDados = True
            GoTo saida
        End If

        M_fMsgErro(0, "", 0, "")

        sMsg = "Log. de Cálculo"

        ' Stays False until the committed path reaches its end. The error handler also forces
        ' False.
        M_fLimpaDados = False

        bExisteAqs = False
        bTrans1 = False


        ' For TPFLH_FER the situation period is the usage period with situation 1. For TPFLH_RES
        ' both dates are RSC.dtResc, and iSituacao is decided later from FolhaComplem.
        If pTpFolha = TPFLH_FER Then
            SIT.lCodPess = PES.lCodPess
            SIT.dtIniSit = FER.dtIniUsu
            SIT.dtFimSit = FER.dtFimUsu
            SIT.iSituacao = 1
        ElseIf pTpFolha = TPFLH_RES Then
            SIT.lCodPess = PES.lCodPess
            SIT.dtIniSit = RSC.dtResc
            SIT.dtFimSit = RSC.dtResc
        End If

        sMsg = "Dados: busca situação"
        oSql.Clear()
        oSql.Append("SELECT sitCodSituacao FROM SITUACAO_PESSOA  ")
        oSql.Append(" WHERE sitCodPessoa=" & SIT.lCodPess)
        oSql.Append(" AND sitDataInicio=" & oDll.CR_FormatData(SIT.dtIniSit, M_iClasseBD))
        ' Closes the consignment recordset before the variable is reused for the next query.
        If rs IsNot Nothing Then rs.Close() : rs = Nothing
        rs = goCnxA.Execute(oSql.ToString)

        ' bExisteSit later chooses between INSERT and UPDATE of SITUACAO_PESSOA. sSitAtual keeps
        ' the stored code for the skip rule applied there.
        If rs.EOF Then
            bExisteSit = False
        Else
            bExisteSit = True
            sSitAtual = rs.Fields("sitCodSituacao").Value
        End If

        ' The HIST_FERIAS_AQS row is looked up only for TPFLH_FER, and outside the transaction.
        ' bExisteAqs decides whether the history is touched at all.
        If pTpFolha = TPFLH_FER Then
            sMsg = "Dados: busca busca per. aqs."

            oSql.Clear()
            oSql.Append("SELECT hfaCodPessoa FROM HIST_FERIAS_AQS  ")
            oSql.Append(" WHERE hfaCodPessoa=" & PES.lCodPess)
            oSql.Append(" AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD))
            If rs IsNot Nothing Then rs.Close() : rs = Nothing
            rs = goCnxA.Execute(oSql.ToString)

            If rs.EOF Then
                bExisteAqs = False
            Else
                bExisteAqs = True
            End If

        End If

        If rs IsNot Nothing Then rs.Close() : rs = Nothing
        ' The reads are done and closed before BeginTrans. bTrans1 tells TrataErro to roll back,
        ' so every change up to CommitTrans is applied together or not at all.
        goCnxA.BeginTrans()
        bTrans1 = True

        If pTpFolha = TPFLH_FER Then

            If bExisteAqs Then

                FER.dtNovoAqs = FER.dtIniAqs


                ' When Periodo is 1, the whole HIST_FERIAS_AQS row and all of its HIST_FERIAS_GOZO
                ' rows are deleted. Any other value rewrites the balances from FER and deletes
                ' only the HIST_FERIAS_GOZO row whose number equals Periodo.
                If FER.Periodo = 1 Then
                    'se existir somente um período gozado
                    'no passado, apaga informações do P.A ...

                    sMsg = "Per.Aquisitivo (exclusão)"

                    oSql.Clear()
                    oSql.Append("DELETE FROM HIST_FERIAS_AQS")
                    oSql.Append(" WHERE hfaCodPessoa=" & PES.lCodPess)
                    oSql.Append(" AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD))
                    goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)

                    oSql.Clear()
                    oSql.Append("DELETE FROM HIST_FERIAS_GOZO")
                    oSql.Append(" WHERE hfgCodPessoa =" & PES.lCodPess)
                    oSql.Append(" AND hfgInicPerAquisitivo = " & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD))
                    goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)

                Else
                    'atualiza o registro no P.A.
                    sMsg = "Per.Aquis(edição)"

                    oSql.Clear()
                    oSql.Append("UPDATE HIST_FERIAS_AQS")
                    oSql.Append(" SET hfaDiasSaldo=" & oDll.CR_DesformatVlr(FER.Saldo) & ",")
                    oSql.Append(" hfaDiasAntecipacao=" & oDll.CR_DesformatVlr(FER.Antecip) & ",")
                    oSql.Append(" hfaQtdeDiasDireito=" & oDll.CR_DesformatVlr(FER.DirEfet))
                    oSql.Append(" WHERE hfaCodPessoa=" & PES.lCodPess)
                    oSql.Append(" AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD))

                    goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)


                    'apaga período de gozo (ja tava gravado anteriormente)

                    oSql.Clear()
                    oSql.Append("DELETE FROM HIST_FERIAS_GOZO")
                    oSql.Append(" WHERE hfgCodPessoa = " & PES.lCodPess)
                    oSql.Append(" AND hfgInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD))
                    oSql.Append(" AND hfgNroPeriodoGozo=" & FER.Periodo)

                    goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)

                End If

            End If


            ' Deletes every situation row coded '12' for the person, whatever its dates, but only
            ' when FER.dtIniUsu is a valid date.
            If IsDate(FER.dtIniUsu) Then
                oSql.Clear()
                oSql.Append("DELETE FROM SITUACAO_PESSOA")
                oSql.Append(" WHERE sitCodPessoa=" & PES.lCodPess)
                oSql.Append(" AND sitCodSituacao='12'")
                goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)

            End If


            oSql.Clear()
            oSql.Append("UPDATE PESSOA_FIS_FUNC")
            ' Sets pffPerAquisitivo back to the start of FER.dtIniAqs.
            oSql.Append(" SET pffPerAquisitivo = " & oDll.CR_FormatDataEdit(FER.dtIniAqs, M_iClasseBD, ""))
            oSql.Append(" WHERE pffCodPessoa=" & PES.lCodPess)

            goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)


        ElseIf pTpFolha = TPFLH_RES Then

            ' A sheet with FolhaComplem = 0 clears all termination fields and ends with situation
            ' 1. A complementary sheet keeps those fields and uses situation 3.
            If FPG.FolhaComplem = 0 Then
                SIT.iSituacao = 1

                oSql.Clear()
                oSql.Append("UPDATE PESSOA_FIS_FUNC")
                oSql.Append(" SET pffDtAvisoPrevio = NULL,")
                oSql.Append(" pffCodMotivoSaida = NULL,")
                oSql.Append(" pffRAISCausaResc = NULL,")
                oSql.Append(" pffFGTSCausaResc = NULL,")
                oSql.Append(" pffCAGEDCausaResc = NULL,")
                oSql.Append(" pffCausaResc = NULL,")
                oSql.Append(" pffAvisoIndenizado = 0,")
                oSql.Append(" pffDtRescisao = NULL")
                oSql.Append(" WHERE pffCodPessoa=" & PES.lCodPess)

                goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)
                ' The extra history removal runs only when M_CSTGLB equals "CST0139".
                If M_CSTGLB = "CST0139" Then
                    Call sRemoveHistRescLP()
                End If

            Else
                SIT.iSituacao = 3
            End If

        Else
            SIT.iSituacao = 3
        End If


        If pTpFolha = TPFLH_FER Or pTpFolha = TPFLH_RES Then
            If bExisteSit = False Then

                sMsg = "Situação: inclusão de registro"

                oSql.Clear()
                oSql.Append("INSERT INTO SITUACAO_PESSOA")
                oSql.Append("(sitCodPessoa,sitDatainicio,sitDataFim,sitCodSituacao)")
                oSql.Append(" VALUES (")
                oSql.Append(PES.lCodPess & ",")

                oSql.Append(oDll.CR_FormatDataEdit(SIT.dtIniSit, M_iClasseBD, "") & ",")
                oSql.Append(oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ",")
                ' The situation code is written as quoted text, for example '1' or '3'.
                oSql.Append("'" & SIT.iSituacao & "')")


                goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)
            Else
                ' No update happens when the stored code is "1" and the new one is 1. Example: for
                ' TPFLH_FER with stored "1", sitDataFim is left as it was. For a complementary
                ' TPFLH_RES, iSituacao is 3, so the row is rewritten with code '3' and end date
                ' dtResc.
                If Not (Trim(sSitAtual) = "1" And SIT.iSituacao = 1) Then


                    sMsg = "Situação: edição de registro"

                    oSql.Clear()
                    oSql.Append("UPDATE SITUACAO_PESSOA")
                    oSql.Append(" SET sitDataFim = " & oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ",")
                    oSql.Append(" sitCodSituacao = '" & SIT.iSituacao & "'")
                    oSql.Append(" WHERE sitCodPessoa=" & PES.lCodPess)
                    oSql.Append(" AND sitDataInicio=" & oDll.CR_FormatData(SIT.dtIniSit, M_iClasseBD))
                    goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)
                End If
            End If


            ' The log is matched on person, sheet code and FPG.Competencia. The consignment step
            ' above used CompetOriginal instead. TPFLH_FER also matches logDataInicio against
            ' M_dDtIniVig.
            oSql.Clear()
            oSql.Append("DELETE FROM LOG_CALCULO")
            oSql.Append(" WHERE logCodPessoa=" & PES.lCodPess)
            oSql.Append(" AND logTpFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
            oSql.Append(" AND logCompetencia=" & FPG.Competencia)
            If pTpFolha = TPFLH_FER Then
                oSql.Append(" AND logDataInicio=" & oDll.CR_fFormatData(M_dDtIniVig, M_iClasseBD))
            End If

            goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)

        End If

        ' bTrans1 is cleared right after the commit. Any later error then skips the rollback and
        ' returns False, even though the database changes above are already saved.
        goCnxA.CommitTrans()
        bTrans1 = False
        Dim iVagaQuadro As Integer
        ' The vacancy lookup and release happen only for TPFLH_RES when M_MovPessVincQdrVagas is
        ' 1, after the commit.
        If (M_MovPessVincQdrVagas = 1) AndAlso (pTpFolha = TPFLH_RES) Then
            iVagaQuadro = M_fVagaQuadroVagasBuscaVagaOcupante(FPG.CodEmpresa, PES.lCodPess)
            Call M_fVagaQuadroVagasMarcaDesocupada(FPG.CodEmpresa, iVagaQuadro)
        End If

        ' The integration row is written only when iSituacao is 1, which for TPFLH_RES means a
        ' non-complementary sheet. With Option Strict Off, Trim turns the number into text for the
        ' comparison.
        If Val(sUsaMegaADO) = 1 And (pTpFolha = TPFLH_RES) And Trim(SIT.iSituacao) = "1" Then

            oSql.Clear()
            oSql.Append("select PESENDESTADO from pessoa_pess where PESCODPESSOA=" & PES.lCodPess)
            If rs IsNot Nothing Then rs.Close() : rs = Nothing
            rs = goCnxA.Execute(oSql.ToString)

            If Not rs.EOF Then
                sUF = rs.Fields("pesEndEstado").Value
                oSql.Clear()
                ' The CPF digits go through Convert.ToUInt64 and the mask 000.000.000-00. For
                ' example, 12345678901 becomes "123.456.789-01". A non-numeric value raises an
                ' error and goes to TrataErro.
                oSql.Append("Select * from " & Owner & "ADO_INT_AGENTES where AGN_ST_CPF = '" & Convert.ToUInt64(PES.CPFNumeroDigito).ToString("000\.000\.000\-00") & "'")

                rs.Close() : rs = Nothing
                rs = goCnxA.Execute(oSql.ToString)
                ' A new ADO_INT_AGENTES row is always inserted. sOperacao is 'I' when no agent row
                ' exists for that CPF and 'U' when one does.
                If rs.EOF Then
                    sOperacao = "'I'"
                Else
                    sOperacao = "'U'"
                End If
                ' GEF parameter 6342 for the company and branch is read into sFilMega, which fills
                ' AGN_ST_CNPJ_EMPRESA below.
                oFAD.CR_fGetParamGEF(2, FPG.CodEmpresa, PES.iNroFilial, 6342, sFilMega)

                oSql.Clear()
                oSql.Append("Insert into " & Owner & "ADO_INT_AGENTES(INT_ST_OPERACAO,INT_DT_OPERACAO,INT_DT_PROCESSAMENTO,AGN_ST_CPF,AGN_ST_NOME,")
                oSql.Append("AGN_CH_TIPOPESSOAFJ,UF_ST_SIGLA,PA_ST_SIGLA,AGN_ST_STATUS,AGN_DT_INICIOMOV,AGN_ST_CNPJ_EMPRESA,FNC_ST_ALTERNATIVO)")
                oSql.Append(" values(")
                oSql.Append(sOperacao & ",")
                ' The operation date is today, and the processing date is left Null.
                oSql.Append(oDll.CR_fFormatDataEdit(Today, M_iClasseBD, "") & ",Null,")
                oSql.Append("'" & Convert.ToUInt64(PES.CPFNumeroDigito).ToString("000\.000\.000\-00") & "',")
                oSql.Append("'" & Replace(PES.sNomePessoa, "'", "''") & "',")
                oSql.Append("'F',")
                oSql.Append("'" & Replace(sUF, "'", "''") & "',")
                oSql.Append("'BRA',")
                oSql.Append("'A',")
                oSql.Append(oDll.CR_fFormatDataEdit(PES.dtAdmissao, M_iClasseBD, "") & ",")
                oSql.Append("'" & Replace(sFilMega, "'", "''") & "',")
                oSql.Append("'" & Replace(PES.sCodCargo, "'", "''") & "')")

                goCnxA.Execute(oSql.ToString, , ADODB.ExecuteOptionEnum.adOptionUnspecified)


            End If

        ElseIf (Trim(UCase(sUsaPontoMovel)) = "S") And (pTpFolha = TPFLH_RES) And (Trim(SIT.iSituacao) = "1") Then
            ' Reached only when the sUsaMegaADO branch did not run. The first BuscaChave, with
            ' TotalSet True, decides whether anything is sent at all. The second, with TotalSet
            ' False, chooses between Salva(2) and Salva(1).
            With oPontoMovel
                .codPes = PES.lCodPess
                .DataProc = RSC.dtResc
                .Tipo = 6
                .TotalSet = True
                If .BuscaChave Then
                    ' Reloads the person's data so that PES and PTM are filled before the object's
                    ' fields are copied from them.
                    M_fBuscaDadosPessoa(SIT.lCodPess, FPG.CodEmpresa)
                    .Status = 0
                    .id = PES.lNroMatr
                    .Empresa = FPG.CodEmpresa
                    .Filial = PES.iNroFilial
                    .Name = PES.sNomePessoa
                    .CPF = PES.CPFNumeroDigito
                    .PIS = PTM.PIS
                    .CTPS = ""
                    .Cell = PTM.Cell
                    .Email = PTM.Email
                    .DepName = PTM.DepName
                    .IvrRoute = 3
                    .TelAllow = "08000000000"
                    .CarNumber = ""
                    .State = PTM.Estado
                    .DtAdmissao = PES.dtAdmissao
                    Dim sApiKey As String
                    oFAD.CR_fGetParamGEF(2, FPG.CodEmpresa, PES.iNroFilial, 7000, sApiKey)
                    .ApiKey = sApiKey

                    .TotalSet = False
                    If .BuscaChave Then
                        .Salva(2)
                    Else
                        .Salva(1)
                    End If

                    ' A nonzero Retorno only shows a message box, and the function still returns
                    ' True.
                    If .Retorno <> 0 Then
                        MsgBox("Registro não incluido no Ponto Móvel", MsgBoxStyle.Information, "AVISO")
                    End If
                End If
            End With
        End If

        M_fLimpaDados = True

' Shared exit for the success, early-return and error paths. It closes whichever recordset is
' still assigned.
saida:

        If rs IsNot Nothing Then
            rs.Close()
        End If

        rs = Nothing

        Exit Function


' Reports the error with the stage text in sMsg. The rollback happens only while the transaction
' is open.
TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, 0, sMsg)

        If bTrans1 Then
            goCnxA.RollbackTrans()
            bTrans1 = False
        End If

        M_fLimpaDados = False

        Resume saida
    End Function

    'OBJETIVO DESTA FUNÇÃO:
    ' Esta função retorna TRUE ou FALSE para a se a REGRA é independente ou não.

    'PARÂMETROS DE ENTRADA: código da regra.
    Public Function M_f76RegraIndependente(ByVal pCodRegra As String) As Boolean
        ' Returns True only when the rule exists and its regTipo equals 1. A missing rule or any
        ' error leaves the result False.
        On Error GoTo TrataErro

        Dim sSql As String
        Dim rs As ADODB.Recordset

        M_fMsgErro(0, "", 0, "")

        M_f76RegraIndependente = False

        ' The rule code has its single quotes doubled because it sits inside a quoted SQL literal.
        sSql = "SELECT regTipo FROM REM_REGRA WHERE regCodRegra = '" & Replace(pCodRegra, "'", "''") & "'"

        rs = goCnxA.Execute(sSql)

        If Not rs.EOF Then
            If rs.Fields("regTipo").Value = 1 Then
                M_f76RegraIndependente = True
            End If
        End If

Saida:

        If rs IsNot Nothing Then rs.Close()
        rs = Nothing
        Exit Function

' Errors are reported with a fixed stage text, and the function exits through Saida with False.
TrataErro:
        Call M_fMsgErro(Err.Number, Err.Description, 0, "Regra é Independente")

        Resume Saida
    End Function

    'OBJETIVO DESTA FUNÇÃO:
    ' Esta função manipula o formulário de monitoramento do cálculo. Caso o formulário
    ' ainda não tenha sido carregado, irá carregá-lo e exibí-lo. Caso já esteja carregado
    ' irá manipular apenas as variáveis de projeto do Monitor.

    'PARÂMETROS DE ENTRADA: modo (0 - carregar / 1 - manupular variáveis),
    '                       Fase (atividade exercida durante  a execução do programa)
    '                       pProc (procedimento em execução)
    Public Function M_fSetMonitor(ByVal pModo As Short, ByVal pFase As Object, ByVal pProc As String) As Boolean
        ' Errors are silently skipped. The result is always False because nothing ever sets it to
        ' True.
        On Error Resume Next

        M_fSetMonitor = False

        ' Load mode loads, captions and shows fMonitor. Any other mode only updates the two labels
        ' and refreshes, so the form must already have been loaded.
        If pModo = CRP_MOD_SETMONITOR_LOAD Then

            VBLibrary.VB6Methods.Load6(fMonitor)
            fMonitor.WindowState = System.Windows.Forms.FormWindowState.Normal
            fMonitor.Caption = "Monitor do Cálculo"
            fMonitor.lblProc.Caption = pProc
            ' pFase is an Object, and CStr converts it to text for the caption.
            fMonitor.lblTitulo.Caption = CStr(pFase)
            fMonitor.Show(0, Nothing)

        Else

            fMonitor.lblProc.Caption = pProc
            fMonitor.lblTitulo.Caption = CStr(pFase)
            fMonitor.Refresh()
        End If

    End Function

End Module
