Imports CRLib80
Imports VBLibrary

Partial Public Class CRProcessadorLDR
  Implements System.IDisposable

  ''' <summary>
  ''' Runs the payroll calculation. In normal mode it handles one company with the filters held in
  ''' the m-fields. In global mode it handles each ';'-terminated code in mCodEmpresa. For each
  ''' company it loads parameters, situations, base maps and rubrics, then selects people through an
  ''' ADO recordset. For each person it fills the BRD registers, runs every rubric rule in OrdCalc
  ''' order and writes the financial record. Control moves by labels: ProxReg to the next person,
  ''' ProxEmpresa/NovaEmpresa to the next company, Trata10120 and CancelP to stop, and FechaP to
  ''' release the shared arrays and raise Resposta.
  ''' </summary>
  Public Sub CR_Calcula(ByVal pModo As crEnumModoCalculo)

    ' Return stack for the Trata10215 block, which fills the person registers. A caller pushes a
    ' code and jumps there, and RetornaPilha pops the code to choose the label to return to. Code
    ' 1 returns to calc12. An empty stack on return raises error 3 into TrataErro.
    Dim ArrPilha As Stack(Of Integer) = New Stack(Of Integer)

    ' Any runtime error below goes to TrataErro, which reports it with Erl() and resumes at
    ' FechaP. Erl() reports the last numeric label passed, so the numeric labels spread through
    ' the method locate the failing step in the error text.
    On Error GoTo TrataErro

    Dim RS As ADODB.Recordset = Nothing
    Dim iRet As Short, sCampo As String = "", dRefer As String = ""
    Dim fMes As Single, fDias As Single
    Dim iInm As Short
    Dim hErro As Short = M_fMsgErro(0, "", crEnumTipoErro.crTSistema, "")
    Dim sFlt As String = ""
    Dim iContBase As Double, iContRub As Double
    Dim nTotReg As Integer
    Dim nFator As Double
    Dim nPercParcial As Short, iOrd As Short
    Dim sSitCodigo As String = ""
    Dim iTrt As Short, wTipoFolhaFer As Short
    Dim wRegraCalc As String = ""
    Dim SubSQL As New System.Text.StringBuilder()
    Dim nTSrv As Short, nAvPrv As Short, iNroAvos As Short
    ' sTrt names the current phase and is passed into every error message, so each phase updates
    ' it before its work starts.
    Dim sTrt As String = "Inicialização"
    Dim wReplicaRForm As Boolean
    Dim sDtAlter As String = ""
    Dim iDiasAfast As Short
    Dim sRef As String = ""
    Dim sMesRef As String = ""
    Dim sMsgExcl As String = ""
    Dim iCont As Short
    Dim sTpSalESocial As String = ""
    Dim CompetPROC As String = ""
    Dim sDtOriCidReincidente As String = ""
10210:
    Dim sLotacaoMO As String = ""
10215:
    Dim sCodPessMO As String = ""
10220:
    Dim sIdFolha As String = ""
    Dim sFimAqs As String
    Dim iSuspContr As Short
    Dim sObs As String = ""
    Dim nValefeicao As Double
    Dim iAltCadastro As Short
    Dim I As Short, J As Short
    Dim fMediaCalc As Double
    Dim nPercentual As Short
    Dim iDirTipoFolha As Short
    Dim CompetProxProc As Integer
    Dim FolhaProc As Short, FolhaProxProc As Short
    Dim iCidEftvReincidente As Short
    Dim nHrsFerColetAbonoPerdHex As Short, nHrsFerColetNAbonoPerdHex As Short, nHrsFerColetAntecipNaoRec As Short
    Dim iRetPilha As Integer

    'limpa condiçao de erro
10225:
    hErro = M_fMsgErro(0, "", crEnumTipoErro.crTSistema, "")
10230:
    sTrt = "Inicialização"

    'limpa o recordset
10235:
    RS = Nothing

    'processamento cancelado pelo comando esc
10240:
    M_iCancelado = False

    ' Nothing is opened or allocated yet, so an uninitialized component goes straight to
    ' Trata10120. In normal mode that leads to FechaP, which still raises Resposta with the error.
    If Not mInicializado Then
      hErro = M_fMsgErro(1019, "Componente não inicializado!", crEnumTipoErro.crTErro, sTrt)
      GoTo Trata10120
    End If

    Dim NroMatr As ADODB.Field
    Dim CodFil As ADODB.Field
    Dim NomePess As ADODB.Field
    Dim CdAgrupMatr As ADODB.Field
    Dim CodPess As ADODB.Field
    Dim RefMesFer As ADODB.Field
    Dim TpSal As ADODB.Field
    Dim CodLotacao As ADODB.Field
    Dim DtAdmissao As ADODB.Field
    Dim RefMes13 As ADODB.Field
    Dim RefPPTo As ADODB.Field
    Dim CodPessMO As ADODB.Field
    Dim TipoContrato As ADODB.Field
    Dim AcJud As ADODB.Field
    Dim DtTerminoContrato As ADODB.Field
    Dim DtTermProrrogContr As ADODB.Field
    Dim CodGRPSTermin As ADODB.Field
    Dim CodManad As ADODB.Field
    Dim CalcDeslig As ADODB.Field
    Dim ESIndMV As ADODB.Field
    Dim ESIndSimples As ADODB.Field
    Dim ESCodCateg As ADODB.Field
    Dim ESGrauExp As ADODB.Field
    Dim DtIniAqs As ADODB.Field
    Dim CodHorario As ADODB.Field
    Dim CodCargo As ADODB.Field
    Dim CodSindicato As ADODB.Field
    Dim AuxSaude As ADODB.Field
    Dim CodGRPS As ADODB.Field
    Dim DtIniPer As ADODB.Field
    Dim DtRescisao As ADODB.Field
    Dim NroGRFP As ADODB.Field
    Dim CEIrr As ADODB.Field
    Dim NroReg As ADODB.Field
    Dim TpBenef As ADODB.Field
    Dim CodTabSal As ADODB.Field
    Dim DtVigTabSal As ADODB.Field
    Dim Classe As ADODB.Field
    Dim VrSal As ADODB.Field
    Dim DiasVT As ADODB.Field
    Dim DtOpcao As ADODB.Field
    Dim IdMatrESocial As ADODB.Field
    Dim IdMatrESocialTx As ADODB.Field
    Dim CodTime As ADODB.Field
    Dim TpPessoa As ADODB.Field
    Dim CodFilCalc As ADODB.Field
    Dim NroDepEstu As ADODB.Field
    Dim Sexo As ADODB.Field
    Dim CepRais As ADODB.Field
    Dim CodClasse As ADODB.Field
    Dim DtNasc As ADODB.Field
    Dim CPF As ADODB.Field
    Dim CodPessClt As ADODB.Field
    Dim PesFisJuridica As ADODB.Field
    Dim CadNors As ADODB.Field

    'campos de férias
    Dim DtIniUsu As ADODB.Field
    Dim DtFimUsu As ADODB.Field
    Dim DtPagFer As ADODB.Field
    Dim DtIniAqsFer As ADODB.Field
    Dim DtFimAqsFer As ADODB.Field
    Dim DtFimOit As ADODB.Field
    Dim DtRetFer As ADODB.Field
    Dim DiasGozo As ADODB.Field
    Dim DiasAbono As ADODB.Field
    Dim TemAbono As ADODB.Field
    Dim Tem13 As ADODB.Field
    Dim PeriodoFer As ADODB.Field
    Dim SaldoFer As ADODB.Field
    Dim AntecipFer As ADODB.Field
    Dim TratPAQ As ADODB.Field
    Dim CalcFixo As ADODB.Field
    Dim DirProg As ADODB.Field

    'campos de rescisão
    Dim DtResPessCle As ADODB.Field
    Dim AvInden As ADODB.Field
    Dim DtPagRes As ADODB.Field
    Dim DtIniAvi As ADODB.Field
    Dim DtFimAvi As ADODB.Field
    Dim AvFerProp As ADODB.Field
    Dim Av13Sal As ADODB.Field
    Dim AvFerVenc As ADODB.Field
    Dim TServico As ADODB.Field
    Dim CausaRsc As ADODB.Field
    Dim DiasFimCtr As ADODB.Field
    Dim DiasAviso As ADODB.Field
    Dim CausaRAIS As ADODB.Field
    Dim CausaFGTS As ADODB.Field
    Dim CausaCAGED As ADODB.Field
    Dim CodMotivo As ADODB.Field
    Dim DtIniAqsRes As ADODB.Field
    Dim NotPrev As ADODB.Field

    Dim EOF_ As Boolean

    ' Normal mode copies the caller's filters into SEL, keeping abono and the 13th-salary advance
    ' only for collective vacations. Monitoring stays on only when exactly one person is targeted:
    ' a matricula range whose initial equals its final, or, with no initial matricula, a non-empty
    ' list containing no ';'.
    If pModo = crEnumModoCalculo.cr0ModoNormal Then
      With SEL
        .TipoCalculo = mTipoCalculo
        .FeriasCoeltivas = mFeriasColetivas
        If .FeriasCoeltivas Then
          .TemAbono = mTemAbono
          .Tem13Sal = mTemAdto13Sal
        Else
          .TemAbono = False
          .Tem13Sal = False
        End If
        .DtInicioIntervalo = mDtIniIntervalo
        .DtFinalIntervalo = mDtFimIntervalo
        .MatrInicial = mMatrInicial
        .MatrFinal = mMatrFinal
        .MatriculasEsp = mMatriculas
        .CodCargo = mCodCargo
        .CodLotacao = mCodLotacao
        .CodLotacaoFinal = mCodLotacaoFinal
        .CodSindicato = mCodSindicato
        .CodRegional = mCodRegional
        .IDRescColetiva = mIDRescColetiva
        .IDFeriasMassa = mIDRescColetiva
        If mMonitoracao Then
          If mMatrInicial = 0 And (mMatriculas.Trim = "" Or mMatriculas.Trim.IndexOf(";") > -1) Then
            mMonitoracao = False
          Else
            If mMatrInicial <> mMatrFinal Then
              mMonitoracao = False
            End If
          End If
        End If
      End With
    Else
      ' Global mode runs over whole companies, so every person filter is cleared and monitoring is
      ' forced off. FeriasCoeltivas keeps whatever value SEL already held.
      With SEL
        .TipoCalculo = crEnumTipoCalculo.cr0TipoNormal
        If .FeriasCoeltivas Then
          .TemAbono = mTemAbono
          .Tem13Sal = mTemAdto13Sal
        Else
          .TemAbono = False
          .Tem13Sal = False
        End If
        .DtInicioIntervalo = mDtIniIntervalo
        .DtFinalIntervalo = mDtFimIntervalo
        mMonitoracao = False
        .MatrInicial = 0
        .MatrFinal = 0
        .MatriculasEsp = ""
        .CodCargo = ""
        .CodLotacao = ""
        .CodLotacaoFinal = ""
        .CodSindicato = ""
        .CodRegional = ""
        .IDRescColetiva = ""
        .IDFeriasMassa = ""
      End With
    End If

    ' Reads a folha-type direction parameter. A failed read falls back to 1 and logs the error to
    ' the diary. Any read value other than 2 also becomes 1, so iDirTipoFolha is always 1 or 2
    ' when it reaches the provision calculations.
    If Not oFAD.CR_fGetParamGEF(0, "", 0, 7, sFlt) Then
      iDirTipoFolha = 1
      M_sWriteStatus("** Erro: (" & oFAD.CR_CodErro & ")-" & oFAD.CR_MsgErro)
    Else
      iDirTipoFolha = Val(sFlt)
      If iDirTipoFolha <> 2 Then iDirTipoFolha = 1
    End If

    ' M_fModoExec picks the feedback channel for the whole run. With 0 the method raises Progresso
    ' events. With 2 it drives the monitor form through M_fSetMonitor, whose return value also
    ' carries the cancel request.
    If mMonitoracao Then
      M_fModoExec = 2
    Else
      M_fModoExec = 0
    End If

    'processamento nao cancelado pelo comando esc
    M_iCancelado = False

    'abre arquivo de diario
    M_fStHdl = VB6FileMethods.FreeFile6(0)
    ' The diary file opened here receives every M_sWriteStatus line. It stays open until FechaP
    ' closes M_fStHdl, across all companies in global mode.
    VB6FileMethods.FileOpen6(M_fStHdl, M_sArqPrc, OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)

    M_sWriteStatus("** Folha...................: " & FPG.CodFolha)
    M_sWriteStatus("** Competência.............: " & FPG.Competencia)

    '*dimensiona tabelas e vetores de trabalho
10620:
    ' The register and work arrays are sized once per run, not per company. FechaP sets them all
    ' to Nothing, so nothing may use them after the run ends.
    ReDim BRD(170)

    '*dimensiona vetores de variaveis
10625:
    ReDim BVR(31)

    '*dimensiona vetores gerenciais
    ReDim BRG(32)

    '*dimensiona vetor de acumuladores temporarios de calculo
    ReDim TMP(5)
    ReDim Cmp(0)
    ReDim vRFix(0)

    If M_fModoExec = 0 Then
      RaiseEvent Progresso("Inicializando Cálculo...", "", 0, 0)
    Else
      M_iCancelado = M_fSetMonitor(0, "Inicializando...", "")
    End If

    wReplicaRForm = False

    'verifica empresas a serem processadas
    I = 1
    J = 0
    ' Counts the ';' separators to split the 100% progress bar among companies. Example:
    ' "01;02;03;" gives J = 3 and fMediaCalc = 33.33, so after the second company nPercentual is
    ' 66. With no ';' the share is 0.
    For iRet = 1 To Len(mCodEmpresa)
      If Mid(mCodEmpresa, iRet, 1) = ";" Then
        J = J + 1
      End If
    Next

    If J > 0 Then
      fMediaCalc = 100 / J
    Else
      fMediaCalc = 0
    End If

    J = 0
NovaEmpresa:
    If pModo = crEnumModoCalculo.cr1ModoGlobal Then

      'extrai codigo da empresa da lista de empresas definida por chamada de p_oCRCalculo
      iRet = InStr(I, mCodEmpresa, ";")
      If iRet = 0 Then
        GoTo FechaP
      End If
      sFlt = Mid(mCodEmpresa, I, iRet - I)
      If sFlt = "" Then
        GoTo FechaP
      End If
      FPG.CodEmpresa = sFlt
      I = iRet + 1
      J = J + 1

      ' nPercentual is the overall bar in global mode. It is capped at 100 in case J times the
      ' rounded share goes above it.
      nPercentual = If(J * fMediaCalc > 100, 100, J * fMediaCalc)

      sMsgExcl = "Empresa: " & FPG.CodEmpresa & "  "

    Else
      If mCodEmpresa = "" Then
        hErro = M_fMsgErro(-1020, "Falta código da Empresa!", crEnumTipoErro.crTErro, sTrt)
        GoTo Trata10120
      End If
      FPG.CodEmpresa = mCodEmpresa
      sMsgExcl = ""
    End If

    ' REGTIME.tIni holds the Timer seconds since midnight when the company started. The date is
    ' kept too, so the elapsed time can be corrected if the run passes midnight.
    REGTIME.tIni = Timer
    REGTIME.dtInicalc = Today.ToString("dd/MM/yyyy")

    M_sWriteStatus("------------------------------------------------")
    M_sWriteStatus("** Empresa.................: " & FPG.CodEmpresa & "-" & M_f77BuscaEmpNome(FPG.CodEmpresa))
    M_sWriteStatus("------------------------------------------------")

    'carrega parametros de empresa/folha/competencia/periodo

    M_iCalculando = M_fModoExec + 1

    sSitCodigo = ""
    PES.lNroMatr = 0

10900:
    oAudit.CR_aCodEmpresa = FPG.CodEmpresa
10905:
    ' sIdFolha prefixes every audit entry for this company, tying each entry to the folha,
    ' competence, start date and complement type.
    sIdFolha = "Folha: " & FPG.CodFolha & "_" & FPG.Competencia & "_" & FPG.DtIniVig _
          & "_" & CType(FPG.FolhaComplem, Integer)

    sTrt = "Busca Parâmetros"

    oFAD.CR_CodEmpresa = FPG.CodEmpresa
    If Not M_fBuscaParamCalculo() Then
      M_sWriteStatus("** Erro na busca dos parâmetros da folha: Empresa " & FPG.CodEmpresa)
10930:
      oAudit.CR_Registra(sIdFolha & " ** Erro na busca dos parâmetros da folha: Empresa " & FPG.CodEmpresa)
10935:
      GoTo Trata10120
    End If

    If M_fModoExec = 0 Then
      RaiseEvent Progresso(sMsgExcl & "Inicializando Cálculo...", sTrt, 10, nPercentual)
    Else
      M_iCancelado = M_fSetMonitor(1, "Inicializando...", sTrt)
    End If

    ' Only a folha that is not complementary type 1 resets the original competence and dates to
    ' the current ones. Type 1 keeps the originals already held in FPG.
    If FPG.FolhaComplem <> 1 Then
      FPG.CompetOriginal = FPG.Competencia
      FPG.DtIniVigOrig = FPG.DtIniVig
      FPG.DtFimVigOrig = FPG.DtFimVig
    End If

    'usuario alterou competencia ? competencia padrao (ABA Competencia)
    M_dDtIniVig = FPG.DtIniVig
    M_dDtFimVig = FPG.DtFimVig
    M_dDtPagto = FPG.DtPagto

    M_dDtIniVigOrig = FPG.DtIniVigOrig
    M_dDtFimVigOrig = FPG.DtFimVigOrig

    iTrt = FPG.TipoFolha

    'se definido cálculo global e é necessário rever código executavel é
    'executado o bloco proximo, com excessao das rubricas constantes das
    'formulas (rdNormal,rdInicio,rdMeio,rdFinal)

    If pModo = crEnumModoCalculo.cr1ModoGlobal And wReplicaRForm Then

    Else 'wReplicaRForm

      'carrega tabela de situacoes da pessoaXfolha para mem.inf.
      sTrt = "Carrega Tabela de Situação"
      ' This block runs in normal mode and for the first company of a global run only. From the
      ' second company on, wReplicaRForm is True, so the situation table, base mapping and rubric
      ' load built earlier are reused.
      If Not M_fCarregaSitFolha() Then
        M_sWriteStatus("** Erro na montagem das situações da folha")
11055:
        oAudit.CR_Registra(sIdFolha & "  ** Erro na montagem das situações da folha")
11060:
        GoTo Trata10120
      End If

      If M_fModoExec = 0 Then
        RaiseEvent Progresso(sMsgExcl & "Inicializando Cálculo...", sTrt, 20, nPercentual)
      Else
        M_iCancelado = M_fSetMonitor(1, "Inicializando...", sTrt)
      End If

      'prepara RDB para escrita/leitura no diario em disco
      sTrt = "Mapeando as bases..."

      If Not M_fMapeiaBases(FPG.CodFolha) Then
        M_sWriteStatus("** Erro no mapeamento de bases")
11110:
        oAudit.CR_Registra(sIdFolha & "  ** Erro no mapeamento de bases")
11115:
        GoTo Trata10120
      End If

      'cancela processamento se o usuario pressionou esc
      If M_iCancelado Then
        GoTo CancelP
      End If

      'carrega as datas da memoria global na area de recepcao de valores (area de trabalho)

      sCampo = Trim(FPG.Competencia)
      ' Competence holds the year in its first four characters and the month in its last two. The
      ' register receives the first day of that month in dd/MM/yyyy form.
      BRD(79).Data = "01/" & Right(sCampo, 2) & "/" & Left(sCampo, 4)

      sCampo = Trim(FPG.CompetOriginal)
      BRD(29).Data = "01/" & Right(sCampo, 2) & "/" & Left(sCampo, 4)

      BRD(30).Str = FPG.CodFolha

      'tipo de folha complementar
      Select Case FPG.FolhaComplem

        ' BRD(48) = 1 marks a complementary folha of type 1, and BRD(50) = 1 marks a type 4 folha.
        ' Types not listed here, such as 2, leave both registers as they were.
        Case 0 'Folha Ciclica
          BRD(48).Num = 0
          BRD(50).Num = 0

        Case 1 'Folha Complementar Igual
          BRD(48).Num = 1
          BRD(50).Num = 0

        Case 3 'Folha Complementar Especifica Férias coletivas
          BRD(48).Num = 0
          BRD(50).Num = 0

        Case 4 'Folha Complementar Especifica Férias normais
          BRD(48).Num = 0
          BRD(50).Num = 1

      End Select
      BRD(39).Num = iTrt

      'montagem das rubricas constantes na folha

      sTrt = "Carga das Rubricas da Folha..."

      ' A result of 2 means the folha has no enabled rubrics, which stops this company. Any other
      ' result lets the calculation continue.
      iRet = M_fCarregaRubFolha(0)
      If iRet = 2 Then
        iRet = M_fMsgErro(142, "", crEnumTipoErro.crTInfo, "Cálculo")
        M_sWriteStatus("** Folha sem Rubricas habilitadas")
11245:
        oAudit.CR_Registra(sIdFolha & "  ** Folha sem Rubricas habilitadas")
11250:
        GoTo Trata10120
      End If

    End If 'wReplicaRForm

    If M_fModoExec = 0 Then
      RaiseEvent Progresso(sMsgExcl & "Inicializando Cálculo...", sTrt, 30, nPercentual)
    Else
      M_iCancelado = M_fSetMonitor(1, "Inicializando...", sTrt)
    End If

    If M_iCancelado Then GoTo CancelP

    ' A vacation folha with BRD(50) = 1 is processed as type 1. As a result, the SQL, the
    ' recordset field layout, the provision rule and the Select Case on wTipoFolhaFer all follow
    ' type 1, which runs the collective-vacation branch.
    sTrt = "Cálculo: Seleção"

    'seleciona pessoas a serem processadas

    If iTrt = TPFLH_FER And BRD(50).Num = 1 Then
      wTipoFolhaFer = 1
    Else
      wTipoFolhaFer = iTrt
    End If

    'carrega estrutura de beneficios estendidos
    If Not M_fCarregaBenefEstend() Then
      M_sWriteStatus("** Erro na carga dos benefícios")
11345:
      oAudit.CR_Registra(sIdFolha & "  ** Erro na carga dos benefícios")
11350:
      GoTo Trata10120
    End If

    M_s76MontaSQLCalc(wTipoFolhaFer)

    ' In normal mode the person filters become extra AND clauses appended to the generated SQL
    ' before oSql translates it. A matricula range takes precedence over the ';' list. The list,
    ' in turn, is used instead of the filial, cargo, sindicato, lotação, GPS and regional filters.
    If pModo = crEnumModoCalculo.cr0ModoNormal Then

      If mMatrInicial <> 0 Then
        SubSQL.Append(" AND MTE.mteCodAgrupMatr=$[" & mCodAgrupMatr & "]")
        SubSQL.Append(" AND MTE.mteNroFilial=%" & CStr(mNroFilial))
        SubSQL.Append(" AND MTE.mteNroMatrExterno>=%" & CStr(mMatrInicial))
        SubSQL.Append(" AND MTE.mteNroMatrExterno<=%" & CStr(mMatrFinal))
      Else
        'monitoração em livre
        If mMatriculas.Trim <> "" Then
          SubSQL.Append(" AND MTE.mteCodAgrupMatr=$[" & mCodAgrupMatr & "]")
          SubSQL.Append(" AND MTE.mteNroFilial=%" & CStr(mNroFilial))
          ' The ';' list becomes an IN list by replacing each ';' with ', %', so "10;20" becomes
          ' "%10, %20".
          SubSQL.Append(" AND MTE.mteNroMatrExterno in list (%" & mMatriculas.Replace(";", ", %") & ") ")
        Else
          If mNroFilial <> 0 Then
            SubSQL.Append(" AND MTE.mteNroFilial=%" & CStr(mNroFilial))
          End If
          If mCodCargo <> "" Then
            SubSQL.Append(" AND PFF.pffCodCargo=$[" & mCodCargo & "]")
          End If
          If mCodSindicato <> "" Then
            SubSQL.Append(" AND PFF.pffCodSindicato=$[" & mCodSindicato & "]")
          End If
          If mCodLotacao <> "" Then
            If mCodLotacao = mCodLotacaoFinal Then
              SubSQL.Append(" AND PFU.pfuCodLotacao=$[" & mCodLotacao & "]")
            Else
              SubSQL.Append(" AND PFU.pfuCodLotacao>=$[" & mCodLotacao & "]")
              SubSQL.Append(" AND PFU.pfuCodLotacao<=$[" & mCodLotacaoFinal & "]")
            End If
          End If
          If mCodGPS <> 0 Then
            SubSQL.Append(" AND PFU.pfuCodGRPS=%" & CStr(mCodGPS))
          End If
          If mCodRegional <> "" Then
            SubSQL.Append(" AND FIL.filRegional=$[" & mCodRegional & "]")
          End If
        End If
      End If
    End If

    If M_fModoExec = 0 Then
      RaiseEvent Progresso(sMsgExcl & "Inicializando Cálculo...", sTrt, 40, nPercentual)
    Else
      M_iCancelado = M_fSetMonitor(1, "Inicializando...", sTrt)
    End If

    If M_iCancelado Then GoTo CancelP

    'define a quantidade de registros do recordset para o processamento
    If mMatrInicial > 0 And mMatrInicial = mMatrFinal Then 'monitoração em livre
      ' nTotReg only feeds the progress percentage. A single matricula gives 1 and a list gives
      ' its entry count, where a trailing ';' adds an empty entry. Otherwise a count query with
      ' the same filters returns NRec.
      nTotReg = 1
    ElseIf mMatriculas.Trim <> "" Then
      nTotReg = mMatriculas.Split(";").Count
    Else
      M_s76MontaSQLNR(wTipoFolhaFer)

      With oSql
        If .CR_Traduz(M_SqlNR & SubSQL.ToString(), False) Then
          If Not RS Is Nothing AndAlso RS.State = ADODB.ObjectStateEnum.adStateOpen Then RS.Close()
11595:
          RS = goCnxP.Execute(.CR_SQLGerado & M_SubSqlB, , 0)
          'carrega quantidade total de registros, para obtencao dos percentuais
11600:
          nTotReg = RS.Fields("NRec").Value
        Else
          iRet = M_fMsgErro(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, crEnumTipoErro.crTInfo, sTrt)
          GoTo Trata10120
        End If
      End With
    End If

    'libera recepcao de mensagens
    System.Windows.Forms.Application.DoEvents()

    ' If nobody is selected, normal mode ends the run, while global mode moves on to the next
    ' company.
    If nTotReg = 0 Then
      If pModo = crEnumModoCalculo.cr1ModoGlobal Then
        M_sWriteStatus("** Nenhum colaborador selecionado!")
11655:
        oAudit.CR_Registra(sIdFolha & "  ** Nenhum colaborador selecionado!")
11660:
        GoTo ProxEmpresa
      Else
        iRet = M_fMsgErro(141, "", crEnumTipoErro.crTInfo, "Cálculo")
        M_sWriteStatus("** Nenhum colaborador selecionado!")
11680:
        oAudit.CR_Registra(sIdFolha & "  ** Nenhum colaborador selecionado!")
11685:
        GoTo FechaP
      End If
    End If

    With oSql
11705:
      If .CR_Traduz(M_SqlG & SubSQL.ToString(), False) Then
        If Not RS Is Nothing AndAlso RS.State = ADODB.ObjectStateEnum.adStateOpen Then RS.Close()
11710:
        ' Ordinary vacation folhas also sort by gozo period. A person with several periods
        ' therefore appears on consecutive rows, and each row is calculated separately.
        If iTrt = TPFLH_FER And Not BRD(50).Num = 1 Then
11715:
          RS = goCnxP.Execute(.CR_SQLGerado & M_SubSqlA & " ORDER BY MTE.mteNroMatrExterno ASC, PF.prfNroPeriodoGozo ASC", , 0)
11720:
        Else
11725:
          RS = goCnxP.Execute(.CR_SQLGerado & M_SubSqlA & " ORDER BY MTE.mteNroMatrExterno ASC", , 0)
11730:
        End If
11735:
      Else
11740:
        iRet = M_fMsgErro(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, crEnumTipoErro.crTInfo, sTrt)
11745:
        GoTo Trata10120
      End If
    End With

    If RS.EOF Then
      If pModo = crEnumModoCalculo.cr1ModoGlobal Then
        M_sWriteStatus("** Nenhum colaborador selecionado!")
11775:
        oAudit.CR_Registra(sIdFolha & "  ** Nenhum colaborador selecionado!")
11780:
        GoTo ProxEmpresa
      Else
        iRet = M_fMsgErro(141, "", crEnumTipoErro.crTInfo, "Cálculo")
        M_sWriteStatus("** Nenhum colaborador selecionado!")
11800:
        oAudit.CR_Registra(sIdFolha & "  ** Nenhum colaborador selecionado!")
11805:
        GoTo FechaP
      End If
    End If

    ' The executable code is loaded once and M_fExecValido stays True afterwards, so later
    ' companies in a global run reuse it.
    If Not M_fExecValido Then
      sTrt = "Carregando código executável..."
      If M_fModoExec = 0 Then
        RaiseEvent Progresso(sMsgExcl & "Inicializando Cálculo...", sTrt, 50, nPercentual)
      Else
        M_iCancelado = M_fSetMonitor(1, "Inicializando...", sTrt)
      End If

      vMExecHdr = Nothing
      vMemExec = Nothing
      vMemExecSec = Nothing
11870:
      vMemExecTer = Nothing
11875:
      vMemExecQua = Nothing
11880:
      vMemExecQui = Nothing
11885:
      If M_f76CarregaExecutavel() Then
        M_fExecValido = True
      Else
        M_sWriteStatus("** Cancelado: Erro na carga do Código Executável!")
11905:
        oAudit.CR_Registra(sIdFolha & "  ** Cancelado: Erro na carga do Código Executável!")
11910:
        GoTo Trata10120
      End If
    End If

    'carrega a tabela de valores fixos
    iRet = M_fCarregaTbFxValores(FPG.CodEmpresa, FPG.DtFimVig)

    sTrt = "Cálculo"

    If M_fModoExec = 0 Then
      RaiseEvent Progresso(sMsgExcl & "Inicializando Cálculo...", "Calculando...", 0, nPercentual)
    Else
      M_iCancelado = M_fSetMonitor(1, "Inicializando...", "Calculando...")
    End If

    ' nTotReg cannot be zero here because that case was handled above. Each person adds nFator to
    ' nPercParcial; for example, 4 people give 25% each.
    nFator = 100 / nTotReg

    'incializa registrador de tempo
    REGTIME.CNT = 0
    REGTIME.tFim = Timer
    ' If the day changed since the company started, elapsed time is the rest of the start day plus
    ' the current Timer value. Example: tIni 86000 and tFim 100 give 400 + 100 = 500 seconds.
    If REGTIME.dtInicalc <> Today.ToString("dd/MM/yyyy") Then
      REGTIME.tIniC = 86400 - REGTIME.tIni
      REGTIME.tIniC += REGTIME.tFim
    Else
      REGTIME.tIniC = REGTIME.tFim - REGTIME.tIni
    End If

    REGTIME.dtInicalc = Today.ToString("dd/MM/yyyy")
    REGTIME.horai = TimeOfDay.ToString("HH:mm:ss")

    '-----------------------------------------------------------------------------------
    sTrt = "Cálculo"

    nPercParcial = 0

    ' Fields are bound once, by position. ADO Field objects follow the current row, so after each
    ' MoveNext the same variables read the next person. Positions 55 and up differ between the
    ' vacation and rescission queries, and they stay unbound for other folha types.
    NroMatr = RS.Fields.Item(0)
    CodFil = RS.Fields.Item(1)
    NomePess = RS.Fields.Item(2)
    CdAgrupMatr = RS.Fields.Item(3)
    CodPess = RS.Fields.Item(4) 'numero interno da pessoa
    RefMesFer = RS.Fields.Item(5)
    TpSal = RS.Fields.Item(6) 'tipo de salario
    CodLotacao = RS.Fields.Item(7)
    DtAdmissao = RS.Fields.Item(8)
    RefMes13 = RS.Fields.Item(9)
    RefPPTo = RS.Fields.Item(10)
    CodPessMO = RS.Fields.Item(11)
    TipoContrato = RS.Fields.Item(12)
    AcJud = RS.Fields.Item(13)
    DtTerminoContrato = RS.Fields.Item(14)
    DtTermProrrogContr = RS.Fields.Item(15)
    CodGRPSTermin = RS.Fields.Item(16)
    CodManad = RS.Fields.Item(17)
    CalcDeslig = RS.Fields.Item(18)
    ESIndMV = RS.Fields.Item(19)
    ESIndSimples = RS.Fields.Item(20)
    ESCodCateg = RS.Fields.Item(21)
    ESGrauExp = RS.Fields.Item(22)
    DtIniAqs = RS.Fields.Item(23)
    CodHorario = RS.Fields.Item(24)
    CodCargo = RS.Fields.Item(25)
    CodSindicato = RS.Fields.Item(26)
    AuxSaude = RS.Fields.Item(27)
    CodGRPS = RS.Fields.Item(28)
    DtIniPer = RS.Fields.Item(29)
    DtRescisao = RS.Fields.Item(30)
    NroGRFP = RS.Fields.Item(31)
    CEIrr = RS.Fields.Item(32)
    NroReg = RS.Fields.Item(33)
    TpBenef = RS.Fields.Item(34)
    CodTabSal = RS.Fields.Item(35)
    DtVigTabSal = RS.Fields.Item(36)
    Classe = RS.Fields.Item(37)
    VrSal = RS.Fields.Item(38)
    DiasVT = RS.Fields.Item(39)
    DtOpcao = RS.Fields.Item(40)
    IdMatrESocial = RS.Fields.Item(41)
    IdMatrESocialTx = RS.Fields.Item(42)
    CodTime = RS.Fields.Item(43)
    TpPessoa = RS.Fields.Item(44)
    CodFilCalc = RS.Fields.Item(45)
    NroDepEstu = RS.Fields.Item(46)
    Sexo = RS.Fields.Item(47)
    CepRais = RS.Fields.Item(48)
    CodClasse = RS.Fields.Item(49)
    DtNasc = RS.Fields.Item(50)
    CPF = RS.Fields.Item(51)
    CodPessClt = RS.Fields.Item(52)
    PesFisJuridica = RS.Fields.Item(53)
    CadNors = RS.Fields.Item(54)
    If wTipoFolhaFer = TPFLH_FER Then
      DtIniUsu = RS.Fields.Item(55)
      DtFimUsu = RS.Fields.Item(56)
      DtPagFer = RS.Fields.Item(57)
      DtIniAqsFer = RS.Fields.Item(58)
      DtFimAqsFer = RS.Fields.Item(59)
      DtFimOit = RS.Fields.Item(60)
      DtRetFer = RS.Fields.Item(61)
      DiasGozo = RS.Fields.Item(62)
      DiasAbono = RS.Fields.Item(63)
      TemAbono = RS.Fields.Item(64)
      Tem13 = RS.Fields.Item(65)
      PeriodoFer = RS.Fields.Item(66)
      SaldoFer = RS.Fields.Item(67)
      AntecipFer = RS.Fields.Item(68)
      TratPAQ = RS.Fields.Item(69)
      CalcFixo = RS.Fields.Item(70)
      DirProg = RS.Fields.Item(71)
    ElseIf wTipoFolhaFer = TPFLH_RES Then
      DtResPessCle = RS.Fields.Item(55)
      AvInden = RS.Fields.Item(56)
      DtPagRes = RS.Fields.Item(57)
      DtIniAvi = RS.Fields.Item(58)
      DtFimAvi = RS.Fields.Item(59)
      AvFerProp = RS.Fields.Item(60)
      Av13Sal = RS.Fields.Item(61)
      AvFerVenc = RS.Fields.Item(62)
      TServico = RS.Fields.Item(63)
      CausaRsc = RS.Fields.Item(64)
      DiasFimCtr = RS.Fields.Item(65)
      DiasAviso = RS.Fields.Item(66)
      CausaRAIS = RS.Fields.Item(67)
      CausaFGTS = RS.Fields.Item(68)
      CausaCAGED = RS.Fields.Item(69)
      CodMotivo = RS.Fields.Item(70)
      DtIniAqsRes = RS.Fields.Item(71)
      NotPrev = RS.Fields.Item(72)
    End If

    EOF_ = False

    While Not RS.EOF

      Dim dIniSegundos As DateTime = DateTime.Now
      System.Windows.Forms.Application.DoEvents()

      If M_iCancelado Then GoTo CancelP

      PES.lNroMatr = NroMatr.Value

      If M_fModoExec = 0 Then

        ' Progress events are throttled by the record count: every second record under 30, every
        ' fifth under 50, every tenth under 100, every twentieth under 1000, and every fiftieth
        ' above that, plus counts 1 and nTotReg. REGTIME.CNT is tested before it is incremented,
        ' so with 40 people events fire at counts 0, 1, 5, 10 and so on. EOF_ also gates the later
        ' "Gravando Dados" event.
        Select Case nTotReg
          Case Is < -1
            EOF_ = True
          Case Is < 30
            If (REGTIME.CNT Mod 2 = 0 Or REGTIME.CNT = 1 Or REGTIME.CNT = nTotReg) Then EOF_ = True Else EOF_ = False
          Case Is < 50
            If (REGTIME.CNT Mod 5 = 0 Or REGTIME.CNT = 1 Or REGTIME.CNT = nTotReg) Then EOF_ = True Else EOF_ = False
          Case Is < 100
            If (REGTIME.CNT Mod 10 = 0 Or REGTIME.CNT = 1 Or REGTIME.CNT = nTotReg) Then EOF_ = True Else EOF_ = False
          Case Is < 1000
            If (REGTIME.CNT Mod 20 = 0 Or REGTIME.CNT = 1 Or REGTIME.CNT = nTotReg) Then EOF_ = True Else EOF_ = False
          Case Else
            If (REGTIME.CNT Mod 50 = 0 Or REGTIME.CNT = 1 Or REGTIME.CNT = nTotReg) Then EOF_ = True Else EOF_ = False
        End Select

        If EOF_ Then
          RaiseEvent Progresso(sMsgExcl & "Calculando...", "Matrícula: " & PES.lNroMatr, nPercParcial, nPercentual)
        End If
      Else
        M_iCancelado = M_fSetMonitor(1, "Calculando...", "Matrícula: " & PES.lNroMatr)
      End If

      REGTIME.CNT += 1
      nPercParcial = REGTIME.CNT * nFator

      PES.lCodPess = CodPess.Value
      PES.lNroReg = 0 & NroReg.Value
      PES.dtIniAqs = "" & DtIniAqs.Value
12115:
      PES.dtAdmissao = DtAdmissao.Value
      PES.iNroFilial = CodFil.Value
      PES.sCodCargo = "" & CodCargo.Value
      PES.sCodSindicato = "" & CodSindicato.Value
      PES.sCodLotacao = "" & CodLotacao.Value
      PES.TpBenef = "" & TpBenef.Value
      PES.DtOpcao = "" & DtOpcao.Value
      PES.DtNasc = "" & DtNasc.Value
      PES.CPFNumeroDigito = "" & CPF.Value
      PES.CdMObra = "" & CodPessMO.Value
      PES.CdAgrupMatr = CStr(CdAgrupMatr.Value)
      PES.sNomePessoa = CStr(NomePess.Value)
      PES.iCadNorRed = CadNors.Value
      PES.sTpPessoa = CStr(TpPessoa.Value)
      PES.iPesFisJur = PesFisJuridica.Value

      ' A null CalcDeslig counts as 0.
      If IsDBNull(CalcDeslig.Value) Then
        PES.CalculoDesligado = 0
      Else
        PES.CalculoDesligado = CalcDeslig.Value
      End If

      If F_TipoRateioProjeto = 1 Then
        PES.CodigoTime = "" & CodTime.Value
      Else
        PES.CodigoTime = ""
      End If

      PES.TipoContrato = "" & TipoContrato.Value
      PES.DtTerminoContrato = DtTerminoContrato.Value
      PES.DtTermProrrogContr = DtTermProrrogContr.Value
      PES.ESIndMV = 0 & ESIndMV.Value
      PES.ESIndSimples = 0 & ESIndSimples.Value
      PES.ESCodCateg = "" & ESCodCateg.Value
      PES.ESGrauExp = 0 & ESGrauExp.Value
      If M_IdMatrESocial Then
        PES.ESMatrESocial = 0 & IdMatrESocial.Value
      Else
        PES.ESMatrESocial = 0
12295:
      End If
12300:
      If M_IdMatrESocialTx Then
12305:
        PES.ESMatrESocialTx = "" & IdMatrESocialTx.Value
12310:
      Else
12315:
        PES.ESMatrESocialTx = ""
12320:
      End If

      PES.DtRescColab = "" & DtRescisao.Value
      If wTipoFolhaFer = TPFLH_RES Then
        PES.DtRescColab = "" & DtResPessCle.Value
      End If
      ' For CST0007, a vacation row temporarily uses the gozo start as M_dDtIniVig while checking
      ' for an earlier calculation, then restores it on both paths. A person who was already
      ' calculated is skipped.
      If M_CSTGLB = "CST0007" Then
        If wTipoFolhaFer = TPFLH_FER Then
          sMesRef = M_dDtIniVig
          M_dDtIniVig = CDate(DtIniUsu.Value)
        End If

        If M_fBuscaProcAnterior(PES.lCodPess) Then
          M_sWriteStatus("** Colaborador já calculado anteriormente. Não recalculado!")
          M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")

          If wTipoFolhaFer = TPFLH_FER Then
            M_dDtIniVig = sMesRef
            GoTo ProxReg
          Else
            GoTo ProxReg
          End If
        End If

        If wTipoFolhaFer = TPFLH_FER Then M_dDtIniVig = sMesRef

      End If
      M_sCdTabSal = "" & CodTabSal.Value
      M_dDtVigTbSal = "" & DtVigTabSal.Value
      M_sClasse = "" & Classe.Value
      M_iBenefOK = False
      ' Only a normal register (iCadNorRed = 1) reads its own schedule. A failed lookup (QHDia =
      ' -1), and every other register, uses the default of 220 hours a month, 44 a week and 7.3333
      ' a day, with no transport or meal days.
      If PES.iCadNorRed = 1 Then
        M_QH = M_f76GetCargaHoraria("" & CodHorario.Value)
        If M_QH.QHDia = -1 Then
          M_sWriteStatus("** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") - Assumiu Carga Horária default!")
12445:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") - Assumiu Carga Horária default!")
12450:
          M_QH.QHMes = 220
          M_QH.QHSem = 44
          M_QH.QHDia = 7.3333
          M_QH.DiasVT = 0
          M_QH.DiasVR = 0
          M_QH.TpJornada = 0
        End If
      Else
        M_QH.QHMes = 220
        M_QH.QHSem = 44
        M_QH.QHDia = 7.3333
        M_QH.DiasVT = 0
        M_QH.DiasVR = 0
        M_QH.TpJornada = 0
      End If
      With PES.Horario
        .QHMes = M_QH.QHMes
        .QHSem = M_QH.QHSem
        .QHDia = M_QH.QHDia
        .TpJornada = M_QH.TpJornada
      End With

      M_s76LimpaRubrica()

      If Not M_fMontaCmpUsr() Then
        M_sWriteStatus("** Erro na carga dos Campos de Usuário!")
        M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
12615:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na carga dos Campos de Usuário!")
12620:
        GoTo Trata10120
      End If

      ' Complement type 3 skips people who already have collective vacation. Type 4 skips people
      ' who already have normal vacation in the selected interval. M_fVerifFerias returning 1
      ' signals the conflict.
      If FPG.FolhaComplem = 3 Then
        hErro = M_fVerifFerias(PES.lCodPess, 4, "", "")
        If hErro = 1 Then
          M_sWriteStatus("** Colaborador já possui férias coletivas para esta data! Não calculado!")
          M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
12655:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Colaborador já possui férias coletivas para esta data! Não calculado!")
12660:
          GoTo ProxReg
        End If
      ElseIf FPG.FolhaComplem = 4 Then
        hErro = M_fVerifFerias(PES.lCodPess, 3, SEL.DtInicioIntervalo, SEL.DtFinalIntervalo)
        If hErro = 1 Then
          If SEL.DtInicioIntervalo = "" Then
            M_sWriteStatus("** Colaborador já possui férias normais para esta data! Não calculado!")
12695:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Colaborador já possui férias normais para esta data! Não calculado!")
12700:
          Else
            M_sWriteStatus("** Colaborador já possui férias normais para o intervalo especificado! Não calculado!")
12710:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Colaborador já possui férias normais para o intervalo especificado! Não calculado!")
12715:
          End If
          M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
          GoTo ProxReg
        End If
      End If

      'ajuste para o cálculo das férias por periodo de gozo não sobrepor a busca dos parametros do cálculo
      If iTrt = TPFLH_FER Or iTrt = TPFLH_RES Then
        ' M_dDtIniVig is swapped to the gozo start only for the log lookup and the financial
        ' record cleanup, then restored. The rest of the person's calculation therefore sees the
        ' folha's own start.
        If wTipoFolhaFer = TPFLH_FER Then
          sMesRef = M_dDtIniVig
          M_dDtIniVig = CDate(DtIniUsu.Value)
        End If
        iRet = M_fBuscaLogCalculo(iTrt, mConexao)
      End If

      'limpa a ficha financeira da tab.temp.
      If Not M_fLimpaFichaFinanc(PES.lCodPess, 0) Then
        M_sWriteStatus("** Erro de transação s/ F.Financeira")
        M_sWriteStatus("** (Inicialização [TEMP])")
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") ** Erro de transação s/ F.Financeira  " & "** (Inicialização [TEMP])")
        GoTo Trata10120
      End If

      If iTrt = TPFLH_FER Or iTrt = TPFLH_RES Then
        If wTipoFolhaFer = TPFLH_FER Then
          M_dDtIniVig = sMesRef
        End If
      End If

      M_CargaCompleta = False
      ' Here a True result means the load failed. The wait loop below exits only once
      ' M_CargaCompleta becomes True, so the load started above must set it.
      If M_fCarregaRubTotaliza(PES.lCodPess) Then
        M_sWriteStatus("** Erro na carga das Rubr. Totalizáveis!")
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na carga das Rubr. Totalizáveis!")
15210:
        GoTo Trata10120
      End If
      While Not M_CargaCompleta
      End While

      F_dIniPesq = CDate(FPG.DtIniVigOrig)
      F_dFimPesq = CDate(FPG.DtFimVigOrig)

      ' The vacation provision runs only for normal registers in folha types 1, rescission and 4.
      ' For CST0004, type 1 counts only when the folha itself is a vacation folha. Otherwise the
      ' proportional and due vacation avos, saldo and antecipação are zeroed.
      Dim sMesCalculoPeriodo As Boolean = False

      If M_CSTGLB = "CST0004" Then
        If (wTipoFolhaFer = 1 And iTrt = TPFLH_FER Or wTipoFolhaFer = TPFLH_RES Or wTipoFolhaFer = 4) And PES.iCadNorRed = 1 Then
          sMesCalculoPeriodo = True
        End If
      Else
        If (wTipoFolhaFer = 1 Or wTipoFolhaFer = TPFLH_RES Or wTipoFolhaFer = 4) And PES.iCadNorRed = 1 Then
          sMesCalculoPeriodo = True
        End If
      End If

      If sMesCalculoPeriodo Then
        ' A provision failure is only logged, and the person continues with the zeroed values.
        If M_CSTGLB = "CST0095" Or M_CSTGLB = "CST0218" Or M_CSTGLB = "CST0273" Then
12810:
          If wTipoFolhaFer = TPFLH_RES Then
            RSC.dtResc = DtResPessCle.Value
            RSC.AvInden = AvInden.Value 'avos adicional indenizado rescisão
          End If
          ' CST0218 - fixado cálculo provisão avo parcial por mês => pelo cálculo do mês da rescisão
          If Not M_fCalcFeriasProvAfInterno(M_dDtFimVigOrig, iDirTipoFolha) Then
            M_sWriteStatus("** Erro no Cálculo de Provisão! Valores foram zerados!")
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
12845:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro no Cálculo de Provisão! Valores foram zerados!")
12850:
          End If
        Else
          If Not M_fCalcFeriasProv(M_dDtFimVigOrig, iDirTipoFolha) Then
            M_sWriteStatus("** Erro no Cálculo de Provisão! Valores foram zerados!")
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
12875:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro no Cálculo de Provisão! Valores foram zerados!")
12880:
          End If
        End If
      Else
        RSC.AvFerProp = 0
        RSC.AvFerVenc = 0
        FER.Saldo = 0
        FER.Antecip = 0
      End If

      ' Counts months worked in the end year for the 13th salary, starting at 1 January or at
      ' admission if later. Months strictly between the start and end months count whole. The
      ' start month counts when 15 or more of its days remain, and a different end month counts
      ' when its last day is 15 or later. Example: admission on day 10 of the end month, which
      ' ends on day 31: fMes = 3 - 3 - 1 clamps to 0, iInm = 31 - 10 + 1 = 22 raises fMes to 1,
      ' and the second block is skipped.
      dRefer = CDate("01/01/" & M_dDtFimVigOrig.Year()).ToString("dd/MM/yyyy")
      If DateDiff("d", PES.dtAdmissao, dRefer) < 0 Then
        dRefer = PES.dtAdmissao
      End If

      fMes = Month(M_dDtFimVigOrig) - 1 - (Month(dRefer) + 1) + 1

      If fMes < 0 Then fMes = 0

      If Month(dRefer) = Month(M_dDtFimVigOrig) And Year(dRefer) = Year(M_dDtFimVigOrig) Then
        fDias = Day(M_dDtFimVigOrig)
      Else
        fDias = oDll.CR_fUltimoDiaMes(Month(dRefer), Year(dRefer))
      End If

      iInm = fDias - Day(dRefer) + 1
      If iInm >= 15 Then
        fMes = fMes + 1
      End If

      If Month(dRefer) = Month(M_dDtFimVigOrig) And Year(dRefer) = Year(M_dDtFimVigOrig) Then
      Else
        fDias = 1
        iInm = Day(M_dDtFimVigOrig) - fDias + 1
        If iInm >= 15 Then
          fMes = fMes + 1
        End If
      End If

      If Not M_fCarregaMovimento(PES.lCodPess, wTipoFolhaFer) Then
        M_sWriteStatus("** Erro na carga dos movimentos!")
13035:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na carga dos movimentos!")
13040:
        GoTo Trata10120
      End If

      nTSrv = 0
      nAvPrv = 0
      iNroAvos = 0

      ' Absence avos are counted up to the rescission date for rescissions and up to the period
      ' end otherwise. The result is subtracted from fMes. An error zeroes BRD(32), BRD(91) and
      ' BRD(99).
      If iTrt = TPFLH_RES Then
        RSC.AvInden = AvInden.Value
        iRet = M_fAvosAfastamento(PES.lCodPess, dRefer, DtResPessCle.Value, nTSrv, nAvPrv, iNroAvos)
      Else
        iRet = M_fAvosAfastamento(PES.lCodPess, dRefer, M_dDtFimVigOrig, nTSrv, nAvPrv, iNroAvos)
      End If
      If iRet < 0 Then
        M_sWriteStatus("** Erro no Cálculo de Avos de Afastamento! Valores foram zerados!")
        M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13105:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro no Cálculo de Avos de Afastamento! Valores foram zerados!")
13110:
        BRD(32).Num = 0
        BRD(91).Num = 0
        BRD(99).Num = 0
      Else
        fMes -= iRet
        If fMes < 0 Then fMes = 0
        BRD(32).Num = fMes
        BRD(91).Num = nTSrv
        BRD(99).Num = nAvPrv
      End If

      FER.Licenca = 0

      Select Case Val(wTipoFolhaFer)

        Case 1
          ' Collective vacation covers the folha period, and with abono a third of its days become
          ' abono. Example: 30 days give Abono 10, DGozo 20 and DirMax 30.
          If BRD(50).Num = 1 Then
            M_dDtFimVig = CDate(FPG.DtFimVig)
            M_dDtFimVigOrig = CDate(FPG.DtFimVigOrig)
            FER.dtIniUsu = M_dDtIniVig
            FER.dtFimUsu = M_dDtFimVig
            FER.dtRet = DateAdd("d", 1, FER.dtFimUsu)
            FER.dtPag = M_dDtPagto

            FER.DGozo = DateDiff("d", FER.dtIniUsu, FER.dtFimUsu) + 1

            If SEL.TemAbono Then
              FER.TemAb = 1
              FER.Abono = FER.DGozo / 3
              FER.DGozo = FER.DGozo - FER.Abono
            Else
              FER.TemAb = 0
              FER.Abono = 0
            End If

            ' Each failed check below skips only this person, through ProxReg. Once every check
            ' passes, the period end dates move to the gozo end so the rest of the calculation
            ' uses it.
            FER.DirMax = FER.DGozo + FER.Abono

            'carrega historico de aquisicao de ferias (estado final do periodo de aquisicao corrente)
            If M_fExistePrimPerFerias(PES.dtIniAqs, FER.dtIniUsu) Then
              M_sWriteStatus("** Férias colet. não calculadas! Primeiro período já calculado!")
              M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13280:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Férias colet. não calculadas! Primeiro período já calculado!")
13285:
              GoTo ProxReg
            End If
            iDiasAfast = M_f760047(PES.lCodPess, FER.dtIniUsu, FER.dtFimUsu, 0)
            If iDiasAfast > 0 Then
              M_sWriteStatus("** Férias coletivas não calculadas. Período de férias conflita com afastamento!")
              M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")" &
                                 "  ** Férias colet. não calculadas. Período de férias conflita " &
                                 "com afastamento!")
              GoTo ProxReg
            End If

            'CST0080 - Deduzido período aquisitivo perdido
            If M_DeducPAFeriasPerdido Then
              ' With the deduction on, the acquisition period ends one day before the anniversary
              ' of PES.dtIniAqs, or earlier if a contract suspension moves the end. More than 180
              ' days of absence inside it skips the person.
              sDtAlter = DateAdd("yyyy", +1, PES.dtIniAqs)
              sDtAlter = DateAdd("d", -1, sDtAlter)
              iSuspContr = M_f77VerifSuspContr(PES.lCodPess, PES.dtIniAqs, sDtAlter)
              If iSuspContr = 1 Then
                sObs = M_f77DeterFimPerAqs(PES.lCodPess, PES.dtIniAqs, sDtAlter)
                sDtAlter = sObs
              End If
              iDiasAfast = M_f760047(PES.lCodPess, PES.dtIniAqs, sDtAlter, 1)
              If iDiasAfast > 180 Then
                M_sWriteStatus("** Férias colet. não calculadas. Afastamento superior a 180 dias!")
                M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13330:
                oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Férias colet. não calculadas. Afastamento superior a 180 dias!")
13335:
                GoTo ProxReg
              End If
            End If

            If Not M_f76GetDireitoFerias(4) Then
              M_sWriteStatus("** Férias colet. não calculadas!")
              M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13365:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Férias colet. não calculadas!")
13370:
              GoTo ProxReg
            End If

            If FER.DirMax = 0 Then
              M_sWriteStatus("** Colaborador sem direito a férias!")
              M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13395:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Colaborador sem direito a férias!")
13400:
              GoTo ProxReg
            End If

            M_dDtFimVig = CDate(FER.dtFimUsu)
            M_dDtFimVigOrig = CDate(FER.dtFimUsu)

            If SEL.Tem13Sal Then
              FER.Tem13 = 1
            End If

            FER.TratPAQ = -1
            FER.CalcFixo = 0

          End If

        Case 2
          ' This branch reads the vacation fields, which are bound only when wTipoFolhaFer equals
          ' TPFLH_FER. The period, original period and payment date all move to the row's gozo
          ' dates, and the FER values come from the row.
          M_dDtIniVig = DtIniUsu.Value
          M_dDtFimVig = DtFimUsu.Value
          M_dDtIniVigOrig = DtIniUsu.Value
          M_dDtFimVigOrig = DtFimUsu.Value
          M_dDtPagto = DtPagFer.Value

          FER.dtIniAqs = DtIniAqsFer.Value
          FER.dtFimAqs = DtFimAqsFer.Value
          FER.dtIniUsu = M_dDtIniVig
          FER.dtFimUsu = M_dDtFimVig
13495:
          FER.dtFimUsuOIT = ""
          'CST0139 : Tratamento de Férias
13500:
          If M_CSTGLB = "CST0139" Then
13505:
            ' For CST0139 the OIT end date is kept only when the field is non-null and holds a
            ' valid date. Otherwise it stays empty.
            If Not IsDBNull(DtFimOit.Value) Then
13510:
              If IsDate(DtFimOit.Value) Then
13515:
                FER.dtFimUsuOIT = DtFimOit.Value
13520:
              End If
13525:
            End If
13530:
          End If
13535:
          FER.dtRet = DtRetFer.Value
          FER.dtPag = M_dDtPagto

          FER.DGozo = oDll.CR_fFormataValor(DiasGozo.Value)
          FER.Abono = oDll.CR_fFormataValor(DiasAbono.Value)
          FER.TemAb = TemAbono.Value
          FER.Tem13 = Tem13.Value
          FER.Periodo = PeriodoFer.Value
          FER.Saldo = oDll.CR_fFormataValor(SaldoFer.Value)
          FER.Antecip = oDll.CR_fFormataValor(AntecipFer.Value)
          FER.TratPAQ = 0 & TratPAQ.Value
          FER.CalcFixo = 0 & CalcFixo.Value
          FER.DirProg = 0 & oDll.CR_fFormataValor(DirProg.Value)

          If M_DeducPAFeriasPerdido Then
            iDiasAfast = M_f760047(PES.lCodPess, FER.dtIniAqs, FER.dtFimAqs, 1)
            If iDiasAfast > 180 Then
              M_sWriteStatus("** Férias não calculadas. Afastamento superior a 180 dias!")
              M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13620:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Férias não calculadas. Afastamento superior a 180 dias!")
13625:
              GoTo ProxReg
            End If
          End If

          iDiasAfast = M_f760047(PES.lCodPess, FER.dtIniUsu, FER.dtFimUsu, 0)
          If iDiasAfast > 0 Then
            M_sWriteStatus("** Férias não calculadas. Período de férias conflita com afastamento!")
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")" & "  ** Férias não calculadas. Período de férias conflita com afastamento!")
            GoTo ProxReg
          End If

          If Not M_f76GetDireitoFerias("" & FER.Periodo) Then
            M_sWriteStatus("** Férias não calculadas!")
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13655:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Férias não calculadas!")
13660:
            GoTo ProxReg
          End If

          If FER.DirMax = 0 Then
            M_sWriteStatus("** Colaborador sem direito a férias!")
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13685:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Colaborador sem direito a férias!")
13690:
            GoTo ProxReg
          End If

          M_dDtFimVig = CDate(FER.dtFimUsu)
          M_dDtFimVigOrig = CDate(FER.dtFimUsu)

        Case 3
          ' Rescission branch, reading fields bound only for TPFLH_RES. If M_fSePessTemEstab
          ' returns 1, the user is asked whether to continue with a person who has stability; a
          ' result of -1 ends the run.
          iRet = M_fSePessTemEstab(PES.lCodPess, M_dDtFimVigOrig)

          If iRet = 1 Then
            If MsgBox("Colaborador tem estabilidade! Continua?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "Cálculo") <> MsgBoxResult.Yes Then
              M_sWriteStatus("** Cancelada: Colab. tem estabilidade!")
              M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
13765:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cancelada: Colab. tem estabilidade!")
13770:
              GoTo ProxReg
            End If
          ElseIf iRet = -1 Then
            GoTo Trata10120
          End If

          M_dDtPagto = DtPagRes.Value
          F_dFimPesq = DtResPessCle.Value

          RSC.dtIniAvi = "" & DtIniAvi.Value
          RSC.dtFimAvi = "" & DtFimAvi.Value
          RSC.DtPagto = M_dDtPagto
          RSC.dtResc = DtResPessCle.Value
          RSC.AvFerProp = oDll.CR_fFormataValor(AvFerProp.Value)
          RSC.Av13Sal = oDll.CR_fFormataValor(Av13Sal.Value)
          RSC.AvFerVenc = oDll.CR_fFormataValor(AvFerVenc.Value)
          RSC.TServico = oDll.CR_fFormataValor(TServico.Value)
          RSC.AvInden = AvInden.Value 'avos adic indenizado rescisão
          RSC.CausaRsc = CausaRsc.Value
          RSC.DiasFimCtr = DiasFimCtr.Value
          RSC.DiasAviso = oDll.CR_fFormataValor(DiasAviso.Value)
          RSC.CausaRAIS = CausaRAIS.Value
          RSC.CausaFGTS = CausaFGTS.Value
          RSC.CausaCAGED = CausaCAGED.Value
          RSC.CodMotivo = "" & CodMotivo.Value

          ' Calculated future folhas stop the whole run. A calculated future benefit folha instead
          ' asks the user: Yes stops the run, while No records the situation in the audit and
          ' continues.
          iRet = M_fFolhasFuturasJaCalculadas(PES.lCodPess, CompetPROC, CompetProxProc, FolhaProc, FolhaProxProc)
          If iRet = 1 Then
            If FolhaProxProc = 1 Then
              MsgBox("Existem folhas de competências futuras calculadas para este colaborador." & " (Folha: " & CompetPROC & " Compet.: " & CompetProxProc & ")" & " Por favor revise!", MsgBoxStyle.Information, "Cálculo Matrícula: " & PES.lNroMatr)
              M_sWriteStatus("** Cancelada: Folhas de competências futuras calculadas!")
13910:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cancelada: Folhas de competências futuras calculadas!")
13915:
              GoTo Trata10120
            ElseIf FolhaProc = 1 Then
              If MsgBox("Há folha de benefícios  de competências futuras calculadas para este colaborador.  (Folha: " _
                           & CompetPROC & " Compet.: " & CompetProxProc & ")  Interrompe?", _
                           MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _
                           "Cálculo Matrícula: " & PES.lNroMatr) = MsgBoxResult.Yes Then
                M_sWriteStatus("** Cancelada: Folha apropr. já calculada!")
13935:
                oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cancelada: Folha apropr. já calculada!")
13940:
                GoTo Trata10120
              Else
                oAudit.CR_aCodEmpresa = FPG.CodEmpresa
13955:
                oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial _
                                   & ") ** Cálculo de Rescisão: Há folha de benefícios " _
                                   & " de competências futuras calculadas para este colaborador. " _
                                   & " (Folha: " & CompetPROC & " Compet.: " & CompetProxProc & ") ")
13960:
              End If
            End If
          End If

          'identifica se  folha apropr. foi calculada para o usuario,interrompendo ressarcimentos e rescisao
          iRet = M_fApropJaCalculada(PES.lCodPess)

          ' With mPermiteRescApropCalc set, the user may continue past an apropriadora folha that
          ' was already calculated. Without it the run stops. A result of -1 also stops the run.
          If iRet = 1 Then
            If mPermiteRescApropCalc Then
              If MsgBox("Folha Apropriadora já foi calculada! Interrompe?", _
                             MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _
                             "Cálculo Matrícula: " & PES.lNroMatr) = MsgBoxResult.Yes Then
                M_sWriteStatus("** Cancelada: Folha apropr. já calculada!")
14000:
                oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cancelada: Folha apropr. já calculada!")
14005:
                GoTo Trata10120
              End If
            Else
              MsgBox("Folha Apropriadora já foi calculada!", MsgBoxStyle.Information, "Cálculo Matrícula: " & PES.lNroMatr)
              M_sWriteStatus("** Cancelada: Folha apropr. já calculada!")
14030:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cancelada: Folha apropr. já calculada!")
14035:
              GoTo Trata10120
            End If
          ElseIf iRet = -1 Then
            GoTo Trata10120
          End If

          'verifica existencia de ferias calculadas na competencia
          iRet = M_fFeriasJaCalculadas(PES.lCodPess)
          If iRet = 1 Then
            If MsgBox("Há Férias calculadas nesta competência! Interrompe?", _
                             MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _
                             "Cálculo Matrícula: " & PES.lNroMatr) = MsgBoxResult.Yes Then
              M_sWriteStatus("** Cancelada: Férias calculadas na competência!")
14080:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cancelada: Férias calculadas na competência!")
14085:
              GoTo Trata10120
            End If
          End If

          ' The rescission acquisition period runs for one year from its start and ends the day
          ' before the anniversary; a start on the 15th of a month ends on the 14th of that month
          ' a year later. A contract suspension can move the end.
          FER.dtIniAqs = DtIniAqsRes.Value
          FER.dtFimAqs = DateAdd("yyyy", +1, FER.dtIniAqs)

          'fim do periodo de aquisição = um dia antes do aniversário
          FER.dtFimAqs = DateAdd("d", -1, FER.dtFimAqs)

          'CST0080 - Dedução sobre o peri.aquisit menos as susp.contratuais
          iSuspContr = M_f77VerifSuspContr(PES.lCodPess, FER.dtIniAqs, FER.dtFimAqs)
          If iSuspContr = 1 Then
            sObs = M_f77DeterFimPerAqs(PES.lCodPess, FER.dtIniAqs, FER.dtFimAqs)
            FER.dtFimAqs = sObs
          End If

          ' Failing to get vacation rights is only logged here, whereas the other branches skip
          ' the person.
          If Not M_f76GetDireitoFerias(5) Then
            M_sWriteStatus("** Férias na rescisão não calculadas!")
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
14130:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Férias na rescisão não calculadas!")
14135:
          End If

          ' A result of 0 means no history, so saldo, antecipação and maximum right are zero. A
          ' result of 1 copies them from HPA. Any other value ends the run.
          iRet = M_fBuscaHistAqs(PES.lCodPess)
          If iRet = 0 Then
            FER.Saldo = 0
            FER.Antecip = 0
            FER.DirMax = 0
          ElseIf iRet = 1 Then
            FER.Saldo = HPA.Saldo
            FER.Antecip = HPA.Antecip
            FER.DirMax = HPA.DirMax
          Else
            M_sWriteStatus("** Erro na busca do Histórico de Férias!")
14195:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na busca do Histórico de Férias!")
14200:
            GoTo Trata10120
          End If

        ' Type 4 complementary folhas only load the occurrences of the apropriadora folha.
        Case 4
          ' tipo de folha complementar especifica com calculo apenas do que esta na ocorr. da folha apropr.
          If Not M_fCarregaOcorrAprop(PES.lCodPess) Then
            M_sWriteStatus("** Erro na carga das ocorr. da Folha Apropriadora")
            M_sWriteStatus("** Folha: " & FPG.CodFolha & " Aprop: " & FPG.CodFolhaApr)
14225:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na carga das ocorr. da Folha Apropriadora")
14230:
            GoTo Trata10120
          End If

      End Select

      If PES.iCadNorRed = 1 Then
        sSitCodigo = "" & CodHorario.Value

        ' For CST0035, when the contract end, or failing that its prorogation end, falls inside
        ' the search period, M_VectoContr records it. F_dFimPesq is saved and restored around the
        ' situation lookup. Dates are compared as yyyy/MM/dd strings, whose text order matches
        ' date order.
        If M_CSTGLB = "CST0035" Then
          ' buscar a sigla do último movimento contratual em que a data está dentro do intervalo do período
          M_VectoContr = ""
          If Not IsDBNull(DtTerminoContrato.Value) Then
            If Trim(DtTerminoContrato.Value) <> "" Then
              If CDate(DtTerminoContrato.Value).ToString("yyyy/MM/dd") >= F_dIniPesq.ToString("yyyy/MM/dd") _
                  And CDate(DtTerminoContrato.Value).ToString("yyyy/MM/dd") <= VB6Methods.Format6(F_dFimPesq, "yyyy/mm/dd", 0, 0) Then
                M_VectoContr = DtTerminoContrato.Value
                sRef = F_dFimPesq
                PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sSitCodigo)
                F_dFimPesq = sRef
              ElseIf Not IsDBNull(DtTermProrrogContr.Value) AndAlso Trim(DtTermProrrogContr.Value) <> "" Then
                If CDate(DtTermProrrogContr.Value).ToString("yyyy/MM/dd") >= F_dIniPesq.ToString("yyyy/MM/dd") _
                    And CDate(DtTermProrrogContr.Value).ToString("yyyy/MM/dd") <= VB6Methods.Format6(F_dFimPesq, "yyyy/mm/dd", 0, 0) Then
                  M_VectoContr = DtTermProrrogContr.Value
                  sRef = F_dFimPesq
                  PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sSitCodigo)
                  F_dFimPesq = sRef
                Else
                  PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sSitCodigo)
                End If
              Else
                PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sSitCodigo)
              End If
            Else
              PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sSitCodigo)
            End If
          Else
            PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sSitCodigo)
          End If
        Else
          PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sSitCodigo)
        End If

        ' A situation of -1 ends the run. Otherwise the day-count registers are copied from M_DJ.
        If PES.iSituacao = -1 Then 'erro
          M_sWriteStatus("** Erro na identif. da situação!")
14425:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na identif. da situação!")
14430:
          GoTo Trata10120
        End If
        BRD(51).Num = M_DJ.Trabalhados
        BRD(52).Num = M_DJ.Repousos

        BRD(69).Str = CStr(SIT.iRISit)
        BRD(90).Num = M_DJ.JorCompEfet
        BRD(96).Num = M_DJ.TrabalhadosCPrgFer
        BRD(97).Num = M_DJ.RepousosCPrgFer
        BRD(98).Num = M_DJ.JorCompEfetCPrgFer
        BRD(108).Num = M_DJ.DiasFerProgramadas

        BRD(100).Num = M_DJ.SuspAdvertencia
        BRD(101).Num = M_DJ.SuspDiasCorridos
        BRD(102).Num = M_DJ.SuspDiasUteis
        BRD(103).Num = M_DJ.SuspDiasCompensados

        BRD(106).Num = M_DJ.FeriadosEfetivos
        BRD(114).Num = M_DJ.DiasNuloEfetivo

        BRD(169).Num = M_DJ.RepousosFerias

      Else
        ' Registers that are not normal get situation 1 and zeroed day and hour registers. Their
        ' suspension, holiday and null-day counts still come from M_DJ.
        PES.iSituacao = 1

        'D.J.
        BRD(53).Num = 0
        BRD(67).Num = 0
        BRD(64).Num = 0
        BRD(65).Num = 0
        BRD(62).Num = 0

        BRD(66).Num = 0
        BRD(63).Num = 0
        BRD(60).Num = 0
        BRD(61).Num = 0

        BRD(51).Num = 0
        BRD(52).Num = 0

        BRD(69).Str = "10"
        BRD(90).Num = 0
        BRD(96).Num = 0
        BRD(97).Num = 0
        BRD(98).Num = 0
        BRD(108).Num = 0

        BRD(100).Num = M_DJ.SuspAdvertencia
        BRD(101).Num = M_DJ.SuspDiasCorridos
        BRD(102).Num = M_DJ.SuspDiasUteis
        BRD(103).Num = M_DJ.SuspDiasCompensados

        BRD(106).Num = M_DJ.FeriadosEfetivos
        BRD(114).Num = M_DJ.DiasNuloEfetivo

        BRD(118).Num = 0
        BRD(119).Num = 0
        BRD(120).Num = 0
        BRD(121).Num = 0
        BRD(122).Num = 0
        BRD(123).Num = 0
        BRD(124).Num = 0
        BRD(125).Num = 0
        BRD(126).Num = 0
        BRD(127).Num = 0
        BRD(128).Num = 0
        BRD(130).Num = 0
        BRD(131).Num = 0
        BRD(134).Num = 0
        BRD(135).Num = 0
        BRD(136).Num = 0
        BRD(137).Num = 0
        BRD(138).Num = 0
        BRD(139).Num = 0
        BRD(140).Num = 0
        BRD(141).Num = 0
        BRD(142).Num = 0
        BRD(143).Num = 0
        BRD(144).Num = 0
        BRD(145).Num = 0
        BRD(146).Num = 0
        BRD(147).Num = 0
        BRD(148).Num = 0
        BRD(149).Num = 0
        BRD(165).Num = 0
        BRD(156).Num = 0
        BRD(157).Num = 0
        BRD(158).Num = 0
        BRD(166).Num = 0
        BRD(167).Num = 0
        BRD(168).Num = 0
        BRD(169).Num = 0

      End If

      ' VB evaluates And before Or, so the condition reduces to this: skip the person unless the
      ' situation is 3 and either CalculaDesligados is nonzero or TpFolhaESocial is 5. For a
      ' situation linked to the folha, a rescission of someone in situation 2 asks for
      ' confirmation, and a No ends the run.
      If Not M_vSituacao(PES.iSituacao) Then
14790:
        If Not FPG.CalculaDesligados <> 0 And Not FPG.TpFolhaESocial = 5 And PES.iSituacao = 3 Or
         Not PES.iSituacao = 3 Or PES.iSituacao = 3 And Not FPG.TpFolhaESocial = 5 And
         FPG.CalculaDesligados = 0 Then
14795:
          M_sWriteStatus("** Situação não vinculada à folha")
          M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") (Sit:" & PES.iSituacao & ")")
14805:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Situação não vinculada à folha (Sit:" & PES.iSituacao & ")")
14810:
          GoTo ProxReg
        End If

      ElseIf PES.iSituacao = 2 And wTipoFolhaFer = TPFLH_RES Then
        M_sWriteStatus("** Rescisão para Colaborador em férias - Matricula: " & PES.lNroMatr)
        If MsgBox("Rescisão para Colaborador em Férias! Continua?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Cálculo") <> MsgBoxResult.Yes Then
          M_sWriteStatus("** Cancelada pelo usuário")
14845:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Rescisão para Colaborador em férias - cancelado pelo usuário")
14850:
          GoTo Trata10120
        End If
      End If

      ' Complementary type 1 loads the rubrics of the original folha into a freshly sized BRBX
      ' before the calculation.
      If BRD(48).Num = 1 Then
        ReDim BRBX(5000)
        If Not M_fBuscaRubFolOrig(PES.lCodPess) Then
          iRet = M_fMsgErro(222, "", crEnumTipoErro.crTInfo, "Cálculo")
          M_sWriteStatus("** Folha Complementar: Erro na carga rubricas originais")
14905:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Folha Complementar: Erro na carga rubricas originais")
14910:
          GoTo Trata10120
        End If
      End If

      'cancela processamento se o usuario pressionou esc
      If M_iCancelado Then GoTo CancelP

      ' The period dates go into the registers before Trata10215 runs. The calculation memory is
      ' then cleared, and a failure there is only logged.
      BRD(40).Data = CStr(M_dDtIniVigOrig)
      BRD(49).Data = CStr(M_dDtFimVigOrig)
      BRD(80).Data = CStr(M_dDtIniVig)
      BRD(81).Data = CStr(M_dDtFimVig)

      If Not M_fLimpaMemCalc(PES.lCodPess, M_dDtIniVig) Then
        M_sWriteStatus("** Cálculo: Erro na limpeza da Memória de Cálculo!")
        M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
14975:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cálculo: Erro na limpeza da Memória de Cálculo!")
14980:
      End If
      '----------------------------------------------------
      ' Removendo a recursividade: o retorno do bloco
      ' Trata10215 é controlado pela pilha ArrPilha.
      ' Alterado na versão 81. Esta recursividade gerava
      ' erro de stack overflow.
      ArrPilha.Push(1)
      GoTo Trata10215
' Control returns here from Trata10215 once the person registers are filled, including the
' rescission date in BRD(20).
calc12:

      'se a folha nao for de rescisão, verifica a situação do colaborador
      If wTipoFolhaFer <> TPFLH_RES Then
14995:
        ' With And before Or, this check applies when F_AbrangFolhaComplem is not 2, or when the
        ' folha is neither complementary type 1 nor eSocial type 5. A rescission date in BRD(20)
        ' combined with a situation other than 3 ends the run.
        If Not FPG.FolhaComplem = 1 And Not FPG.TpFolhaESocial = 5 Or Not F_AbrangFolhaComplem = 2 Or
          F_AbrangFolhaComplem = 2 And Not FPG.FolhaComplem = 1 And Not FPG.TpFolhaESocial = 5 Then
15000:
          If IsDate(BRD(20).Data) And Not (PES.iSituacao = 3) Then
            MsgBox("Última situação do colaborador está incompatível com informações rescisórias do cadastro!", MsgBoxStyle.Information, "Cálculo")
            M_sWriteStatus("** Última situação do colaborador inválida, está incompatível com informações rescisórias do cadastro!")
15015:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Última situação do colaborador inválida, está incompatível com informações rescisórias do cadastro!")
15020:
            GoTo Trata10120
          End If
15030:
        End If
15035:
      End If

      'limpa as posições de memória gerenciais
      For iRet = 1 To 31
        BRG(iRet).Num = 0
        BRG(iRet).Str = ""
        BRG(iRet).Data = ""
      Next

      ' The payment-month register is the first day of the payment month, with the month padded to
      ' two digits.
      BRD(68).Data = "01/" & VB6Methods.Format6(Month(CDate(M_dDtPagto)), "0#", 0, 0) & "/" & Year(CDate(M_dDtPagto))

      If M_f76GetNroDepTrib(PES.lCodPess, M_dDtFimVigOrig) Then
        BRD(7).Num = M_DP.NroIR
        BRD(28).Num = M_DP.NroSF
      Else
        M_sWriteStatus("** Cálculo: Erro na busca dos dependentes tributáveis!")
15095:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cálculo: Erro na busca dos dependentes tributáveis!")
15100:
        GoTo Trata10120
      End If

      ' A failed schedule distribution is only logged, while the other lookups in this stretch end
      ' the run on failure.
      If Not M_f76CarregaDistrQH(BRD(17).Str) Then
        M_sWriteStatus("** Cálculo: Erro na busca da Distr. da Carga Horária!(Horario:" & BRD(17).Str & ")")
        M_sWriteStatus("** Cálculo: Distribuição desconsiderada")
        M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
15130:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cálculo: Erro na busca da Distr. da Carga Horária!(Horario:" & BRD(17).Str & ")")
15135:
      End If

      If Not M_fCarregaGratif() Then
        M_sWriteStatus("** Cálculo: Erro na busca das Gratificações")
15150:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Cálculo: Erro na busca das Gratificações")
15155:
        GoTo Trata10120
      End If

      ' mClasseBD 0 selects M_fMontaRFixa2, and any other value selects M_fMontaRFixa.
      If mClasseBD = 0 Then
        If Not M_fMontaRFixa2() Then
          M_sWriteStatus("** Erro na carga das Rubricas Fixas!")
15175:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na carga das Rubricas Fixas!")
15176:
          GoTo Trata10120
        End If
      Else
        If Not M_fMontaRFixa() Then
          M_sWriteStatus("** Erro na carga das Rubricas Fixas!")
15177:
          oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na carga das Rubricas Fixas!")
15180:
          GoTo Trata10120
        End If
      End If

      'início do processamento das rubricas ordenadas
      For iOrd = 0 To M_iMaxRubOrd

        ' Rubrics run in OrdCalc order from 0 to M_iMaxRubOrd. Each one resets BRD(76), BRD(132)
        ' and BRD(133), and its Proc is set to 3 before or after its base or rule is handled.
        System.Windows.Forms.Application.DoEvents()

        If M_iCancelado Then GoTo CancelP

        BRD(76).Num = 0
        BRD(132).Data = ""
        BRD(133).Data = ""

15285:
        If OrdCalc(iOrd) = 415 Then
15290:
          hErro = 0
        End If

        ' Nat 0 with Tipo 3 is skipped entirely. Nat 0 with a nonzero Proc accumulates its base
        ' and goes to calc10. Nat 2 loads its fixed value first and goes only to calc10 when Proc
        ' is 0; when BRD(76) is positive after the load, the fixed-rubric log result goes to
        ' BRD(77).
        Select Case BRB(OrdCalc(iOrd)).Nat

          Case 0
            If BRB(OrdCalc(iOrd)).Tipo = 3 Then Continue For

            'acumulacao de base eventuais
            If BRB(OrdCalc(iOrd)).Proc <> 0 Then

              iContBase = BRB(OrdCalc(iOrd)).Campo(0)
              iContRub = BRB(OrdCalc(iOrd)).Campo(1)

              If Not M_fAcumulaBase(OrdCalc(iOrd), iContRub, iContBase, 2) Then
                M_sWriteStatus("** Erro na acumulação de base (" & OrdCalc(iOrd) & ")")
15345:
                oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na acumulação de base (" & OrdCalc(iOrd) & ")")
15350:
                GoTo Trata10120
              End If

              BRB(OrdCalc(iOrd)).Proc = 3

              GoTo calc10

            End If

          Case 2
            If Not M_f76GetRFixa(OrdCalc(iOrd)) Then
              M_sWriteStatus("** Erro na busca da Rubrica Fixa (" & OrdCalc(iOrd) & ")")
15385:
              oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na busca da Rubrica Fixa (" & OrdCalc(iOrd) & ")")
15390:
              GoTo Trata10120
            End If

            If BRB(OrdCalc(iOrd)).Proc = 0 Then
              GoTo calc10
            End If

            If BRD(76).Num > 0 Then
              iRet = M_fLogRFixa(1, 0)
              If iRet >= 0 Then
                BRD(77).Num = iRet
              End If
            End If

        End Select

        wRegraCalc = Trim(BRB(OrdCalc(iOrd)).Regra)

        ' A rubric with no rule is an error for Nat 0. For other natures it only accumulates its
        ' base, and only when Proc is nonzero.
        If wRegraCalc = "" Then

          'SE NAO TEM REGRA
          If BRB(OrdCalc(iOrd)).Nat = 0 Then
            iRet = M_fMsgErro(41, "", crEnumTipoErro.crTInfo, "Rubrica: " & OrdCalc(iOrd))
            M_sWriteStatus("** Rubrica calculada: " & CStr(OrdCalc(iOrd)) & " sem Regra")
15475:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Rubrica calculada: " & OrdCalc(iOrd) & " sem Regra")
15480:
            GoTo Trata10120
          End If

          If BRB(OrdCalc(iOrd)).Proc = 0 Then
            GoTo calc10
          End If

          'acumulacao de base fixas
          iContBase = BRB(OrdCalc(iOrd)).Campo(0)
          iContRub = BRB(OrdCalc(iOrd)).Campo(1)
          If Not M_fAcumulaBase(OrdCalc(iOrd), iContRub, iContBase, 2) Then
            M_sWriteStatus("** Erro na acumulação de base (" & OrdCalc(iOrd) & ")")
15525:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro na acumulação de base (" & OrdCalc(iOrd) & ")")
15530:
            GoTo Trata10120
          End If

          BRB(OrdCalc(iOrd)).Proc = 3

        Else

          ' The rule receives the rubric's two Campo values, its number and its Proc state through
          ' BRD(54) to BRD(57). M_f76SoftCalc returning a negative value ends the run, and 11
          ' skips to the next person without writing data.
          BRD(54).Num = BRB(OrdCalc(iOrd)).Campo(0)
          BRD(55).Num = BRB(OrdCalc(iOrd)).Campo(1)
          BRD(56).Num = OrdCalc(iOrd)
          BRD(57).Num = BRB(OrdCalc(iOrd)).Proc

          If M_fModoExec = 2 Then
            My.Forms.fMonitor.txRegra.Text = wRegraCalc
            My.Forms.fMonitor.txRub.Text = CStr(OrdCalc(iOrd))
            My.Forms.fMonitor.txRef.Text = CStr(BRD(54).Num)
            My.Forms.fMonitor.txVlr.Text = CStr(BRD(55).Num)
          End If

          BRB(OrdCalc(iOrd)).Proc = 3
          iRubCalcPDR = CStr(OrdCalc(iOrd))

          iRet = M_f76SoftCalc(wRegraCalc)

          System.Windows.Forms.Application.DoEvents()

          If iRet < 0 Then
            M_sWriteStatus("** Erro no cálculo: " & wRegraCalc)
15640:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro no cálculo: " & wRegraCalc)
15645:
            GoTo Trata10120
          ElseIf iRet = 11 Then
            GoTo ProxReg
          End If

        End If

' Every rubric except Nat 3 passes through M_fComplementar, even when its rule or base was
' skipped.
calc10:

        If BRB(OrdCalc(iOrd)).Nat <> 3 Then

          If Not M_fComplementar(OrdCalc(iOrd)) Then
            M_sWriteStatus("** Erro: Complementar de " & OrdCalc(iOrd))
15690:
            oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro: Complementar de " & OrdCalc(iOrd))
15695:
            GoTo Trata10120
          End If

        End If

      Next

      'grava ficha financeira/totais

      If M_fModoExec = 0 Then
        '----------------------------------------------------
        ' Alterado versão 81.
        ' O progresso só é mostrado nos registros selecionados,
        ' para não deixar o processamento lento.
        '----------------------------------------------------
        If EOF_ Then
          RaiseEvent Progresso(sMsgExcl & "Calculando...", "Gravando Dados...", nPercParcial, nPercentual)
        End If
      Else
        M_iCancelado = M_fSetMonitor(1, "Calculando...", "Gravando Ficha Financeira...")
      End If

      If M_iCancelado Then GoTo CancelP

      ' For CST0007, a valid processing date overwrites BRD(19) before the data is written.
      If M_CSTGLB = "CST0007" Then
        If IsDate(mDataProcessamento) Then
          BRD(19).Data = VB6Methods.Format6(mDataProcessamento, "dd/mm/yyyy", 0, 0)
        Else
          BRD(19).Data = ""
        End If
      End If
15795:
      ' Data is updated before the financial record is flushed, and a failure in either step ends
      ' the run.
      If Not M_fAtualizaDados(iTrt, mConexao) Then
15800:
        M_sWriteStatus("** Erro: Atualização de Dados")
15805:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro: Atualização de Dados")
15810:
        GoTo Trata10120
      End If

      If Not M_f76FlushFichaFinanc(PES.lCodPess) Then
        M_sWriteStatus("** Erro: Gravação da Ficha Financeira")
15830:
        oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Erro: Gravação da Ficha Financeira")
15835:
        GoTo Trata10120
      End If

' Every person, skipped ones included, writes "CodPess | seconds" to the trace before the cursor
' moves on.
ProxReg:

      Dim dFimSegundos As DateTime = DateTime.Now
      System.Diagnostics.Trace.WriteLine(String.Format("{0} | {1}", CodPess.Value, DateDiff(DateInterval.Second, dIniSegundos, dFimSegundos)))

      'próxima pessoa selecionada
      RS.MoveNext()

    End While

    If M_fModoExec = 2 Then
      My.Forms.fMonitor.Close()
    End If

    If REGTIME.CNT = 0 Then
      M_sWriteStatus("** Nenhuma pessoa Selecionada para cálculo!")
15885:
      oAudit.CR_Registra(sIdFolha & "  ** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")  ** Nenhuma pessoa Selecionada para cálculo!")
15890:
    End If

    sEncerra(0)

' In global mode wReplicaRForm is set so the next company reuses the loaded tables. Normal mode
' falls through into FechaP.
ProxEmpresa:

    If pModo = crEnumModoCalculo.cr1ModoGlobal Then
      RaiseEvent Progresso(sMsgExcl & "Calculando...", "", 0, nPercentual) 'caso global atualiza a progress bar apenas com sMsgExcl
      wReplicaRForm = True
      GoTo NovaEmpresa
    End If

    '*fecha recordset de processamento
FechaP:

    ' Closes the recordset, drops the shared arrays and closes the diary. It then copies Erro into
    ' the public error fields and raises Resposta. M_iCalculando returns to 0 only on this path.
    If Not RS Is Nothing AndAlso RS.State = ADODB.ObjectStateEnum.adStateOpen Then
      RS.Close()
    End If
    RS = Nothing
    System.Windows.Forms.Application.DoEvents()

    'libera variaveis cliente-site
    BVR = Nothing
    TMP = Nothing
    RBI = Nothing

    'libera RDBs
    BRD = Nothing
    BRG = Nothing
    BRBX = Nothing
    OrdCalc = Nothing
    Cmp = Nothing

    'libera forms
    vRFix = Nothing
    BRTot = Nothing
    BNF_E = Nothing
    BFX_E = Nothing
    M_vSituacao = Nothing

    VB6FileMethods.FileClose6(M_fStHdl)

    'reinicializacao das variaveis publicas gerenciais
    mCodRegra = ""
    mNroLinha = 0

    mCodErro = Erro.Codigo
    mMsgErro = Erro.Descricao
    mTipoErro = Erro.Tipo
    mOndeOcorreu = Erro.OndeOcorreu
    If M_fMaqRTErro Then
      mCodRegra = Erro.CodRegra
      mNroLinha = Erro.NroLinha
    End If

    RaiseEvent Resposta(Erro.Status)

    M_iCalculando = 0

    Exit Sub

TrataErro:
    If M_fModoExec = 2 Then
      My.Forms.fMonitor.Close()
    End If

    ' Errors 7 and 94 get their own messages, 223 and 252. All others report the system number and
    ' text. The handler ends with Resume FechaP, which also clears the error state.
    Select Case Err.Number

      Case 7
        iRet = M_fMsgErro(223, "", crEnumTipoErro.crTInfo, sTrt & " Lin.: " & Erl())
      Case 94
        iRet = M_fMsgErro(252, "", crEnumTipoErro.crTInfo, sTrt & " Lin.: " & Erl())
      Case Else
        iRet = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crTSistema, sTrt & " Lin.: " & Erl())

    End Select

    M_sWriteStatus("** Erro:(" & CStr(Err.Number) & ")-" & Err.Description)

    If PES.lNroMatr > 0 Then
      mNroMatricula = PES.lNroMatr
      M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
    End If

    Resume FechaP
16160:
    Resume
16164:

' Escape cancellation reports message 140, clears mNroMatricula and closes through FechaP. Even in
' global mode it does not move on to the next company.
CancelP:
    If M_fModoExec = 2 Then
      My.Forms.fMonitor.Close()
    End If

    iRet = M_fMsgErro(140, "", crEnumTipoErro.crTInfo, "Cálculo")
    M_sWriteStatus("** Cálculo interrompido pelo usuário!")
    mNroMatricula = 0

    GoTo FechaP

' Handles errors the code detects itself. In global mode the run moves on to the next company
' instead of closing.
Trata10120:
    'tratamento um nivel acima do nivel de ultimo erro ocorrido
    System.Windows.Forms.Application.DoEvents()

    If M_fModoExec = 2 Then
      My.Forms.fMonitor.Close()
    End If

    M_sWriteStatus("** Cálculo interrompido por erro!")

    If PES.lNroMatr > 0 Then
      mNroMatricula = PES.lNroMatr
      M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & BRD(9).Num & ")")
    End If

    If pModo = crEnumModoCalculo.cr1ModoGlobal Then
      GoTo NovaEmpresa
    End If

    GoTo FechaP

' Fills the person registers from the current row. It is reached through GoTo after a code is
' pushed on ArrPilha, and it is left through RetornaPilha.
Trata10215:
16165:
    sTrt = "Registrador Interno"
    BRD(0).Num = 0

    BRD(25).Str = "" & TpSal.Value
16166:
    ' Salary types 1 and 2 use their own formulas. Any other type asks M_f77GetTipoSalESocial for
    ' its eSocial type.
    If BRD(25).Str <> "1" And BRD(25).Str <> "2" Then
      sTpSalESocial = M_f77GetTipoSalESocial(BRD(25).Str)
    Else
      sTpSalESocial = ""
    End If
16167:
    BRD(6).Data = CDate(DtAdmissao.Value).ToString("dd/MM/yyyy")

16168:
    If PES.iCadNorRed = 1 Then
16169:
      BRD(17).Str = "" & CodHorario.Value
      BRD(16).Data = "" & DtVigTabSal.Value
      PES.sTabSalarial = "" & CodTabSal.Value
16170:
      BRD(2).Num = M_QH.QHMes
      BRD(4).Num = M_QH.QHDia
      BRD(85).Num = M_QH.TpJornada

16171:
      ' A null DiasVT gives -1, which is then replaced by the schedule's transport days.
      If Not IsDBNull(DiasVT.Value) Then
        BRD(74).Num = CDbl(oDll.CR_fFormataValor(DiasVT.Value))
      Else
        BRD(74).Num = -1
      End If
16172:
      If BRD(74).Num = -1 Then
        BRD(74).Num = M_QH.DiasVT
      End If

16173:
      ' Meal vouchers come from the schedule and the competence month. A zero count takes the
      ' schedule's meal days, and a failed lookup gives 0.
      If oFAD.CR_fGetNroValesRef(BRD(17).Str, Month(BRD(29).Data), 1, nValefeicao) Then
        BRD(82).Num = nValefeicao
        If BRD(82).Num = 0 Then
          BRD(82).Num = M_QH.DiasVR
        End If
      Else
        M_sWriteStatus("** Erro: (" & oFAD.CR_CodErro & ")-" & oFAD.CR_MsgErro)
        M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") - Registrador vale refeição foi zerado!")
        BRD(82).Num = 0
      End If

16174:
      If Not IsDate(DtIniPer.Value) Then
        BRD(19).Data = BRD(6).Data
      Else
        BRD(19).Data = CDate(DtIniPer.Value).ToString("dd/MM/yyyy")
      End If

16175:
      BRD(23).Str = "" & CodSindicato.Value
      If oFAD.CR_fGetUFSindicato(BRD(23).Str, sFlt) Then
        BRD(89).Str = sFlt
      Else
        BRD(89).Str = ""
      End If

16176:
      ' Type 1 treats VrSal as an hourly rate: 10 with 220 monthly and 7.3333 daily hours gives
      ' 2200 a month and 73.33 a day. Type 2 treats it as monthly: 2200 / 220 gives 10 an hour.
      ' eSocial type "2" treats it as daily and divides by the daily hours. Any other type zeroes
      ' the salary registers.
      If BRD(25).Str = "1" Or BRD(25).Str = "2" Then
        If IsDBNull(AuxSaude.Value) Then 'aux.saud
          BRD(15).Num = 0
        Else
          BRD(15).Num = CDbl(AuxSaude.Value)
        End If
        BRD(1).Num = oDll.CR_fFormataValor(VrSal.Value)
      End If
16177:
      If BRD(25).Str = "1" Then
        BRD(3).Num = BRD(1).Num
        BRD(1).Num = BRD(1).Num * BRD(2).Num
        BRD(38).Num = BRD(3).Num * BRD(4).Num
      ElseIf BRD(25).Str = "2" Then
        BRD(3).Num = BRD(1).Num / BRD(2).Num
        BRD(38).Num = BRD(3).Num * BRD(4).Num
      Else
16178:
        If sTpSalESocial = "2" Then
          BRD(38).Num = oDll.CR_fFormataValor(VrSal.Value)
          BRD(3).Num = BRD(38).Num / BRD(4).Num
          BRD(15).Num = 0
          BRD(1).Num = 0
        Else
          M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") - Tipo de Salário desconhecido!")
          M_sWriteStatus("** Registradores salariais foram zerados!")
          BRD(15).Num = 0
          BRD(3).Num = 0
          BRD(38).Num = 0
          BRD(1).Num = 0
        End If
16179:
      End If
    Else
      ' Registers that are not normal use 220 monthly and 7.3333 daily hours, with no salary,
      ' sindicato or schedule.
      BRD(17).Str = ""
      BRD(19).Data = BRD(6).Data
      BRD(2).Num = 220
      BRD(4).Num = 7.3333

      BRD(74).Num = 0 & DiasVT.Value
      BRD(23).Str = ""
      BRD(89).Str = ""
      BRD(15).Num = 0
      BRD(3).Num = 0
      BRD(38).Num = 0
      BRD(1).Num = 0
      BRD(85).Num = 0

    End If

16180:
    BRD(86).Data = "" & PES.DtOpcao

16735:
    BRD(10).Str = "" & TpPessoa.Value
16740:
    BRD(8).Str = "" & CodLotacao.Value
16745:
    ' For CST0200 and person type "AU", a non-blank lotação from M_f77BuscaMovLotMO replaces the
    ' one from the row.
    If M_CSTGLB = "CST0200" And BRD(10).Str = "AU" Then
16750:
      sLotacaoMO = M_f77BuscaMovLotMO(sCodPessMO)
16755:
      If Trim(sLotacaoMO) <> "" Then
16760:
        BRD(8).Str = sLotacaoMO
16765:
      End If
16770:
    End If
16775:
    BRD(9).Num = 0 & CodFilCalc.Value
    If oFAD.CR_fGetUFFilial(FPG.CodEmpresa, BRD(9).Num, sFlt) Then
      BRD(88).Str = sFlt
    Else
      BRD(88).Str = ""
    End If
16805:
    BRD(11).Num = 0 & NroDepEstu.Value
    BRD(24).Str = CStr(RefMes13.Value)
    BRD(26).Str = "" & RefMesFer.Value
    BRD(27).Num = 0 & RefPPTo.Value
16806:
    BRD(71).Str = FPG.CodEmpresa
    ' Personal, contract, vacation and rescission registers are filled only when PES.iPesFisJur is
    ' 1. For any other value the Else block clears them.
    If PES.iPesFisJur = 1 Then

      ' A Sexo value read as 0 gives "F", and any other value gives "M".
      If IsDBNullToDouble(Sexo.Value) = 0 Then
        BRD(12).Str = "F"
      Else
        BRD(12).Str = "M"
      End If

16807:
      BRD(5).Str = "" & CodCargo.Value
      BRD(21).Num = 0 & NroGRFP.Value
      If IsDBNull(CEIrr.Value) Then
        BRD(22).Num = 0
      Else
        BRD(22).Num = CDbl(CEIrr.Value)
      End If
16808:
      BRD(13).Str = CStr(CepRais.Value)
      BRD(75).Data = CStr(DtNasc.Value)
      BRD(14).Str = CStr(CodClasse.Value)
      BRD(18).Data = PES.dtIniAqs
16809:
      ' The next acquisition end comes from M_fBuscaFimProxAqs. When that is blank, it is one year
      ' after PES.dtIniAqs less one day. BRD(161) is always the day after BRD(160).
      If IsDate(PES.dtIniAqs) Then
16810:
        sFimAqs = M_fBuscaFimProxAqs(PES.lCodPess, PES.dtIniAqs)

        If sFimAqs.Trim <> "" Then
          BRD(160).Data = sFimAqs
          BRD(161).Data = DateAdd("d", +1, BRD(160).Data)
        Else
          BRD(160).Data = DateAdd("d", -1, DateAdd("yyyy", +1, PES.dtIniAqs))
          BRD(161).Data = DateAdd("d", +1, BRD(160).Data)
        End If
      Else
        BRD(160).Data = ""
        BRD(161).Data = ""
      End If
16915:
      BRD(31).Num = CDbl(VB6Methods.Format6(RSC.AvFerProp, "#,##0.00", 0, 0))
16920:
      BRD(41).Num = CDbl(VB6Methods.Format6(RSC.AvFerVenc, "#,##0.00", 0, 0))
16925:
      BRD(72).Num = FER.Saldo
      BRD(73).Num = FER.Antecip
16926:
      BRD(78).Data = ""
      BRD(83).Num = 0
      BRD(84).Data = ""
      BRD(92).Str = "" & AcJud.Value
16927:
      BRD(93).Data = "" & DtTerminoContrato.Value
16928:
      ' A termination date earlier than the original period end is replaced by the prorogation end
      ' when one exists. With no termination date, the prorogation end is used on its own.
      If Not IsDBNull(DtTerminoContrato.Value) AndAlso Trim(DtTerminoContrato.Value) <> "" Then
        If CDate(DtTerminoContrato.Value).ToString("yyyy/MM/dd") < VB6Methods.Format6(FPG.DtFimVigOrig, "yyyy/mm/dd", 0, 0) Then
          If Not IsDBNull(DtTermProrrogContr.Value) AndAlso Trim(DtTermProrrogContr.Value) <> "" Then
            BRD(93).Data = "" & DtTermProrrogContr.Value
          End If
        End If
      ElseIf Not IsDBNull(DtTermProrrogContr.Value) AndAlso Trim(DtTermProrrogContr.Value) <> "" Then
        BRD(93).Data = "" & DtTermProrrogContr.Value
      Else
        BRD(93).Data = ""
      End If
16929:
      BRD(94).Str = "" & CodGRPSTermin.Value
      BRD(95).Str = "" & CodManad.Value
      BRD(129).Str = "" & ESCodCateg.Value
      BRD(20).Data = "" & DtRescisao.Value
16930:
      If iTrt = TPFLH_FER Then
        BRD(33).Num = FER.DirMax
        BRD(34).Num = FER.Abono
        BRD(35).Num = FER.DGozo
        BRD(36).Num = FER.FMes
        BRD(37).Num = FER.FMesS
        BRD(47).Num = FER.FMesSS
        BRD(70).Num = FER.Tem13
        BRD(72).Num = FER.Saldo
        BRD(73).Num = FER.Antecip
        BRD(78).Data = CStr(M_dDtIniVig)
        BRD(83).Num = FER.Periodo
        BRD(84).Data = CStr(FER.dtRet)
      End If
16931:
      ' For rescissions, the 13th-salary avos lose the absence avos, clamped at 0, and the change
      ' is written to the diary. Example: 8 avos with 3 absent give 5.
      If iTrt = TPFLH_RES Then
        BRD(20).Data = RSC.dtResc

        BRD(31).Num = RSC.AvFerProp

16932:
        If iNroAvos = 0 Then
          BRD(32).Num = RSC.Av13Sal
        Else
          BRD(32).Num = RSC.Av13Sal - iNroAvos
          If BRD(32).Num < 0 Then
            BRD(32).Num = 0
          End If
          M_sWriteStatus("** Matricula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") - Alterado avos de 13Salário!(" & BRD(32).Num & ")")
        End If
16933:
        nTSrv = 0
        BRD(91).Num = nTSrv
        ' BRD(91) takes the service time from oFAD.CR_fAvosAfastamento and stays 0 if that call
        ' fails. M_fAvosAfastamento then recomputes the prior-notice avos up to the rescission
        ' date into BRD(99).
        If oFAD.CR_fAvosAfastamento(PES.lCodPess, dRefer, RSC.dtResc, iAltCadastro, nTSrv) Then
          BRD(91).Num = nTSrv
        End If

        nAvPrv = 0
        BRD(99).Num = nAvPrv
        iRet = M_fAvosAfastamento(PES.lCodPess, dRefer, RSC.dtResc, nTSrv, nAvPrv, iNroAvos)
        If iRet < 0 Then
          BRD(99).Num = 0
        Else
          BRD(99).Num = nAvPrv
        End If
16934:
        BRD(33).Num = FER.DirMax
        BRD(41).Num = RSC.AvFerVenc
        BRD(42).Num = RSC.TServico
        BRD(43).Num = RSC.DiasAviso
        BRD(44).Num = RSC.AvInden
        BRD(45).Str = RSC.CausaRsc
        BRD(46).Num = RSC.DiasFimCtr
        BRD(72).Num = FER.Saldo
        BRD(73).Num = FER.Antecip
16935:
        ' Notice avos are counted only for indemnified notice (AvInden = 1). The count starts from
        ' the notice start when it is a date, and from the rescission date otherwise.
        If RSC.AvInden = 1 Then
          If Not IsDBNull(RSC.dtIniAvi) Then
            If IsDate(RSC.dtIniAvi) Then
              iCont = M_f77AvosAvPrevio(RSC.dtIniAvi, RSC.DiasAviso)
            Else
              iCont = M_f77AvosAvPrevio(RSC.dtResc, RSC.DiasAviso)
            End If
          Else
            iCont = M_f77AvosAvPrevio(RSC.dtResc, RSC.DiasAviso)
          End If
          BRD(107).Num = iCont
        Else
          BRD(107).Num = 0
17300:
        End If
17301:
        If Not IsDBNull(NotPrev.Value) Then
          BRD(110).Num = CDbl(NotPrev.Value)
        Else
          BRD(110).Num = 0
        End If
17302:
        If Not IsDBNull(RSC.dtIniAvi) Then
          If IsDate(RSC.dtIniAvi) Then
            BRD(111).Data = RSC.dtIniAvi
          Else
            BRD(111).Data = ""
          End If
        Else
          BRD(111).Data = ""
        End If
17303:
        If Not IsDBNull(RSC.dtFimAvi) Then
          If IsDate(RSC.dtFimAvi) Then
            BRD(112).Data = RSC.dtFimAvi
          Else
            BRD(112).Data = ""
          End If
        Else
          BRD(112).Data = ""
        End If

        If RSC.AvInden = 1 Then
          iCont = M_f77AvosAvPrevioFerias(RSC.dtResc, PES.dtIniAqs, RSC.DiasAviso)
          BRD(115).Num = iCont
        End If

      End If

      'FÉRIAS COLETIVAS OU INDENIZAÇÃO AGRUPADA
17445:
      ' Collective vacation, or normal vacation with F_ExclFeriadosFerNormal = 1, fills the
      ' lost-hour registers 152 and 153. Non-vacation folhas fill only 154. A normal vacation
      ' without that option leaves all three untouched.
      If BRD(50).Num = 1 Or (F_ExclFeriadosFerNormal = 1 And FPG.TipoFolha = TPFLH_FER) Then
17450:
        iRet = M_f77FeriadosDeduzidosFeriasColetivas(1, nHrsFerColetAbonoPerdHex, nHrsFerColetNAbonoPerdHex, nHrsFerColetAntecipNaoRec)
        BRD(152).Num = nHrsFerColetAbonoPerdHex
        BRD(153).Num = nHrsFerColetNAbonoPerdHex
        BRD(154).Num = 0
      ElseIf wTipoFolhaFer <> TPFLH_FER Then
        iRet = M_f77FeriadosDeduzidosFeriasColetivas(2, nHrsFerColetAbonoPerdHex, nHrsFerColetNAbonoPerdHex, nHrsFerColetAntecipNaoRec)
        BRD(152).Num = 0
        BRD(153).Num = 0
        BRD(154).Num = nHrsFerColetAntecipNaoRec
      End If
17451:
      If iTrt = TPFLH_FER And BRD(50).Num = 1 Then
        BRD(162).Num = FER.LRMes         'LRMes
        BRD(163).Num = FER.LRMesS        'LRMesS
        BRD(164).Num = FER.LRMesSS       'LRMesSS
      Else
        BRD(162).Num = 0
        BRD(163).Num = 0
        BRD(164).Num = 0
      End If
17500:
      ' Only CST0139 fills the recurrence registers; every other setting clears them.
      If M_CSTGLB = "CST0139" Then
        hErro = M_f77GetCidReincidente(iCidEftvReincidente, sDtOriCidReincidente)
        BRD(150).Num = iCidEftvReincidente
17515:
        BRD(151).Data = sDtOriCidReincidente
17520:
      Else
        BRD(150).Num = 0
        BRD(151).Data = ""

      End If
17540:
      BRD(155).Str = "" & CodPessClt.Value 'Código da pessoa no cliente, utilizado no FolhaCont - XLS
17545:
    Else
      BRD(5).Str = ""
      BRD(21).Num = 0
      BRD(22).Num = 0
      BRD(12).Str = ""
      BRD(13).Str = ""
      BRD(75).Data = ""
      BRD(14).Str = ""
      BRD(18).Data = ""
      BRD(160).Data = ""
      BRD(161).Data = ""
17590:
      BRD(33).Num = 0
      BRD(34).Num = 0
      BRD(35).Num = 0
      BRD(36).Num = 0
      BRD(37).Num = 0
      BRD(47).Num = 0
      BRD(70).Num = 0
      BRD(72).Num = 0
      BRD(73).Num = 0
      BRD(78).Data = ""
      BRD(20).Data = ""
      BRD(31).Num = 0
      BRD(32).Num = 0
      BRD(91).Num = 0

      BRD(41).Num = 0
      BRD(42).Num = 0
      BRD(43).Num = 0
      BRD(44).Num = 0
      BRD(45).Str = ""
      BRD(46).Num = 0
      BRD(72).Num = 0
      BRD(73).Num = 0
      BRD(92).Str = ""
      BRD(93).Data = ""
      BRD(94).Str = ""
      BRD(95).Str = ""
      BRD(129).Str = ""
      BRD(107).Num = 0
      BRD(110).Num = 0
      BRD(111).Data = ""
      BRD(112).Data = ""
      BRD(115).Num = 0
      BRD(150).Num = 0
      BRD(151).Data = ""
17760:
      BRD(155).Str = ""
17765:
    End If

    BRD(104).Str = "" & CodPessMO.Value
17775:
    ' The same CST0200 rule applies to BRD(104) when sCodPessMO is non-blank.
    If M_CSTGLB = "CST0200" And BRD(10).Str = "AU" Then
17780:
      If Trim(sCodPessMO) <> "" Then
17785:
        BRD(104).Str = sCodPessMO
17790:
      End If
17795:
    End If
17800:
    BRD(109).Num = M_f77NroDepEstudantes(PES.lCodPess)
    If F_TipoRateioProjeto = 1 Then
17805:
      BRD(159).Str = "" & CodTime.Value
    Else
      BRD(159).Str = ""
    End If
    sTrt = "Cálculo"
    GoTo RetornaPilha
    Resume
' Pops the return code, and code 1 sends control back to calc12.
RetornaPilha:
    If ArrPilha.Count = 0 Then
      Err.Raise(3)
    End If
    iRetPilha = ArrPilha.Pop()
    If iRetPilha = 1 Then
      GoTo calc12
    End If

  End Sub

End Class
