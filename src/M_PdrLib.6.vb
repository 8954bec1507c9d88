' Writes the results of one payroll calculation for a person back to the database: vacation
' periods, leave, termination details, calculation log, person situation, and an external agent
' row. Reads are done first on goCnxA to set flags saying whether each target row already exists,
' and each flag later picks INSERT or UPDATE. All main writes then run inside a single transaction
' on a freshly opened goCnxB, which is committed near the end. A few later updates go through
' goCnxA outside that transaction. On error the handler rolls back goCnxB and, for a termination,
' restores the person's earlier situation before returning False.
Imports ADODB

Partial Module M_PdrLib

  ''' <summary>
  ''' pTpFolha picks the branch: 1 for the punitive check, TPFLH_FER for vacation, TPFLH_RES for
  ''' termination. pConexao is stored in M_CnxString for SetaConexaoPDR. Returns True only if every
  ''' step up to the end runs without error.
  ''' </summary>
  Public Function M_fAtualizaDados(pTpFolha As Short, pConexao As String) As Boolean
    ' bCtrlTran is True only while the goCnxB transaction is open, so the error handler knows
    ' whether a rollback is due.
    Dim lCont As Integer, dDtRetRemunerado As Object, bCtrlTran As Boolean
    ' Serves as a return-address stack: the error handler pushes 1, jumps to the restore block,
    ' and the Pop there sends control back to the Return_0 label.
    Dim PDRStack As New System.Collections.Generic.Stack(Of Integer)
    On Error GoTo fAtualizaDados_Erro

    Dim sFunc As String
    ' sFunc is set before each step so the error handler can report which step failed.
    sFunc = ""
    M_fMsgErro(0, "", , "")
    Dim bExisteLogCalc As Boolean      'Identifica se já existe log de cálculo
    Dim bExistePerAquis As Boolean     'Identifica se foi inserido período aquisitivo
    Dim bExisteUsufruicao As Boolean   'Identifica se foi inserida usufruição
    Dim bExisteSit As Boolean          'Identifica se já existe situação de pessoa na data
    Dim bExisteSitLic As Boolean       'Identifica se foi inserida situação de licença
    Dim sCdSitLanc As String

    Dim Rst As Recordset
    Dim vDtFimAqs As Object, vDtAjusteFimAqs As Object
    Dim vDtAjuste As Object
    Dim bTrocaPeriodoAquisitivo As Boolean
    Dim iDiasExcl As Short
    Dim sApiKey As String

    M_fAtualizaDados = False
    ' Must be set before SetaConexaoPDR builds goCnxB from it further down.
    M_CnxString = pConexao

    'Punitivo
    If pTpFolha = 1 Then
      If IsDate(PES.dtIniAqs) Then
        ' The end of the acquisition period is one year after the start, minus one day. For
        ' example, a start on the 1st of a month gives an end on the last day of the previous
        ' month one year later.
        vDtFimAqs = DateAdd("yyyy", 1, PES.dtIniAqs)
        vDtFimAqs = DateAdd("d", -1, vDtFimAqs)
        ' The check runs only when that end falls on or before FPG.DtFimVig, meaning the whole
        ' period lies inside the processed range.
        If DateDiff("d", vDtFimAqs, FPG.DtFimVig) >= 0 Then
          'Verifica se apesar de ser punitivo, deve ajustar para o próximo período embasado na tabela de DUT
          msCmd = "SELECT hfaDiasAntecipacao FROM HIST_FERIAS_AQS  "
          msCmd = msCmd & " WHERE hfaCodPessoa=" & PES.lCodPess
          msCmd = msCmd & " AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(PES.dtIniAqs, M_iClasseBD)

          Rst = goCnxA.Execute(msCmd, , 0)
          If Not Rst.EOF Then
            ' An anticipation of exactly 30 days marks the period for a switch. The new start is
            ' exactly one year after the old one, and it is written to pffPerAquisitivo only after
            ' all other transactional writes.
            If CDbl(oDll.CR_fFormataValor(Rst("hfaDiasAntecipacao").Value)) = 30 Then
              bTrocaPeriodoAquisitivo = True
              vDtAjusteFimAqs = DateAdd("yyyy", 1, PES.dtIniAqs)
            End If
          End If
        End If
      End If
    End If


    ' Rst is set only if the punitive branch ran a query, so it is closed conditionally here.
    If Not Rst Is Nothing Then Rst.Close()
    Rst = Nothing
    sFunc = "Situação: set dos dados"

    ' SIT collects what is later written to LOG_CALCULO and SITUACAO_PESSOA. For vacation it spans
    ' the usage dates and takes its balances from HPA. For termination both dates are the
    ' termination date, with zero balances. For other pTpFolha values only iSituacao is copied and
    ' the other SIT fields keep their earlier values.
    If pTpFolha = TPFLH_FER Then 'férias
      SIT.lCodPess = PES.lCodPess
      SIT.dtIniSit = FER.dtIniUsu
      SIT.dtFimSit = FER.dtFimUsu
      SIT.Saldo = HPA.Saldo
      SIT.Antecip = HPA.Antecip
      SIT.DirMax = HPA.DirMax
      SIT.iSituacao = 2
    ElseIf pTpFolha = TPFLH_RES Then   'rescisao
      SIT.lCodPess = PES.lCodPess
      SIT.dtIniSit = RSC.dtResc
      SIT.dtFimSit = RSC.dtResc
      SIT.Saldo = 0
      SIT.Antecip = 0
      SIT.iSituacao = 3
    Else
      SIT.iSituacao = PES.iSituacao
    End If

    '---------------------------------------------------------------------
    If pTpFolha = TPFLH_FER Or pTpFolha = TPFLH_RES Then
      'Verifica se situação já existe, e caso positivo guarda o código
      sFunc = "Dados: busca situação"
      msCmd = ""
      msCmd = "SELECT sitCodSituacao FROM SITUACAO_PESSOA  "
      msCmd = msCmd & " WHERE sitCodPessoa=" & SIT.lCodPess
      msCmd = msCmd & " AND sitDataInicio=" & oDll.CR_FormatData(SIT.dtIniSit, M_iClasseBD)
      Rst = goCnxA.Execute(msCmd, , 0)

      ' No row means a new situation row is inserted later. Otherwise its code is kept in
      ' sCdSitLanc for the comparison before the update.
      If Rst.EOF Then
        bExisteSit = False
      Else
        bExisteSit = True
        sCdSitLanc = Rst("sitCodSituacao").Value
      End If
      Rst.Close()
      Rst = Nothing
    End If
    '---------------------------------------------------------------------


    sFunc = "Situação: busca log"
    msCmd = ""
    msCmd = "SELECT logCodEmpresa FROM LOG_CALCULO "
    msCmd = msCmd & " WHERE logCodPessoa=" & PES.lCodPess
    msCmd = msCmd & " AND logTpFolha=" & "'" & Replace(FPG.CodFolha, "'", "''") & "'"
    msCmd = msCmd & " AND logCompetencia=" & FPG.Competencia

    ' For vacation the log lookup is narrowed to M_dDtIniVig. The later UPDATE narrows by
    ' SIT.dtIniSit instead.
    If pTpFolha = TPFLH_FER Then msCmd = msCmd & " AND logDataInicio=" & oDll.CR_fFormatData(M_dDtIniVig, M_iClasseBD)

    Rst = goCnxA.Execute(msCmd, , 0)
    If Rst.EOF Then
      bExisteLogCalc = False
    Else
      bExisteLogCalc = True
    End If
    Rst.Close()
    Rst = Nothing

    If pTpFolha = TPFLH_FER Then 'férias
      'Verifica se período aquisitivo já existe
      sFunc = "Dados: busca busca per. aqs."
      msCmd = ""
      msCmd = "SELECT hfaCodPessoa FROM HIST_FERIAS_AQS  "
      msCmd = msCmd & " WHERE hfaCodPessoa=" & PES.lCodPess
      msCmd = msCmd & " AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD)
      Rst = goCnxA.Execute(msCmd, , 0)
      ' Decides between INSERT and UPDATE of HIST_FERIAS_AQS inside the transaction.
      If Rst.EOF Then
        bExistePerAquis = False
      Else
        bExistePerAquis = True
      End If
      Rst.Close()
      Rst = Nothing

      'Verifica se período de fruição já existe, embasado no número e data do início do período aquisitivo
      sFunc = "Dados: busca fruição"
      msCmd = ""
      msCmd = "SELECT hfgCodPessoa FROM HIST_FERIAS_GOZO  "
      msCmd = msCmd & " WHERE hfgCodPessoa=" & PES.lCodPess
      msCmd = msCmd & " AND hfgInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD)
      msCmd = msCmd & " AND hfgNroPeriodoGozo=" & FER.Periodo
      Rst = goCnxA.Execute(msCmd, , 0)
      ' The usage row is keyed by person, acquisition start and FER.Periodo, so each numbered
      ' usage period of the same acquisition period gets its own row.
      If Rst.EOF Then
        bExisteUsufruicao = False
      Else
        bExisteUsufruicao = True
      End If
      Rst.Close()
      Rst = Nothing

      ' Only checked when there is leave and BRD(50).Num is 1, the same condition that later
      ' writes the leave situation. Otherwise bExisteSitLic stays False.
      If FER.Licenca > 0 And BRD(50).Num = 1 Then
        'Verifica se foi inserida situação de Licença Remunerada
        sFunc = "Dados: busca situação lic. rem."
        msCmd = ""
        msCmd = "SELECT sitCodPessoa FROM SITUACAO_PESSOA  "
        msCmd = msCmd & " WHERE sitCodPessoa=" & SIT.lCodPess
        msCmd = msCmd & " AND sitDataInicio=" & oDll.CR_FormatData(FER.dtIniLic, M_iClasseBD)
        Rst = goCnxA.Execute(msCmd, , 0)
        If Not Rst.EOF Then
          bExisteSitLic = True
        End If
        Rst.Close()
      End If
    End If

    Rst = Nothing

    'Exclusão de dias de férias coletivas
    'Exclusão de feriados de período integral de férias
    If BRD(50).Num = 1 Or F_ExclFeriadosFerNormal = 1 And pTpFolha = TPFLH_FER Then
      If M_f77ExisteColunaTabela("SINDICATO_DIAS_EXCL_FCOLET", "*") Then
        sFunc = "Dados: busca dias excluídos férias coletivas"
        msCmd = ""
        ' Count(*) always returns one row. The EOF and DBNull checks just leave iDiasExcl at 0 in
        ' any unusual case.
        msCmd = "SELECT Count(*) As DiasExcl FROM SINDICATO_DIAS_EXCL_FCOLET"
        msCmd = msCmd & " WHERE sdeCodSindicato ='" & Replace(BRD(23).Str, "'", "''") & "'"
        ' BETWEEN includes both ends, so excluded days falling on the first or last usage day are
        ' counted.
        msCmd = msCmd & " AND  sdeDiaExcluido BETWEEN " & oDll.CR_FormatData(FER.dtIniUsu, M_iClasseBD)
        msCmd = msCmd & " AND " & oDll.CR_FormatData(FER.dtFimUsu, M_iClasseBD)
        Rst = goCnxA.Execute(msCmd, , 0)
        If Not Rst.EOF Then
          If IsDBNull(Rst("DiasExcl").Value) Then
            iDiasExcl = 0
          Else
            iDiasExcl = Rst("DiasExcl").Value
          End If
        Else
          iDiasExcl = 0
        End If

        ' Excluded days come off BRD(73) first, clamped at zero. For example, 5 − 3 = 2, while 2 −
        ' 3 is clamped to 0. Only when BRD(73) is 0 are they added to BRD(72) instead, for example
        ' 10 + 3 = 13. These two values then feed hfaDiasSaldo and hfaDiasAntecipacao.
        If BRD(73).Num <> 0 Then
          BRD(73).Num = BRD(73).Num - iDiasExcl
          If BRD(73).Num < 0 Then BRD(73).Num = 0
        Else
          BRD(72).Num = BRD(72).Num + iDiasExcl
        End If

        Rst.Close()
        Rst = Nothing
      End If
    End If

    'Inclusão do período aquisitivo
    If Not IsNothing(goCnxB) Then
      ' State 1 is the ADO open state. Any open goCnxB is closed so the transaction starts on a
      ' new connection.
      If goCnxB.State = 1 Then    'Se já está conectado
        'Efetua o fechamento da conexão
        goCnxB.Close()
      End If
    End If

    goCnxB = New ADODB.ConnectionClass
    SetaConexaoPDR(goCnxB, M_iClasseBD, M_CnxString, False)
    ' The writing stretch runs in one transaction on goCnxB; the error handler rolls it back.
    goCnxB.BeginTrans()
    bCtrlTran = True

    If pTpFolha = TPFLH_FER Then
      If Not bExistePerAquis Then
        sFunc = "Per.Aquis.(Inclusão)"
        msCmd = ""
        msCmd = "INSERT INTO HIST_FERIAS_AQS "
        msCmd = msCmd & "(hfaCodPessoa,hfaInicPerAquisitivo,hfaFimPerAquisitivo,"
        msCmd = msCmd & "hfaQtdeDiasDireito,hfaQtdeFaltas,hfaQtdeDiasPerdidos,hfaDiasSaldo,"
        msCmd = msCmd & "hfaDiasAntecipacao,hfaNroRegistro,hfaCodEmpresa,hfaNroFilial,"
        msCmd = msCmd & "hfaNroMatrExterno) VALUES ("
        msCmd = msCmd & PES.lCodPess & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtIniAqs, M_iClasseBD, "") & ","

        ' When a new acquisition start differs from the current one, the stored end becomes the
        ' day before the new start. For example, a new start on day 11 gives an end on day 10.
        ' Otherwise FER.dtFimAqs is used. The same rule repeats in the UPDATE and in both
        ' HIST_FERIAS_GOZO statements.
        If CDate(FER.dtNovoAqs) = CDate(FER.dtIniAqs) Then
          msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtFimAqs, M_iClasseBD, "") & ","
        Else
          vDtAjuste = DateAdd("d", -1, FER.dtNovoAqs)
          msCmd = msCmd & oDll.CR_FormatDataEdit(vDtAjuste, M_iClasseBD, "") & ","
        End If

        msCmd = msCmd & oDll.CR_DesformatVlr(FER.DirEfet) & ","
        msCmd = msCmd & FER.Faltas & ","
        msCmd = msCmd & FER.DPerdidos & ","

        'Alteração da origem da informação sobre situação de pessoa de HCM para a Situação de Pessoa de RHU
        If BRD(50).Num = 1 Or F_ExclFeriadosFerNormal = 1 And pTpFolha = TPFLH_FER Then 'Exclusão de feriados de período integral de férias
          msCmd = msCmd & oDll.CR_DesformatVlr(BRD(72).Num) & ","
          msCmd = msCmd & oDll.CR_DesformatVlr(BRD(73).Num) & ","
        Else
          msCmd = msCmd & oDll.CR_DesformatVlr(FER.Saldo) & ","
          msCmd = msCmd & oDll.CR_DesformatVlr(FER.Antecip) & ","
        End If
        msCmd = msCmd & PES.lNroReg & ","
        msCmd = msCmd & "'" & Replace(FPG.CodEmpresa, "'", "''") & "',"
        msCmd = msCmd & PES.iNroFilial & ","
        msCmd = msCmd & PES.lNroMatr & ")"
      Else
        sFunc = "Per.Aquis(edição)"
        msCmd = ""
        msCmd = "UPDATE HIST_FERIAS_AQS "
        msCmd = msCmd & " SET hfaQtdeDiasDireito = " & oDll.CR_DesformatVlr(FER.DirEfet) & ","
        msCmd = msCmd & " hfaQtdeFaltas = " & FER.Faltas & ","
        msCmd = msCmd & " hfaQtdeDiasPerdidos = " & FER.DPerdidos & ","

        If CDate(FER.dtNovoAqs) = CDate(FER.dtIniAqs) Then
          msCmd = msCmd & " hfaFimPerAquisitivo = " & oDll.CR_FormatDataEdit(FER.dtFimAqs, M_iClasseBD, "") & ","
        Else
          vDtAjuste = DateAdd("d", -1, FER.dtNovoAqs)
          msCmd = msCmd & " hfaFimPerAquisitivo = " & oDll.CR_FormatDataEdit(vDtAjuste, M_iClasseBD, "") & ","
        End If

        If BRD(50).Num = 1 Or F_ExclFeriadosFerNormal = 1 And pTpFolha = TPFLH_FER Then 'Exclusão de feriados de período integral de férias
          msCmd = msCmd & " hfaDiasSaldo = " & oDll.CR_DesformatVlr(BRD(72).Num) & ","
          msCmd = msCmd & " hfaDiasAntecipacao = " & oDll.CR_DesformatVlr(BRD(73).Num)
        Else
          msCmd = msCmd & " hfaDiasSaldo = " & oDll.CR_DesformatVlr(FER.Saldo) & ","
          msCmd = msCmd & " hfaDiasAntecipacao = " & oDll.CR_DesformatVlr(FER.Antecip)
        End If

        msCmd = msCmd & " WHERE hfaCodPessoa=" & PES.lCodPess
        msCmd = msCmd & " AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD)
      End If
      ' One Execute covers both the INSERT and the UPDATE built above.
      goCnxB.Execute(msCmd, , -1)

      'Inclusão de Número/Período da usufruição
      If Not bExisteUsufruicao Then
        sFunc = "Usufruição(inclusão)"
        msCmd = ""
        msCmd = "INSERT INTO HIST_FERIAS_GOZO "
        msCmd = msCmd & "(hfgCodPessoa,hfgInicPerAquisitivo,hfgFimPerAquisitivo,"
        msCmd = msCmd & "hfgNroPeriodoGozo,hfgInicUsoFruicao,hfgFimUsofruicao,"
        msCmd = msCmd & "hfgDataRetorno,hfgDataPagamento,hfgAbonoPecuniario,"
        msCmd = msCmd & "hfgAdto13Salario,hfgDiasGozados) VALUES ("
        msCmd = msCmd & PES.lCodPess & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtIniAqs, M_iClasseBD, "") & ","

        If CDate(FER.dtNovoAqs) = CDate(FER.dtIniAqs) Then
          msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtFimAqs, M_iClasseBD, "") & ","
        Else
          vDtAjuste = DateAdd("d", -1, FER.dtNovoAqs)
          msCmd = msCmd & oDll.CR_FormatDataEdit(vDtAjuste, M_iClasseBD, "") & ","
        End If

        msCmd = msCmd & FER.Periodo & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtIniUsu, M_iClasseBD, "") & ","
        ' Only for M_CSTGLB "CST0139" does a valid FER.dtFimUsuOIT replace FER.dtFimUsu as the
        ' usage end. A non-date value falls back to dtFimUsu.
        If M_CSTGLB = "CST0139" Then
          If IsDate(FER.dtFimUsuOIT) Then
            msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtFimUsuOIT, M_iClasseBD, "") & ","
          Else
            msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtFimUsu, M_iClasseBD, "") & ","
          End If
        Else
          msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtFimUsu, M_iClasseBD, "") & ","
        End If
        msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtRet, M_iClasseBD, "") & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtPag, M_iClasseBD, "") & ","
        msCmd = msCmd & FER.TemAb & ","
        msCmd = msCmd & FER.Tem13 & ","
        ' The days-used column takes BRD(35).Num, both here and in the UPDATE.
        msCmd = msCmd & oDll.CR_DesformatVlr(BRD(35).Num) & ")"
      Else
        sFunc = "Usufruição(edição)"
        msCmd = ""
        msCmd = "UPDATE HIST_FERIAS_GOZO"
        If CDate(FER.dtNovoAqs) = CDate(FER.dtIniAqs) Then
          msCmd = msCmd & " SET hfgFimPerAquisitivo = " & oDll.CR_FormatDataEdit(FER.dtFimAqs, M_iClasseBD, "") & ","
        Else
          vDtAjuste = DateAdd("d", -1, FER.dtNovoAqs)
          msCmd = msCmd & " SET hfgFimPerAquisitivo = " & oDll.CR_FormatDataEdit(vDtAjuste, M_iClasseBD, "") & ","
        End If
        msCmd = msCmd & " hfgInicUsoFruicao = " & oDll.CR_FormatDataEdit(FER.dtIniUsu, M_iClasseBD, "") & ","

        If M_CSTGLB = "CST0139" Then
          If IsDate(FER.dtFimUsuOIT) Then
            msCmd = msCmd & " hfgFimUsofruicao = " & oDll.CR_FormatDataEdit(FER.dtFimUsuOIT, M_iClasseBD, "") & ","
          Else
            msCmd = msCmd & " hfgFimUsofruicao = " & oDll.CR_FormatDataEdit(FER.dtFimUsu, M_iClasseBD, "") & ","
          End If
        Else
          msCmd = msCmd & " hfgFimUsofruicao = " & oDll.CR_FormatDataEdit(FER.dtFimUsu, M_iClasseBD, "") & ","
        End If
        msCmd = msCmd & " hfgDataRetorno = " & oDll.CR_FormatDataEdit(FER.dtRet, M_iClasseBD, "") & ","
        msCmd = msCmd & " hfgDataPagamento = " & oDll.CR_FormatDataEdit(FER.dtPag, M_iClasseBD, "") & ","
        msCmd = msCmd & " hfgAbonoPecuniario = " & FER.TemAb & ","
        msCmd = msCmd & " hfgAdto13Salario = " & FER.Tem13 & ","
        msCmd = msCmd & " hfgDiasGozados = " & oDll.CR_DesformatVlr(BRD(35).Num)

        msCmd = msCmd & " WHERE hfgCodPessoa=" & PES.lCodPess
        msCmd = msCmd & " AND hfgInicPerAquisitivo=" & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD)
        msCmd = msCmd & " AND hfgNroPeriodoGozo=" & FER.Periodo
      End If

      goCnxB.Execute(msCmd, , -1)

      ' Skipped only for M_CSTGLB "CST0200" with person type "FT". That case is handled after the
      ' commit from the stored balance instead.
      If M_CSTGLB <> "CST0200" Or (M_CSTGLB = "CST0200" And PES.sTpPessoa <> "FT") Then
        ' A zero balance in both FER.Saldo and BRD(72) means the period is used up, so the
        ' person's current acquisition start is moved to FER.dtNovoAqs.
        If (FER.Saldo = 0 And BRD(72).Num = 0) Then
          sFunc = "Férias: atualização do cadastro"
          'Chamando fCalcGoz só para adiantar
          M_SArg.Data = FER.dtNovoAqs
          M_s76Push(0)
          vDtFimAqs = DateAdd("yyyy", 1, FER.dtNovoAqs)
          vDtFimAqs = DateAdd("d", -1, vDtFimAqs)
          M_SArg.Data = vDtFimAqs
          M_s76Push(0)
          'Antecipar gozo
          M_SArg.Num = 1
          M_s76Push(1)

          'TRATAMENTO DO AFASTADO QUE RETORNOU NO ÚLTIMO DIA DO PERÍODO
          'PARA QUE O PERÍODO A GOZAR INICIE NO DIA SEGUINTE AO RETORNO
          If f0047() > 180 Then
            ' Reset so IsDate fails unless the lookup returns a real date.
            dDtRetRemunerado = ""

            dDtRetRemunerado = M_f76GetDtRetornoAfast(PES.lCodPess, FER.dtNovoAqs, vDtFimAqs)
            If IsDate(dDtRetRemunerado) Then
              FER.dtNovoAqs = DateAdd("d", 1, dDtRetRemunerado)
            End If
          End If

          msCmd = ""
          msCmd = "UPDATE PESSOA_FIS_FUNC"
          msCmd = msCmd & " SET pffPerAquisitivo = " & oDll.CR_FormatDataEdit(FER.dtNovoAqs, M_iClasseBD, "")
          msCmd = msCmd & " WHERE pffCodPessoa=" & PES.lCodPess

          goCnxB.Execute(msCmd, , -1)
        End If
      End If

      'Inclusão de período de licença remunerada
      If (FER.Licenca > 0 And BRD(50).Num = 1) Then
        If Not bExisteSitLic Then
          sFunc = "Situação: incl. Lic. Rem."
          msCmd = ""
          msCmd = "INSERT INTO SITUACAO_PESSOA"
          msCmd = msCmd & "(sitCodPessoa,sitDatainicio,sitDataFim,sitCodSituacao)"
          msCmd = msCmd & " VALUES ("
          msCmd = msCmd & SIT.lCodPess & ","
          msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtIniLic, M_iClasseBD, "") & ","
          msCmd = msCmd & oDll.CR_FormatDataEdit(FER.dtFimLic, M_iClasseBD, "") & ","
          msCmd = msCmd & "'12'" & ")"
        Else     'edição
          sFunc = "Situação: edição Lic. Rem."
          msCmd = ""
          msCmd = "UPDATE SITUACAO_PESSOA"
          msCmd = msCmd & " SET sitDataFim = " & oDll.CR_FormatDataEdit(FER.dtFimLic, M_iClasseBD, "") & ","
          msCmd = msCmd & " sitCodSituacao = '12'"
          msCmd = msCmd & " WHERE sitCodPessoa=" & SIT.lCodPess
          msCmd = msCmd & " AND sitDataInicio=" & oDll.CR_FormatData(FER.dtIniLic, M_iClasseBD)
        End If

        goCnxB.Execute(msCmd, , -1)
      End If
      '
    ElseIf pTpFolha = TPFLH_RES Then
      sFunc = "Rescisão: atualização do cadastro"
      msCmd = ""
      msCmd = "UPDATE PESSOA_FIS_FUNC"
      ' A DBNull notice date is written as SQL NULL instead of being passed to the date formatter.
      If IsDBNull(RSC.dtIniAvi) Then
        msCmd = msCmd & " SET pffDtAvisoPrevio = NULL,"
      Else
        msCmd = msCmd & " SET pffDtAvisoPrevio = " & oDll.CR_FormatDataEdit(RSC.dtIniAvi, M_iClasseBD, "") & ","
      End If
      msCmd = msCmd & " pffCodMotivoSaida = '" & Replace(RSC.CodMotivo, "'", "''") & "',"
      msCmd = msCmd & " pffRAISCausaResc = '" & Replace(RSC.CausaRAIS, "'", "''") & "',"
      msCmd = msCmd & " pffFGTSCausaResc = '" & Replace(RSC.CausaFGTS, "'", "''") & "',"
      msCmd = msCmd & " pffCAGEDCausaResc = '" & Replace(RSC.CausaCAGED, "'", "''") & "',"
      msCmd = msCmd & " pffCausaResc = '" & Replace(RSC.CausaRsc, "'", "''") & "',"
      msCmd = msCmd & " pffAvisoIndenizado = " & RSC.AvInden & ","
      msCmd = msCmd & " pffDtRescisao =" & oDll.CR_FormatDataEdit(RSC.dtResc, M_iClasseBD, "")
      msCmd = msCmd & " WHERE pffCodPessoa=" & PES.lCodPess

      goCnxB.Execute(msCmd, , -1)

      '
    End If

    ' For M_CSTGLB "CST0139" on a non-complementary payroll, existing history rows for the person
    ' are removed through sRemoveHistRescLP before sGravaLPPendentes writes the pending records.
    If M_CSTGLB = "CST0139" Then
      'Registros em LP_PENDENTES_RESCISAO
      If FPG.FolhaComplem = 0 Then
        If ExisteHistRescLP(PES.lCodPess) Then
          sRemoveHistRescLP()
        End If

        sGravaLPPendentes()
      End If
      '
    End If

    'Inclusão da última situação para matrícula em MATRICULA_EXTERNA
    sFunc = "Última situação: atualização"

    ' Without a date in BRD(20).Data the last situation is always updated. With one, the check
    ' below applies.
    If Not IsDate(BRD(20).Data) Then
      msCmd = ""
      msCmd = "UPDATE MATRICULA_EXTERNA"
      msCmd = msCmd & " SET mteUltSituacao='" & SIT.iSituacao & "'"
      msCmd = msCmd & " WHERE mteCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'"
      msCmd = msCmd & " AND mteNroFilial = " & PES.iNroFilial
      msCmd = msCmd & " AND mteCodAgrupMatr = '" & Replace(Trim(PES.CdAgrupMatr), "'", "''") & "'"
      msCmd = msCmd & " AND mteCandidato =0"
      msCmd = msCmd & " AND mteCodPessoa=" & PES.lCodPess

      goCnxB.Execute(msCmd, , -1)
    Else
      'Não atualiza a última situação para folha complementar
      If FPG.FolhaComplem <> 1 And FPG.TpFolhaESocial <> 5 Or (FPG.FolhaComplem = 1 And F_AbrangFolhaComplem <> 2) Then
        msCmd = ""
        msCmd = "UPDATE MATRICULA_EXTERNA"
        msCmd = msCmd & " SET mteUltSituacao='" & SIT.iSituacao & "'"
        msCmd = msCmd & " WHERE mteCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'"
        msCmd = msCmd & " AND mteNroFilial = " & PES.iNroFilial
        msCmd = msCmd & " AND mteCodAgrupMatr = '" & Replace(Trim(PES.CdAgrupMatr), "'", "''") & "'"
        msCmd = msCmd & " AND mteCandidato =0"
        msCmd = msCmd & " AND mteCodPessoa=" & PES.lCodPess
        goCnxB.Execute(msCmd, , -1)
      End If
    End If

    'Integração de agentes com o Mega na rescisão
    If Not bExisteLogCalc Then
      If Val(sUsaMegaADO) = 1 And Trim(SIT.iSituacao) = "3" Then
        Rst = goCnxB.Execute("select PESENDESTADO from pessoa_pess where PESCODPESSOA=" & PES.lCodPess, , 0)
        If Not Rst.EOF Then
          sUF = Rst("PESENDESTADO").Value
          ' The CPF digits are converted to an unsigned integer and masked, so an 11-digit value
          ' becomes three groups of three digits with dots, a dash and the last two digits. A
          ' non-numeric value raises an error and rolls the transaction back.
          Rst = goCnxB.Execute("Select * from " & Owner & "ADO_INT_AGENTES where AGN_ST_CPF = '" & Convert.ToUInt64(PES.CPFNumeroDigito).ToString("000\.000\.000\-00") & "'", , 0)
          If Rst.EOF Then
            ' sOperacao already contains its quotes, 'I' when no agent row has this CPF and 'U'
            ' otherwise, so it is concatenated into the VALUES list as is.
            sOperacao = "'I'"
          Else
            sOperacao = "'U'"
          End If
          ' Fetches the branch value into sFilMega, which is stored as AGN_ST_CNPJ_EMPRESA.
          oFAD.CR_fGetParamGEF(2, FPG.CodEmpresa, PES.iNroFilial, 6342, sFilMega)

          msCmd = ""
          msCmd = "Insert into " & Owner & "ADO_INT_AGENTES(INT_ST_OPERACAO,INT_DT_OPERACAO,INT_DT_PROCESSAMENTO,AGN_ST_CPF,AGN_ST_NOME,"
          msCmd = msCmd & "AGN_CH_TIPOPESSOAFJ,UF_ST_SIGLA,PA_ST_SIGLA,AGN_ST_STATUS,AGN_DT_INICIOMOV,AGN_ST_CNPJ_EMPRESA,FNC_ST_ALTERNATIVO)"
          msCmd = msCmd & " values("
          msCmd = msCmd & sOperacao & ","
          msCmd = msCmd & oDll.CR_fFormatDataEdit(Today, M_iClasseBD, "")
          msCmd = msCmd & ",Null,"
          msCmd = msCmd & "'" & Convert.ToUInt64(PES.CPFNumeroDigito).ToString("000\.000\.000\-00") & "',"
          msCmd = msCmd & "'" & Replace(PES.sNomePessoa, "'", "''") & "',"
          msCmd = msCmd & "'F',"
          msCmd = msCmd & "'" & Replace(sUF, "'", "''") & "',"
          msCmd = msCmd & "'BRA',"
          msCmd = msCmd & "'I',"
          msCmd = msCmd & oDll.CR_fFormatDataEdit(PES.dtAdmissao, M_iClasseBD, "") & ","
          msCmd = msCmd & "'" & Replace(sFilMega, "'", "''") & "',"
          msCmd = msCmd & "'" & Replace(PES.sCodCargo, "'", "''") & "')"
          goCnxB.Execute(msCmd, , -1)
        End If
      End If
    End If

    'Caso necessário, inclui ou atualiza o log e a situação de pessoa
    If pTpFolha = TPFLH_FER Or pTpFolha = TPFLH_RES Then
      ' The log row is keyed by person, payroll code and competence, plus the start date for
      ' vacation. Existing rows get new end date, previous situation and balances. New rows get
      ' all of these plus company and start date.
      If bExisteLogCalc Then
        sFunc = "Férias: atualização do Log"
        msCmd = ""
        msCmd = "UPDATE LOG_CALCULO SET"
        msCmd = msCmd & " logDataFim = " & oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ","
        msCmd = msCmd & " logSitAnterior =" & PES.iSituacao & ","
        'Motivo DT Início do Per. Aquis. Anterior
        If pTpFolha = TPFLH_FER Then
          ' Only vacation records the previous acquisition start. Termination stores NULL.
          msCmd = msCmd & " logDtIniPerAqsAnt =" & oDll.CR_FormatDataEdit(PES.dtIniAqs, M_iClasseBD, "") & ","
        Else
          msCmd = msCmd & " logDtIniPerAqsAnt = Null,"
        End If
        '

        msCmd = msCmd & " logDirMaxFer=" & oDll.CR_DesformatVlr(SIT.DirMax) & ","
        msCmd = msCmd & " logSaldoFer=" & oDll.CR_DesformatVlr(SIT.Saldo) & ","
        msCmd = msCmd & " logAntecFer=" & oDll.CR_DesformatVlr(SIT.Antecip)
        msCmd = msCmd & " WHERE logCodPessoa=" & PES.lCodPess
        msCmd = msCmd & " AND logTpFolha=" & "'" & Replace(FPG.CodFolha, "'", "''") & "'"
        msCmd = msCmd & " AND logCompetencia=" & FPG.Competencia

        ' For vacation the key uses SIT.dtIniSit, which equals FER.dtIniUsu.
        If pTpFolha = TPFLH_FER Then msCmd = msCmd & " AND logDataInicio=" & oDll.CR_fFormatData(SIT.dtIniSit, M_iClasseBD)
      Else
        sFunc = "Férias: inclusão do Log"
        msCmd = ""
        msCmd = "INSERT INTO LOG_CALCULO"
        msCmd = msCmd & "(logCodEmpresa,logCodPessoa,logTpFolha,logCompetencia,"
        msCmd = msCmd & "logDataInicio,logDataFim,logSitAnterior,logDtIniPerAqsAnt,"
        msCmd = msCmd & "logSaldoFer,logAntecFer,logDirMaxFer)"
        msCmd = msCmd & " VALUES ("
        msCmd = msCmd & "'" & Replace(FPG.CodEmpresa, "'", "''") & "',"
        msCmd = msCmd & PES.lCodPess & ","
        msCmd = msCmd & "'" & Replace(FPG.CodFolha, "'", "''") & "',"
        msCmd = msCmd & FPG.Competencia & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(SIT.dtIniSit, M_iClasseBD, "") & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ","
        msCmd = msCmd & PES.iSituacao & ","
        'Motivo DT Início do Per. Aquis. Anterior - Controle no Log
        If pTpFolha = TPFLH_FER Then
          msCmd = msCmd & oDll.CR_FormatDataEdit(PES.dtIniAqs, M_iClasseBD, "") & ","
        Else
          msCmd = msCmd & "NULL" & ","
        End If
        '
        msCmd = msCmd & oDll.CR_DesformatVlr(SIT.Saldo) & ","
        msCmd = msCmd & oDll.CR_DesformatVlr(SIT.Antecip) & ","
        msCmd = msCmd & oDll.CR_DesformatVlr(SIT.DirMax) & ")"
      End If

      goCnxB.Execute(msCmd, , -1)

      'Efetua a gravação da situação do funcionário
      If Not bExisteSit Then
        sFunc = "Situação: inclusão de registro"

        msCmd = ""
        msCmd = "INSERT INTO SITUACAO_PESSOA"
        msCmd = msCmd & "(sitCodPessoa,sitDatainicio,sitDataFim,sitCodSituacao)"
        msCmd = msCmd & " VALUES ("
        msCmd = msCmd & SIT.lCodPess & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(SIT.dtIniSit, M_iClasseBD, "") & ","
        msCmd = msCmd & oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ","
        msCmd = msCmd & "'" & SIT.iSituacao & "')"
        goCnxB.Execute(msCmd, , -1)
      Else
        ' An existing row is left alone only when both its stored code and the new situation are
        ' 1. Any other pair rewrites its end date and code.
        If ((Trim(sCdSitLanc) <> "1") Or (SIT.iSituacao <> 1)) Then
          sFunc = "Situação: edição de registro"

          msCmd = ""
          msCmd = "UPDATE SITUACAO_PESSOA"
          msCmd = msCmd & " SET sitDataFim = " & oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ","
          msCmd = msCmd & " sitCodSituacao = '" & SIT.iSituacao & "'"
          msCmd = msCmd & " WHERE sitCodPessoa=" & SIT.lCodPess
          msCmd = msCmd & " AND sitDataInicio=" & oDll.CR_FormatData(SIT.dtIniSit, M_iClasseBD)

          goCnxB.Execute(msCmd, , -1)
        End If
      End If
    End If

    'Atualiza o período aquisitivo
    If bTrocaPeriodoAquisitivo = True Then
      msCmd = ""
      msCmd = "UPDATE PESSOA_FIS_FUNC SET pffPerAquisitivo = " & oDll.CR_FormatDataEdit(vDtAjusteFimAqs, M_iClasseBD, "")
      msCmd = msCmd & " WHERE pffCodPessoa=" & PES.lCodPess

      goCnxB.Execute(msCmd, , -1)

      M_sWriteStatus("** Troca de Período Aquisitivo: " & vDtAjusteFimAqs)
      M_sWriteStatus("** Matr:" & PES.lNroMatr & " (Filial: " & BRD(9).Num & ")")
    End If

    ' After the commit bCtrlTran is cleared, so later failures no longer roll anything back. The
    ' writes below go through goCnxA outside the transaction.
    goCnxB.CommitTrans()
    bCtrlTran = False


    ' For "CST0200" "FT" people the acquisition start moves forward by one year when the period
    ' lies inside the processed range and its stored hfaDiasSaldo is 0. This reads the balance
    ' written in the transaction just committed.
    If M_CSTGLB = "CST0200" And PES.sTpPessoa = "FT" Then
      If IsDate(PES.dtIniAqs) Then
        vDtFimAqs = DateAdd("yyyy", 1, PES.dtIniAqs)
        vDtFimAqs = DateAdd("d", -1, vDtFimAqs)
        If DateDiff("d", vDtFimAqs, FPG.DtFimVig) >= 0 Then
          msCmd = ""
          msCmd = "SELECT hfaDiasSaldo FROM HIST_FERIAS_AQS WHERE hfaCodPessoa=" & PES.lCodPess
          msCmd = msCmd & " AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(PES.dtIniAqs, M_iClasseBD)

          Rst = goCnxA.Execute(msCmd, , 0)
          If Not Rst.EOF Then
            If CDbl(oDll.CR_fFormataValor(Rst("hfaDiasSaldo").Value)) = 0 Then
              vDtAjusteFimAqs = DateAdd("yyyy", 1, PES.dtIniAqs)

              msCmd = ""
              msCmd = "UPDATE PESSOA_FIS_FUNC SET pffPerAquisitivo = " & oDll.CR_FormatDataEdit(vDtAjusteFimAqs, M_iClasseBD, "")
              msCmd = msCmd & " WHERE pffCodPessoa=" & PES.lCodPess

              goCnxA.Execute(msCmd, , -1)

              M_sWriteStatus("** Troca de Período Aquisitivo: " & vDtAjusteFimAqs)
              M_sWriteStatus("** Matr:" & PES.lNroMatr & " (Filial: " & BRD(9).Num & ")")
            End If
          End If
        End If
      End If
    End If

    ' Like the agent integration, this runs only for situation 3 without a prior log, and only
    ' when sUsaPontoMovel is "S" in any case with surrounding spaces.
    If Not bExisteLogCalc Then
      If Trim(UCase(sUsaPontoMovel)) = "S" And Trim(SIT.iSituacao) = "3" Then
        With oPontoMovel
          .codPes = PES.lCodPess
          .TotalSet = True
          ' The first BuscaChave, with TotalSet True, decides whether to proceed. After the fields
          ' are filled and TotalSet is False, a second BuscaChave picks Salva(2) when found and
          ' Salva(1) otherwise.
          If .BuscaChave() Then
            M_fBuscaDadosPessoa(PES.lCodPess, FPG.CodEmpresa)
            .DataProc = RSC.dtResc
            .Tipo = 5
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
            .DtAdmissao = BRD(6).Data
            ' The API key is read from a parameter into sApiKey just before being assigned.
            oFAD.CR_fGetParamGEF(2, FPG.CodEmpresa, PES.iNroFilial, 7000, sApiKey)
            .ApiKey = sApiKey

            .TotalSet = False
            If .BuscaChave() Then
              .Salva(2)
            Else
              .Salva(1)
            End If
            ' A non-zero Retorno only shows a message box. The function still returns True.
            If .Retorno <> 0 Then     ' 0 = operacao OK
              MsgBox("Registro não incluido no Ponto Móvel", vbInformation, "AVISO")
            End If
          End If
        End With
      End If
    End If

    If M_MovPessVincQdrVagas = 1 And pTpFolha = TPFLH_RES Then
      ' For termination, the vacancy held by the person is looked up and then marked as free. The
      ' found vacancy number is passed through lCont.
      lCont = M_fVagaQuadroVagasBuscaVagaOcupante(FPG.CodEmpresa, PES.lCodPess)
      M_fVagaQuadroVagasMarcaDesocupada(FPG.CodEmpresa, lCont)
    End If

    'Depois do processo do cálculo, refletir no cadastro de pessoas.
    'Se o contrato do colaborador vencer, setar o valor do tipo de contrato dele
    'para ser a mesma lógica do cálculo
    If M_CodTipoContratoAnterior <> "" And M_CodTipoContratoNovo <> "" Then
      If pTpFolha <> TPFLH_RES Then
        ' InStr tests whether the person's contract type appears anywhere inside
        ' M_CodTipoContratoAnterior, so that value may hold several codes. An empty TipoContrato
        ' makes InStr return 1 and passes the test.
        If InStr(M_CodTipoContratoAnterior, PES.TipoContrato) <> 0 Then
          If PES.TipoContrato <> M_CodTipoContratoNovo Then
            If (IsDate(PES.DtTermProrrogContr)) Then
              ' Both dates are formatted as zero-padded "yyyy/MM/dd", so string order equals date
              ' order, and ending on the last day of the range still qualifies. The extension end
              ' date is checked before the plain contract end.
              If (Format(CType(PES.DtTermProrrogContr, Date), "yyyy/MM/dd") <= Format(CType(FPG.DtFimVigOrig, Date), "yyyy/MM/dd")) Then 'Se a data do término do contrato de trabalho for menor ou igual ao período da competência, atualiza o cadastro da pessoa
                msCmd = ""
                msCmd = "UPDATE PESSOA_FUNC SET pfuTipoContrato = '" & Replace(M_CodTipoContratoNovo, "'", "''") & "'"
                msCmd = msCmd & " WHERE pfuCodPessoa=" & PES.lCodPess
                goCnxA.Execute(msCmd, , -1)
              End If
            ElseIf (IsDate(PES.DtTerminoContrato)) Then
              If (Format(CType(PES.DtTerminoContrato, Date), "yyyy/MM/dd") <= Format(CType(FPG.DtFimVigOrig, Date), "yyyy/MM/dd")) Then 'Se a data do término do contrato de trabalho for menor ou igual ao período da competência, atualiza o cadastro da pessoa
                msCmd = ""
                msCmd = "UPDATE PESSOA_FUNC SET pfuTipoContrato = '" & Replace(M_CodTipoContratoNovo, "'", "''") & "'"
                msCmd = msCmd & " WHERE pfuCodPessoa=" & PES.lCodPess
                goCnxA.Execute(msCmd, , -1)
              End If
            End If
          End If
        End If
      End If
    End If

    ' Reached only if every step above ran without error.
    M_fAtualizaDados = True

L_FIM_M_fAtualizaDados:
    ' Shared exit for success and error paths. It closes whatever recordset is still assigned.
    If Not Rst Is Nothing Then Rst.Close()
    Rst = Nothing
    Exit Function

fAtualizaDados_Erro:
    ' Reports the error with the last sFunc label and then rolls back the open goCnxB transaction,
    ' if any.
    M_fMsgErro(Err.Number, Err.Description, , sFunc)
    If bCtrlTran Then
      goCnxB.RollbackTrans()
      bCtrlTran = False
    End If

    'Na rescisão, restaura a situação anterior da pessoa
    If pTpFolha = TPFLH_RES Then
      ' Only termination pushes a return marker and runs the restore block. Other types fall
      ' straight through to Return_0.
      PDRStack.Push(1)
      GoTo Tratamento_De_GoTo
    End If

Tratamento_De_GoTo_Return_0:
    ' Return_0 sets the result to False, and Resume clears the error state before jumping to the
    ' shared exit.
    M_fAtualizaDados = False
    Resume L_FIM_M_fAtualizaDados
Tratamento_De_GoTo:
    ' Writes back M_sUltSitPessoa, or M_sCdSitPessoa when that is blank, as the last situation in
    ' MATRICULA_EXTERNA. This uses goCnxA, so it stands even though goCnxB was rolled back.
    If Trim(M_sUltSitPessoa) <> "" Or Trim(M_sCdSitPessoa) <> "" Then
      msCmd = ""
      msCmd = "UPDATE MATRICULA_EXTERNA"
      If Trim(M_sUltSitPessoa) <> "" Then
        msCmd = msCmd & " SET mteUltSituacao='" & Replace(M_sUltSitPessoa, "'", "''") & "'"
      Else
        msCmd = msCmd & " SET mteUltSituacao='" & Replace(M_sCdSitPessoa, "'", "''") & "'"
      End If
      msCmd = msCmd & " WHERE mteCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'"
      msCmd = msCmd & " AND mteNroFilial = " & PES.iNroFilial
      msCmd = msCmd & " AND mteCodAgrupMatr = '" & Replace(Trim(PES.CdAgrupMatr), "'", "''") & "'"
      msCmd = msCmd & " AND mteCandidato =0"
      msCmd = msCmd & " AND mteCodPessoa=" & PES.lCodPess

      goCnxA.Execute(msCmd, , -1)
    End If
    '
    If IsDate(M_dDtSitPessoa) Then
      msCmd = ""
      msCmd = "SELECT sitCodSituacao FROM SITUACAO_PESSOA  "
      msCmd = msCmd & " WHERE sitCodPessoa=" & SIT.lCodPess
      msCmd = msCmd & " AND sitDataInicio=" & oDll.CR_FormatData(M_dDtSitPessoa, M_iClasseBD)

      Rst = goCnxA.Execute(msCmd, , 0)

      If Not Rst.EOF Then
        msCmd = ""
        msCmd = "UPDATE SITUACAO_PESSOA SET sitCodSituacao = '" & Replace(M_sCdSitPessoa, "'", "''") & "'"
        msCmd = msCmd & " WHERE sitCodPessoa=" & SIT.lCodPess
        msCmd = msCmd & " AND sitDataInicio=" & oDll.CR_FormatData(M_dDtSitPessoa, M_iClasseBD)

        goCnxA.Execute(msCmd, , -1)
      End If
    End If
    '
    If PDRStack.Count = 0 Then Err.Raise(3)
    ' Popping 1 returns control to Return_0, which ends the function with False.
    Select Case PDRStack.Pop()
      Case 1
        GoTo Tratamento_De_GoTo_Return_0
    End Select

  End Function
End Module
