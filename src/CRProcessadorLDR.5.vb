Imports System.Data.OleDb
Imports System.Windows.Forms
Imports ZENLERIO.M_PdrLib
Imports CRLib80
Imports CRLibFAD80
Imports CRAudit80
Imports CRSql80
Imports VBLibrary.VB6FileMethods

Partial Public Class CRProcessadorLDR
    Implements IDisposable

#Region " Métodos "

    ''' <summary>
    ''' Runs a totality check for one company (individual mode) or for each company in a
    ''' semicolon-separated list (global mode). For every selected employee it checks whether a
    ''' financial record exists, and counts those with and without one. Results are written to the
    ''' status file and reported through the Progresso and Resposta events. Control moves between
    ''' the labelled blocks with GoTo: EscolheEmpr picks the company, ProxEmpresa and SaiErro loop
    ''' back in global mode, and SaiDaRotina is the single cleanup exit.
    ''' </summary>
    Public Sub CR_VerifTotalidade(pModo As crEnumModoCalculo)
        ' An unexpected runtime error jumps to TrataErro. That handler ends the whole run through
        ' SaiDaRotina, so remaining companies are not visited.
        On Error GoTo TrataErro
        Dim lCont As Short
        Dim tRS As ADODB.Recordset = Nothing
        Dim sCodEmpresa As String = ""
        Dim dIncr As Double
        Dim dIncrPessoa As Double
        Dim iProgresso As Short
        Dim iProgressoPessoa As Short
        Dim sMsg As String = ""
        Dim iFolhaSQL As Short
        Dim sEnvolvidos As String = ""
        Dim lPosicLinha As Short, lTotLinhas As Integer
        Dim s30 As String = "Inicialização"
        Dim sFiltroAdd As String = ""
        Dim lPos, lTotEmp As Short
        Dim bInicApenas As Boolean
        Dim iTemp As Short
        Dim sTemp As String = ""
        Dim sHorarioAux As String

        iTemp = m_fMsgErro(0)
        ' The component must have been initialized before this runs. Otherwise error -1019 is
        ' raised and control goes to SaiErro.
        If Not mInicializado Then
            iTemp = lCont = m_fMsgErro(-1019, "Componente não inicializado!", crEnumTipoErro.cr2ERRO, s30)
            GoTo SaiErro
        End If

        ' BRD and BRG are resized here and released to Nothing at SaiDaRotina, so each call starts
        ' with fresh arrays.
        ReDim BRD(170)
        ReDim BRG(17)

        sTemp = ""
        'Modo normal não verifica
        M_fModoExec = 0

        'Inicializa seleção
        With SEL
            ' Individual mode copies every selection filter from the member fields. Global mode
            ' keeps only the sheet type, collective-vacation flags and date interval, and blanks
            ' the registration, cargo, lotação, union and regional filters so that whole companies
            ' are selected. Abono and 13th-salary advance are taken only when FeriasCoeltivas is
            ' set.
            If pModo = crEnumModoCalculo.cr0ModoIndividual Then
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
                'Novos parâmetros a serem verificados
                .CodRegional = mCodRegional
                .IDRescColetiva = mIDRescColetiva
                .IDFeriasMassa = mIDRescColetiva
            Else
                .TipoCalculo = crEnumTipoCalculo.cr0TipoNormal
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
                .MatrInicial = 0
                .MatrFinal = 0
                .MatriculasEsp = ""
                .CodCargo = ""
                .CodLotacao = ""
                .CodLotacaoFinal = ""
                .CodSindicato = ""
                'Novos parâmetros a serem verificados
                .CodRegional = ""
                .IDRescColetiva = ""
                .IDFeriasMassa = ""
            End If
        End With


        ' The status file M_sArqPrc is opened for output on a free handle. It stays open for the
        ' whole run and is closed only at SaiDaRotina, so every exit path must pass through there.
        M_fStHdl = FreeFile6(0)
        FileOpen6(M_fStHdl, M_sArqPrc, OpenMode.Output)
        s30 = "Verificação de Totalidade"

        'Grava status referente à folha que se está processando
        M_sWriteStatus("** Folha...................: " & FPG.CodFolha)
        M_sWriteStatus("** Competência.............: " & FPG.Competencia)

        bInicApenas = False
        lPos = 1
        lPosicLinha = 0

        ' Counts the semicolons in mCodEmpresa to size the per-company progress step. For example,
        ' "01;02;" gives 2 separators, so dIncr = 50 and overall progress goes 50 then 100. With
        ' no separator, dIncr stays 0.
        lTotEmp = Len(mCodEmpresa)
        For lCont = 1 To lTotEmp
            If Mid$(mCodEmpresa, lCont, 1) = ";" Then
                lPosicLinha = lPosicLinha + 1
            End If
        Next
        If lPosicLinha > 0 Then
            dIncr = 100 / (lPosicLinha)
        Else
            dIncr = 0
        End If
        lPosicLinha = 0
EscolheEmpr:
        ' In global mode each pass takes the text between lPos and the next ";" as the company
        ' code. Only codes followed by a semicolon are taken: with "01;02" only "01" is processed.
        ' When no separator or only an empty code remains, the run ends at SaiDaRotina.
        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
            lCont = InStr(lPos, mCodEmpresa, ";")
            If lCont = 0 Then GoTo SaiDaRotina
            sCodEmpresa = Mid$(mCodEmpresa, lPos, lCont - lPos)
            If sCodEmpresa = "" Then GoTo SaiDaRotina
            FPG.CodEmpresa = sCodEmpresa
            lPos = lCont + 1
            lPosicLinha = lPosicLinha + 1
            ' Progress is capped at 100 in case the rounding of lPosicLinha * dIncr overshoots.
            iProgresso = If(lPosicLinha * dIncr > 100, 100, lPosicLinha * dIncr)
            sEnvolvidos = "Empresa: " & FPG.CodEmpresa & "  "
        Else
            ' Individual mode needs a company code. Without one, error -1020 ends the run.
            If mCodEmpresa = "" Then
                iTemp = lCont = m_fMsgErro(-1020, "Falta código da Empresa!", crEnumTipoErro.cr2ERRO, s30)
                GoTo SaiErro
            End If
            FPG.CodEmpresa = mCodEmpresa
            sEnvolvidos = ""
        End If
        'Inicializa contador do tempo do processo
        REGTIME.tIni = DateAndTime.Timer
        REGTIME.dtInicalc = Today.ToString("dd/MM/yyyy")

        M_sWriteStatus("------------------------------------------------")
        M_sWriteStatus("** Empresa.................: " & FPG.CodEmpresa & "-" & M_f77BuscaEmpNome(FPG.CodEmpresa))

        RaiseEvent Progresso(sEnvolvidos & "Inicializando...", "Verificando datas...", 0, 0)
        sMsg = ""

        'inicializa as tabelas : f_ColetivasEmpresa, ficha financeira, RescSemiColetivas
        PES.lNroMatr = 0 'limpa matricula
        ' oFAD is pointed at the current company before the per-employee CR_fGetAgrupMatricula
        ' lookups.
        oFAD.CR_CodEmpresa = FPG.CodEmpresa

        ' M_fBuscaParamCalculo fills FPG with the sheet parameters for this company. If it fails,
        ' the company is abandoned through SaiErro, which moves on to the next company in global
        ' mode.
        If Not M_fBuscaParamCalculo() Then
            M_sWriteStatus("** Erro na busca dos parâmetros da folha: Empresa " + FPG.CodEmpresa)
            GoTo SaiErro
        End If
        ' For a sheet whose FolhaComplem is not 1, the original competence and validity dates are
        ' copied from the current ones. Otherwise the originals loaded with the parameters are
        ' kept.
        If FPG.FolhaComplem <> 1 Then
            'Posiciona com os valores originais
            FPG.CompetOriginal = FPG.Competencia
            FPG.DtIniVigOrig = FPG.DtIniVig
            FPG.DtFimVigOrig = FPG.DtFimVig
        End If
        M_dDtIniVig = FPG.DtIniVig
        M_dDtFimVig = FPG.DtFimVig
        M_dDtPagto = FPG.DtPagto
        M_dDtIniVigOrig = FPG.DtIniVigOrig
        M_dDtFimVigOrig = FPG.DtFimVigOrig

        iTemp = FPG.TipoFolha

        'Abre as tabelas com as situações: cpIndsRes
        If pModo = crEnumModoCalculo.cr1ModoGlobal And bInicApenas = True Then
        Else
            ' The situation table is built for every company in individual mode. In global mode it
            ' is built only until bInicApenas is set at ProxEmpresa. A company that ends through
            ' SaiErro does not set that flag, so the next company rebuilds the table.
            s30 = "Monta Tabela de Situação"
            If Not M_fCarregaSitFolha() Then
                M_sWriteStatus("** Erro na montagem das situações da folha")
                GoTo SaiErro
            End If
        End If

        If M_iCancelado Then
            GoTo ErroCancel
        End If
        RaiseEvent Progresso(sEnvolvidos & "Inicialização", "Seleção das pessoas...", 67, iProgresso)
        'Monta strings para seleção
        'Tabelas temporárias são criadas em função da tabela Folha de Pagamento
        If iTemp = 2 And FPG.FolhaComplem = 4 Then
            iFolhaSQL = 1
        Else
            iFolhaSQL = iTemp
        End If

        M_s76MontaSQLCalc(iFolhaSQL)

        'Common selects
        If pModo = crEnumModoCalculo.cr0ModoIndividual Then
            ' Extra WHERE conditions are appended to sFiltroAdd only in individual mode. A
            ' registration range takes priority over an explicit registration list, which takes
            ' priority over the cargo, union, lotação, GPS and regional filters. The marked values
            ' are left for oSql.CR_Traduz to turn into the executed SQL.
            If mMatrInicial <> 0 Then
                'SELECIONA PESSOA POR MATRÍCULA
                'Atualizando dados comuns a todos os selects
                'FiltroAdd : usado para preencher a clausula where de todos os selects
                sFiltroAdd = sFiltroAdd & " AND mteCodAgrupMatr = $[" & mCodAgrupMatr & "]"
                sFiltroAdd = sFiltroAdd & " AND mteNroFilial = %" & mNroFilial
                sFiltroAdd = sFiltroAdd & " AND mteNroMatrExterno >= %" & mMatrInicial
                sFiltroAdd = sFiltroAdd & " AND mteNroMatrExterno <= %" & mMatrFinal
                'fim SELECIONA PESSOA POR MATRÍCULA
            ElseIf mMatriculas.Trim <> "" Then
                'SELECIONA PESSOA COM MATRÍCULAS ESPECÍFICAS
                sFiltroAdd = sFiltroAdd & " AND MTE.mteCodAgrupMatr=$[" & mCodAgrupMatr & "]"
                sFiltroAdd = sFiltroAdd & " AND MTE.mteNroFilial=%" & mNroFilial
                ' The semicolon list is turned into an IN list. For example, "10;20" becomes "%10,
                ' %20" inside the parentheses.
                sFiltroAdd = sFiltroAdd & " AND MTE.mteNroMatrExterno in list (%" & mMatriculas.Replace(";", ", %") & ") "
                'fim SELECIONA PESSOA COM MATRÍCULAS ESPECÍFICAS
            Else
                If mNroFilial <> 0 Then
                    sFiltroAdd = sFiltroAdd & " AND mteNroFilial = %" & mNroFilial
                End If

                If mCodCargo <> "" Then
                    sFiltroAdd = sFiltroAdd & " AND pffCodCargo = $[" & mCodCargo & "]"
                End If

                If mCodSindicato <> "" Then
                    sFiltroAdd = sFiltroAdd & " AND pffCodSindicato=$[" & mCodSindicato & "]"
                End If

                If mCodLotacao <> "" Then
                    ' Equal initial and final lotação codes give an exact match. Otherwise an
                    ' inclusive range is used.
                    If mCodLotacao = mCodLotacaoFinal Then
                        sFiltroAdd = sFiltroAdd & " AND PFU.pfuCodLotacao=$[" & mCodLotacao & "]"
                    Else
                        sFiltroAdd = sFiltroAdd & " AND PFU.pfuCodLotacao>=$[" & mCodLotacao & "]"
                        sFiltroAdd = sFiltroAdd & " AND PFU.pfuCodLotacao<=$[" & mCodLotacaoFinal & "]"
                    End If
                End If

                If mCodGPS <> 0 Then
                    sFiltroAdd = sFiltroAdd & " AND pfuCodGRPS = %" & mCodGPS
                End If

                If mCodRegional <> "" Then
                    sFiltroAdd = sFiltroAdd & " AND FIL.filRegional=$[" & mCodRegional & "]"
                End If

            End If
        End If

        If M_iCancelado Then GoTo ErroCancel
        ' The total row count drives the per-person progress step. A single registration gives 1,
        ' and an explicit list gives its number of entries: "10;20;30" gives 3. Otherwise a count
        ' query is run.
        If mMatrInicial > 0 And (mMatrInicial = mMatrFinal) Then
            'Não precisa calcular o número total de funcionários selecionados
            'Pois apenas um está na seleção（mMatrInicial）
            lTotLinhas = 1
        ElseIf mMatriculas.Trim <> "" Then
            'Não precisa calcular o número total de funcionários selecionados
            'Pois o total de funcionários escolhidos é a quantidade de matriculas digitadas
            lTotLinhas = mMatriculas.Split(New Char() {";"c}).Count()
        Else
            'Abre tabela temporária de cadastro (cadastros não restritivos)
            lTotLinhas = 0
            ' The count query reads the NRec column.
            M_s76MontaSQLNR(iFolhaSQL)
            'Esse memo select é para contar o nro. de reg a serem processados (Param FileLines)
            With oSql
                If .CR_Traduz(M_SqlNR & sFiltroAdd, False) Then
                    If tRS IsNot Nothing AndAlso tRS.State <> ADODB.ObjectStateEnum.adStateClosed Then tRS.Close()
                    tRS = goCnxP.Execute(.CR_SQLGerado)
                    If Not tRS.EOF Then
                        ' Prefixing "0" turns a DBNull count into "0" before conversion. A value
                        ' of 25 becomes "025", which is still 25.
                        lTotLinhas = 0 & tRS.Fields("NRec").Value
                    End If
                    ' No employee in global mode skips to the next company. In individual mode it
                    ' raises notice 141 and stops.
                    If lTotLinhas = 0 Then
                        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
                            M_sWriteStatus("** Nenhum Colaborador selecionado!")
                            GoTo ProxEmpresa
                        Else
                            lCont = m_fMsgErro(141, "", crEnumTipoErro.cr1AVISO, "Cancelamento Cálculo")
                            M_sWriteStatus("** Nenhum Colaborador selecionado!")
                            GoTo SaiErro
                        End If
                    End If
                Else
                    ' A translation failure reports code 1019 with the translator's message and
                    ' the generated SQL.
                    lCont = m_fMsgErro(1019, .CR_MsgErro & vbCrLf &
                                             .CR_SQLGerado, crEnumTipoErro.cr1AVISO, s30)
                    GoTo SaiErro
                End If
            End With
        End If

        'Total de registros para o select oficial
        '(i.e. tabelas não-temporárias)
        'Update() method makes WIN_APP to update screen
        'Fixes the bug: On huge databases application does not update
        Application.DoEvents()

        'Cria select
        M_SqlG = M_SqlG & sFiltroAdd & " ORDER BY mteNroMatrExterno"
        With oSql
            If .CR_Traduz(M_SqlG) Then
                If tRS IsNot Nothing AndAlso tRS.State <> ADODB.ObjectStateEnum.adStateClosed Then tRS.Close()
                tRS = goCnxP.Execute(.CR_SQLGerado)
                ' An empty result is handled like a zero count: skip the company in global mode,
                ' stop with notice 141 in individual mode.
                If tRS.EOF Then
                    If pModo = crEnumModoCalculo.cr1ModoGlobal Then
                        M_sWriteStatus("** Nenhum Colaborador selecionado!")
                        GoTo ProxEmpresa
                    Else
                        lCont = m_fMsgErro(141, "", crEnumTipoErro.cr1AVISO, "Cancelamento Cálculo")
                        M_sWriteStatus("** Nenhum Colaborador selecionado!")
                        GoTo SaiErro
                    End If
                End If
            Else
                lCont = m_fMsgErro(1019, .CR_MsgErro & vbCrLf &
                                         .CR_SQLGerado, crEnumTipoErro.cr1AVISO, s30)
                GoTo SaiErro
            End If
        End With

        ' In Progresso, the third argument is the percentage of the current step and the fourth is
        ' the overall per-company progress.
        RaiseEvent Progresso(sEnvolvidos & "Inicialização", "Seleção...", 100, iProgresso)

        RaiseEvent Progresso(sEnvolvidos & "Verificando Totalidade...", "Dados...", 0, iProgresso)

        ''''''''''''''''''''''   CHAMADA DO CALCULO   '''''''''''''''''''''''''
        dIncrPessoa = 100 / lTotLinhas
        ' CNT counts employees that pass all checks. ClCFF counts those with a financial record,
        ' and ClSFF those without.
        REGTIME.CNT = 0
        REGTIME.ClCFF = 0
        REGTIME.ClSFF = 0
        With REGTIME
            .tFim = DateAndTime.Timer
            ' Timer counts seconds since midnight. If the date changed since the start, elapsed
            ' time is 86400 - tIni + tFim. For example, tIni = 86000 and tFim = 100 give 400 + 100
            ' = 500 seconds.
            If .dtInicalc <> Today.ToString("dd/MM/yyyy") Then
                .tIniC = 86400 - .tIni
                .tIniC += .tFim
            Else
                .tIniC = .tFim - .tIni
            End If
            .dtInicalc = Today.ToString("dd/MM/yyyy")
            .horai = TimeOfDay.ToString("HH:mm:ss")
        End With

        'FILHA
        While Not tRS.EOF

            ' DoEvents on each row keeps the interface responsive and lets cancellation be
            ' detected on the next line.
            Application.DoEvents()
            If M_iCancelado Then GoTo ErroCancel

            '------ Matricula das filhas----------------------------------------
            PES.lNroMatr = tRS.Fields("mteNroMatrExterno").Value
            PES.lCodPess = tRS.Fields("pfuCodPessoa").Value
            PES.lNroReg = 0 & tRS.Fields("pffNroRegistro").Value
            PES.dtIniAqs = "" & tRS.Fields("pffPerAquisitivo").Value
            PES.dtAdmissao = tRS.Fields("pfuDtInicioContrato").Value
            PES.iNroFilial = tRS.Fields("mteNroFilial").Value
            PES.sCodCargo = "" & tRS.Fields("pffCodCargo").Value
            PES.sCodSindicato = "" & tRS.Fields("pffCodSindicato").Value
            PES.sCodLotacao = tRS.Fields("pfuCodLotacao").Value

            'Desligados não deve calcular caso não tenha marcado o CHK na tela.
            If IsDBNull(tRS.Fields("pfuIdRecMesAtu").Value) Then
                PES.CalculoDesligado = 0
            Else
                PES.CalculoDesligado = tRS.Fields("pfuIdRecMesAtu").Value
            End If

            ' The team code is read only when F_TipoRateioProjeto is 1.
            If F_TipoRateioProjeto = 1 Then
                PES.CodigoTime = "" & tRS.Fields("pfuCodTime").Value
            End If
            '''''''''''''''TIPO DE PESSOA''''''''''''pesTipoPessoa
            PES.sTpPessoa = tRS.Fields("pesTipoPessoa").Value
            With oFAD
                ' The registration grouping depends on the person type. If it cannot be found, the
                ' error from oFAD is reported and the company is abandoned.
                If Not .CR_fGetAgrupMatricula(PES.sTpPessoa, PES.CdAgrupMatr) Then
                    iTemp = m_fMsgErro(.CR_CodErro, .CR_MsgErro, .CR_TipoErro, .CR_OndeOcorreu)
                    M_sWriteStatus("** Erro na busca do agrupam. de matrícula!")
                    GoTo SaiErro
                End If
            End With
            PES.iNroFilial = tRS.Fields("mteNroFilial").Value

            PES.iCadNorRed = tRS.Fields("tppPesFisCadastro").Value
            'Inicializar com o período do cálculo
            F_dIniPesq = M_dDtIniVig
            F_dFimPesq = M_dDtFimVig

            Select Case Val(iFolhaSQL)
                Case crEnumTipoFolha.cr1TipFolhaGeral
                    ' Under the general-sheet case with FolhaComplem 4, the vacation data comes
                    ' from the competence period, not from a vacation record.
                    If FPG.FolhaComplem = 4 Then
                        'usa o período de competência
                        FER.dtIniUsu = M_dDtIniVig
                        FER.dtFimUsu = M_dDtFimVig
                        FER.dtIniAqs = PES.dtIniAqs
                        FER.dtPag = M_dDtPagto
                    End If
                Case crEnumTipoFolha.cr2TipFeria
                    ' Vacation sheets take enjoyment and payment dates from each row. These
                    ' overwrite M_dDtIniVig, M_dDtFimVig and M_dDtPagto, which are otherwise set
                    ' once per company.
                    M_dDtIniVig = tRS.Fields("prfInicUsofruicao").Value
                    M_dDtFimVig = tRS.Fields("prfFimUsofruicao").Value
                    FER.dtIniUsu = M_dDtIniVig
                    FER.dtFimUsu = M_dDtFimVig
                    M_dDtPagto = tRS.Fields("prfDataPagamento").Value
                    F_dIniPesq = M_dDtIniVig
                    F_dFimPesq = M_dDtFimVig

                    FER.dtIniAqs = tRS.Fields("prfInicPerAquisitivo").Value
                    FER.Periodo = tRS.Fields("prfNroPeriodoGozo").Value
                    'Passar para as rotinas os dados originais do período aquisitivo de férias
                    If (FER.Periodo = 1 And
                        M_fExisteSegPerFerias(2, FER.dtIniAqs)) _
                             Or (FER.Periodo = 2 And
                             M_fExisteSegPerFerias(3, FER.dtIniAqs)) Then

                        '''GRAVACAO_ARQUIVO
                        M_sWriteStatus("** Cancele primeiro o calculo do 2o. período!")
                        ' A first period is skipped when a second period exists for the same
                        ' acquisition start. A second period is skipped when a third exists. The
                        ' employee goes to SaiDoWhile without being counted.
                        M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
                        GoTo SaiDoWhile
                    End If
                Case crEnumTipoFolha.cr3TipRescisao
                    ' For rescission sheets the search period ends at the rescission date, and the
                    ' notice-period dates are kept in RSC.
                    M_dDtPagto = tRS.Fields("rscDataPagamento").Value
                    F_dFimPesq = tRS.Fields("rscDataRescisao").Value
                    FER.dtIniAqs = tRS.Fields("rscDtInicPerAquisitivo").Value
                    'Datas do Aviso prévio
                    'Considerar as datas da regra "Afastamento"
                    'para a aplicação da verba "Provisão de Rescisão Férias"
                    RSC.dtIniAvi = tRS.Fields("rscInicAvisoPrevio").Value
                    RSC.dtFimAvi = tRS.Fields("rscFimAvisoPrevio").Value

                    RSC.DtPagto = M_dDtPagto
                    RSC.dtResc = tRS.Fields("rscDataRescisao").Value

            End Select

            ' Only active records get their situation from M_f76GetSitPessoa, using their schedule
            ' code. A result of -1 is an error and abandons the company. Any other record status
            ' is given situation 1.
            If PES.iCadNorRed = crEnumCadPessoalStatus.cr1Ativo Then
                sHorarioAux = tRS.Fields("pffCodHorario").Value
                PES.iSituacao = M_f76GetSitPessoa(PES.lCodPess, sHorarioAux)

                If PES.iSituacao = -1 Then
                    M_sWriteStatus("** Erro na avaliação da situação!")
                    M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
                    GoTo SaiErro
                End If

            Else
                'Avaliar a situação do cadastro a ser excluído:
                'Desligado(2) ou Afastado(3)
                PES.iSituacao = 1
            End If
700:
            'Avaliar aqui se entra ou nao - se a situação do cadastro pode ser
            'processada para o cálculo em questão.
            If Not M_vSituacao(PES.iSituacao) Then
                ' A situation that is not linked to the sheet is skipped. The one exception is
                ' when CalculaDesligados is set and the situation is Afastado, in which case the
                ' employee continues. Any other situation is skipped even with the flag set.
                If FPG.CalculaDesligados = False Or PES.iSituacao <> crEnumSitRelacTrabalho.cr3Afastado Then

                    M_sWriteStatus("** Situação não vinculada à folha!")
                    M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ") (Sit:" & PES.iSituacao & ")")
                    GoTo SaiDoWhile
                End If
            End If
710:
            If M_iCancelado Then GoTo ErroCancel

            ''''''''''''''''''''''''''Gravar Colaborador Filho''''''''''''''''''''''''''''
            If M_fGetFichaFinanc(PES.lCodPess) = 0 Then
                REGTIME.ClSFF += 1
                M_sWriteStatus("** Pessoa sem cálculo -->Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
            ElseIf M_fGetFichaFinanc(PES.lCodPess) = 1 Then
                REGTIME.ClCFF += 1
            ElseIf M_fGetFichaFinanc(PES.lCodPess) = -1 Then
                M_sWriteStatus("** Erro: Existência da Ficha Financeira")
                M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
                GoTo SaiErro
            End If
            REGTIME.CNT += 1

            ' Progress for this person is dIncrPessoa times the number counted so far.
            iProgressoPessoa = dIncrPessoa * REGTIME.CNT
            RaiseEvent Progresso(sEnvolvidos & "Verificando Totalidade...", "Matricula: " & PES.lNroMatr, iProgressoPessoa, iProgresso)
SaiDoWhile:
            ' SaiDoWhile is the target for skipped employees, so they still advance the recordset
            ' without being counted.
            tRS.MoveNext()
        End While

        ' Every row may have been skipped, so CNT can be zero even when the select returned rows.
        If REGTIME.CNT = 0 Then
            M_sWriteStatus("** Nenhuma pessoa Selecionada para verificar totalidade!")
        End If

        sEncerra(2)

ProxEmpresa:
        ' Global mode sets bInicApenas and returns to EscolheEmpr for the next company. Individual
        ' mode falls through to cleanup.
        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
            RaiseEvent Progresso(sEnvolvidos & "Verificando Totalidade...", "", 0, iProgresso)
            bInicApenas = True
            GoTo EscolheEmpr
        End If

SaiDaRotina:
        'Destruição de Objetos
        If tRS IsNot Nothing AndAlso tRS.State <> ADODB.ObjectStateEnum.adStateClosed Then tRS.Close()
        tRS = Nothing
        BRD = Nothing
        BRG = Nothing
        OrdCalc = Nothing
        vRFix = Nothing
        FileClose6(M_fStHdl)
        'Trecho que retorna para o VB
        mCodRegra = ""
        mNroLinha = 0
        ' The Erro fields filled through m_fMsgErro are copied into the result members before
        ' Resposta is raised with Erro.Status.
        mCodErro = Erro.Codigo
        mMsgErro = Erro.Descricao
        mTipoErro = Erro.Tipo
        mOndeOcorreu = Erro.OndeOcorreu
        RaiseEvent Resposta(Erro.Status)

        'Libera o processamento
        M_iCalculando = 0
        Exit Sub

TrataErro:
        Select Case Err.Number
            ' Error 5 is reported as message 223.
            Case 5
                lCont = m_fMsgErro(223, "", crEnumTipoErro.cr1AVISO, s30)
            Case 91
                ' Error 91 is ignored, and execution resumes at the statement after the one that
                ' failed.
                Resume Next
            Case Else
                lCont = m_fMsgErro(Err.Number, Err.Description, CType(0, crEnumTipoErro), s30)
        End Select
        M_sWriteStatus("** Erro:(" & Err.Number & ")-" & Err.Description)
        ' When an employee was being processed, its registration is stored in mNroMatricula and
        ' written to the status file.
        If PES.lCodPess > 0 Then
            mNroMatricula = PES.lNroMatr
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
        End If
        ' Resume clears the error state before cleanup.
        Resume SaiDaRotina

ErroCancel:
        ' Cancellation reports message 140, resets mNroMatricula to 0 and goes straight to
        ' cleanup, even in global mode.
        lCont = m_fMsgErro(140, "", crEnumTipoErro.cr1AVISO, "Verificação de Totalidade")
        M_sWriteStatus("** Processo cancelado pelo usuário!")
        mNroMatricula = 0
        GoTo SaiDaRotina

SaiErro:
        If PES.lCodPess > 0 Then
            mNroMatricula = PES.lNroMatr
            M_sWriteStatus("** Matrícula: " & PES.lNroMatr & " (Filial: " & PES.iNroFilial & ")")
        End If
        ' In global mode an error abandons only the current company. lPos was already advanced, so
        ' EscolheEmpr continues with the next code.
        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
            RaiseEvent Progresso(sEnvolvidos & "Verificando Totalidade...", "", 0, iProgresso)
            GoTo EscolheEmpr
        End If
        GoTo SaiDaRotina
    End Sub

#End Region

End Class
