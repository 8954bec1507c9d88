Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Windows.Forms
Imports ZENLERIO.M_PdrLib
Imports CRSql80.CRSql
Imports CRLibFAD80.CRFncAccessoDados

Partial Public Class CRProcessadorLDR
    Implements IDisposable

    ''' <summary>
    ''' Undoes the stored calculation for each selected person of the current payroll. In global
    ''' mode it repeats over every company code in mCodEmpresa, and otherwise it works on
    ''' mCodEmpresa as one code. For each selected row it loads the person's data into M_PdrLib.PES,
    ''' checks the situation, reloads the fixed rubrics and calls the M_fLimpa cleanup routines. All
    ''' exits pass through FimLoopMultiEmpresa, which closes the status file and raises Resposta.
    ''' </summary>
    Public Sub CR_CancelaCalculo(pModo As crEnumModoCalculo)
        Dim rs As Recordset = Nothing
        Dim Msg As Short
        Dim sEmp As String
        Dim cPontOk As Double
        Dim nReg As Short
        Dim iPassou As Short
        Dim iPosic As Short
        Dim iPontOk As Short
        Dim iIni As Short
        Dim nFim As Short
        Dim nTot As Integer
        Dim nInc As Double
        Dim sRubrica As String = ""
        Dim sOnde As String = "Inicialização"
        Dim sSel As String = ""
        Dim bPrime As Boolean
        Dim sDtIniVigAnt As String = ""
        Dim sEmpTexto As String = ""
        Dim iTipo As Short
        Dim iTipoTemp As Short

        ' Any runtime error jumps to TrataErro. From there the run ends at FimLoopMultiEmpresa,
        ' even in global mode where the remaining companies are then not processed.
        On Error GoTo TrataErro

        Msg = M_fMsgErro(0)
        sEmp = ""
        ' Checked before the status file is opened or the arrays are sized.
        If Not mInicializado Then Msg = M_fMsgErro(-1019, "Componente não inicializado!", crErro, sOnde) : GoTo SaiProc

        ' The working arrays are resized on every call and erased again at FimLoopMultiEmpresa, so
        ' no rubric data carries over from an earlier call.
        ReDim M_PdrLib.BRD(170)
        ReDim M_PdrLib.BRG(32)
        ReDim M_PdrLib.vRFix(0)

        sRubrica = ""
        M_fModoExec = 0

        ' Mode 0 copies the caller's filters into SEL. Any nonzero mode takes the Else branch,
        ' which forces the normal type and clears every filter so whole companies are covered.
        With M_PdrLib.SEL
            If pModo = 0 Then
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
                .CodRegional = ""
                .IDRescColetiva = ""
                .IDFeriasMassa = ""
            End If
        End With

        ' The handle is kept in M_fStHdl and closed only at FimLoopMultiEmpresa. Output mode
        ' starts the file empty on each call.
        M_fStHdl = VBLibrary.VB6FileMethods.FreeFile6(0)
        VBLibrary.VB6FileMethods.FileOpen6(M_fStHdl, M_sArqPrc, OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)
        sOnde = "Cancelamento do Cálculo"

        M_sWriteStatus("** Folha...................: " & M_PdrLib.FPG.CodFolha)
        M_sWriteStatus("** Competência.............: " & M_PdrLib.FPG.Competencia)

        bPrime = False
        iIni = 1
        iPassou = 0
        For iPosic = 1 To Len(mCodEmpresa)
            If Mid(mCodEmpresa, iPosic, 1) = ";" Then
                iPassou = iPassou + 1
            End If
        Next

        If iPassou > 0 Then
            cPontOk = 100 / iPassou
        Else
            cPontOk = 0
        End If

        iPassou = 0

LoopMultiEmp:
        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
            iPosic = InStr(iIni, mCodEmpresa, ";")
            If iPosic = 0 Then GoTo FimLoopMultiEmpresa
            sEmp = Mid(mCodEmpresa, iIni, iPosic - iIni)
            If sEmp = "" Then GoTo FimLoopMultiEmpresa
            M_PdrLib.FPG.CodEmpresa = sEmp
            iIni = iPosic + 1
            iPassou = iPassou + 1
            ' Overall progress after each company, capped at 100 and stored as a Short. With three
            ' companies cPontOk is 33.33, so the first company gives 33 and the third gives 100.
            iPontOk = If(iPassou * cPontOk > 100, 100, iPassou * cPontOk)
            sEmpTexto = "Empresa: " & M_PdrLib.FPG.CodEmpresa & "  "

        Else
            ' In single mode the whole property value is used as one company code, with no
            ' splitting on ';'.
            If mCodEmpresa = "" Then
                Msg = iPosic = M_fMsgErro(-1020, "Falta código da Empresa!", crErro, sOnde)
                GoTo SaiProc
            Else
                M_PdrLib.FPG.CodEmpresa = mCodEmpresa
            End If
            sEmpTexto = ""
        End If

        M_PdrLib.REGTIME.tIni = DateAndTime.Timer
        M_PdrLib.REGTIME.dtInicalc = Today.ToString("dd/MM/yyyy")

        M_sWriteStatus("------------------------------------------------")
        M_sWriteStatus("** Empresa.................: " & M_PdrLib.FPG.CodEmpresa & "-" & M_PdrLib.M_f77BuscaEmpNome(M_PdrLib.FPG.CodEmpresa))

        RaiseEvent Progresso(sEmpTexto & "Inicializando...", "Verificando datas...", 0, 0)

        sRubrica = ""

        M_PdrLib.PES.lNroMatr = 0
        M_PdrLib.oFAD.CR_CodEmpresa = M_PdrLib.FPG.CodEmpresa

        ' A failure goes to SaiProc, which in global mode moves on to the next company instead of
        ' ending the run.
        If Not M_PdrLib.M_fBuscaParamCalculo() Then
            M_sWriteStatus("** Erro na busca dos parâmetros da folha: Empresa " & M_PdrLib.FPG.CodEmpresa)
            GoTo SaiProc
        End If

        ' For complement 1 the Orig fields keep what M_fBuscaParamCalculo loaded. In every other
        ' case they mirror the current period.
        If M_PdrLib.FPG.FolhaComplem <> 1 Then
            M_PdrLib.FPG.CompetOriginal = M_PdrLib.FPG.Competencia
            M_PdrLib.FPG.DtIniVigOrig = M_PdrLib.FPG.DtIniVig
            M_PdrLib.FPG.DtFimVigOrig = M_PdrLib.FPG.DtFimVig
        End If

        M_PdrLib.M_dDtIniVig = M_PdrLib.FPG.DtIniVig
        M_PdrLib.M_dDtFimVig = M_PdrLib.FPG.DtFimVig
        M_PdrLib.M_dDtPagto = M_PdrLib.FPG.DtPagto

        M_PdrLib.M_dDtIniVigOrig = M_PdrLib.FPG.DtIniVigOrig
        M_PdrLib.M_dDtFimVigOrig = M_PdrLib.FPG.DtFimVigOrig
        iTipo = M_PdrLib.FPG.TipoFolha

        ' bPrime becomes True only at ProximaEmpresa. The situation table and rubrics are
        ' therefore loaded once for the first company that completes. A company that left through
        ' SaiProc leaves bPrime False, so the next company loads them again.
        If pModo = crEnumModoCalculo.cr1ModoGlobal And bPrime Then GoTo SelecaoPessoas

Carregar:
        sOnde = "Monta Tabela de Situação"
        If Not M_fCarregaSitFolha Then
            M_sWriteStatus("** Erro na montagem das situações da folha")
            GoTo SaiProc
        End If

        sOnde = "Busca Rubricas da Folha"
        ' A return of 2 is treated as a payroll with no enabled rubrics, which stops this company.
        iPosic = M_fCarregaRubFolha(1)
        If iPosic = 2 Then
            iPosic = M_fMsgErro(142, , crAviso, "Cancelamento Cálculo")
            M_sWriteStatus("** Folha sem Rubricas habilitadas")
            GoTo SaiProc
        End If

SelecaoPessoas:

        If M_iCancelado Then GoTo UsuarioCancelou
        RaiseEvent Progresso(sEmpTexto & "Inicialização", "Seleção das pessoas...", 67, iPontOk)

        ' A vacation payroll with complement 4 builds its selection and runs the Select Case below
        ' as type 1. iTipo is still used for M_fBuscaLogCalculo and M_fLimpaDados.
        If iTipo = TPFLH_FER And M_PdrLib.FPG.FolhaComplem = 4 Then
            iTipoTemp = 1
        Else
            iTipoTemp = iTipo
        End If

        sOnde = "Cancelamento: Seleção"
        M_s76MontaSQLCalc(iTipoTemp)

        ' Filters are applied only in mode 0, so sSel stays empty in global mode. A matricula
        ' range takes precedence over a matricula list, and both take precedence over the other
        ' criteria. The $[ ] and % markers are left in the text for CR_Traduz to process.
        If pModo = 0 Then
            If mMatrInicial <> 0 Then
                sSel = sSel & " AND mteCodAgrupMatr = $[" & mCodAgrupMatr & "]"
                sSel = sSel & " AND mteNroFilial = %" & mNroFilial
                sSel = sSel & " AND mteNroMatrExterno >= %" & mMatrInicial
                sSel = sSel & " AND mteNroMatrExterno <= %" & mMatrFinal
            ElseIf mMatriculas.Trim <> "" Then
                sSel = sSel & " AND MTE.mteCodAgrupMatr=$[" & mCodAgrupMatr & "]"
                sSel = sSel & " AND MTE.mteNroFilial=%" & mNroFilial
                sSel = sSel & " AND MTE.mteNroMatrExterno in list (" & fListaMatriculas(mMatriculas) & ") "
            Else
                If mNroFilial <> 0 Then
                    sSel = sSel & " AND mteNroFilial = %" & mNroFilial
                End If
                If mCodCargo <> "" Then
                    sSel = sSel & " AND pffCodCargo = $[" & mCodCargo & "]"
                End If
                If mCodSindicato <> "" Then
                    sSel = sSel & " AND pffCodSindicato=$[" & mCodSindicato & "]"
                End If
                If mCodLotacao <> "" Then
                    ' Equal start and end codes give a single equality test. Otherwise an
                    ' inclusive range is added.
                    If mCodLotacao = mCodLotacaoFinal Then
                        sSel = sSel & " AND PFU.pfuCodLotacao=$[" & mCodLotacao & "]"
                    Else
                        sSel = sSel & " AND PFU.pfuCodLotacao>=$[" & mCodLotacao & "]"
                        sSel = sSel & " AND PFU.pfuCodLotacao<=$[" & mCodLotacaoFinal & "]"
                    End If
                End If
                If mCodGPS <> 0 Then
                    sSel = sSel & " AND pfuCodGRPS = %" & mCodGPS
                End If
                If mCodRegional <> "" Then
                    sSel = sSel & " AND FIL.filRegional=$[" & mCodRegional & "]"
                End If
            End If
        End If

        If M_iCancelado Then GoTo UsuarioCancelou

        ' nTot only drives the progress percentage. A single matricula gives 1, and the list
        ' "10;20;30" gives 3. Only the general case runs the count query, and that is the only
        ' place where a zero count is caught before the main query.
        If mMatrInicial > 0 And mMatrInicial = mMatrFinal Then
            nTot = 1
        ElseIf mMatriculas.Trim <> "" Then
            nTot = mMatriculas.Split(";"c).Count
        Else
            nTot = 0

            M_s76MontaSQLNR(iTipoTemp)
            With M_PdrLib.oSql
                If .CR_Traduz(M_SqlNR & sSel, False) Then
                    If rs IsNot Nothing AndAlso rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
                    rs = goCnxP.Execute(.CR_SQLGerado, , 0)
                    If Not rs.EOF Then
                        ' The leading "0 &" turns a null count into "0". A count of 25 becomes
                        ' "025", which converts back to 25.
                        nTot = 0 & rs.Fields("NRec").Value
                    End If
                    If nTot = 0 Then
                        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
                            M_sWriteStatus("** Nenhum Colaborador selecionado!")
                            GoTo ProximaEmpresa
                        Else
                            iPosic = M_fMsgErro(141, , crAviso, "Cancelamento Cálculo")
                            M_sWriteStatus("** Nenhum Colaborador selecionado!")
                            GoTo SaiProc
                        End If
                    End If
                Else
                    iPosic = M_fMsgErro(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, crAviso, sOnde)
                    GoTo SaiProc
                End If
            End With
        End If

        Application.DoEvents()

        If iTipo = TPFLH_FER And M_PdrLib.FPG.FolhaComplem <> 4 Then
            ' For vacation payrolls the rows of one matricula arrive with the highest gozo period
            ' first. This order matters for the period checks in Case 2.
            M_SqlG = M_SqlG & sSel & " ORDER BY mteNroMatrExterno ASC, prfNroPeriodoGozo DESC"
        Else
            M_SqlG = M_SqlG & sSel & " ORDER BY mteNroMatrExterno"
        End If

        With M_PdrLib.oSql
            If .CR_Traduz(M_SqlG, False) Then
                If rs IsNot Nothing AndAlso rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
                rs = goCnxP.Execute(.CR_SQLGerado, , 0)
                If rs.EOF Then
                    If pModo = crEnumModoCalculo.cr1ModoGlobal Then
                        M_sWriteStatus("** Nenhum Colaborador selecionado!")
                        GoTo ProximaEmpresa
                    Else
                        iPosic = M_fMsgErro(141, , crAviso, "Cancelamento Cálculo")
                        M_sWriteStatus("** Nenhum Colaborador selecionado!")
                        GoTo SaiProc
                    End If
                End If
            Else
                iPosic = M_fMsgErro(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, crAviso, sOnde)
                GoTo SaiProc
            End If
        End With

        RaiseEvent Progresso(sEmpTexto & "Inicialização", "Seleção...", 100, iPontOk)
        RaiseEvent Progresso(sEmpTexto & "Cancelando...", "Dados...", 0, iPontOk)

        nInc = 100 / nTot

        M_PdrLib.REGTIME.CNT = 0
        M_PdrLib.REGTIME.tFim = DateAndTime.Timer
        ' The elapsed startup time handles a change of day. If tIni was 86000 and tFim is 500 on
        ' the next day, tIniC = 400 + 500 = 900 seconds.
        If M_PdrLib.REGTIME.dtInicalc <> Today.ToString("dd/MM/yyyy") Then
            M_PdrLib.REGTIME.tIniC = 86400 - M_PdrLib.REGTIME.tIni
            M_PdrLib.REGTIME.tIniC = M_PdrLib.REGTIME.tIniC + (M_PdrLib.REGTIME.tFim)
        Else
            M_PdrLib.REGTIME.tIniC = M_PdrLib.REGTIME.tFim - M_PdrLib.REGTIME.tIni
        End If

        M_PdrLib.REGTIME.dtInicalc = Today.ToString("dd/MM/yyyy")
        M_PdrLib.REGTIME.horai = TimeOfDay.ToString("HH:mm:ss")

        While Not rs.EOF

            ' DoEvents lets the UI run between rows, which is how M_iCancelado can change while
            ' the loop runs.
            Application.DoEvents()

            If M_iCancelado Then GoTo UsuarioCancelou

            M_PdrLib.PES.lNroMatr = rs.Fields("mteNroMatrExterno").Value
            M_PdrLib.PES.lCodPess = rs.Fields("pfuCodPessoa").Value
            ' The "0 &" and "" & prefixes turn null columns into 0 or an empty string before
            ' assignment.
            M_PdrLib.PES.lNroReg = 0 & rs.Fields("pffNroRegistro").Value
            M_PdrLib.PES.dtIniAqs = "" & rs.Fields("pffPerAquisitivo").Value
            M_PdrLib.PES.dtAdmissao = rs.Fields("pfuDtInicioContrato").Value
            M_PdrLib.PES.iNroFilial = rs.Fields("mteNroFilial").Value
            M_PdrLib.PES.sCodCargo = "" & rs.Fields("pffCodCargo").Value
            M_PdrLib.PES.sCodSindicato = "" & rs.Fields("pffCodSindicato").Value
            M_PdrLib.PES.sCodLotacao = "" & rs.Fields("pfuCodLotacao").Value
            M_PdrLib.PES.sNomePessoa = "" & rs.Fields("mteNomeExtenso").Value
            M_PdrLib.PES.CPFNumeroDigito = "" & rs.Fields("pfiCPFNumeroDigito").Value

            ' A null pfuIdRecMesAtu is stored as 0.
            If IsDBNull(rs.Fields("pfuIdRecMesAtu").Value) Then
                M_PdrLib.PES.CalculoDesligado = 0
            Else
                M_PdrLib.PES.CalculoDesligado = rs.Fields("pfuIdRecMesAtu").Value
            End If

            ' pfuCodTime is read only when F_TipoRateioProjeto is 1.
            If M_PdrLib.F_TipoRateioProjeto = 1 Then
                M_PdrLib.PES.CodigoTime = "" & rs.Fields("pfuCodTime").Value
            End If

            M_PdrLib.PES.sTpPessoa = "" & rs.Fields("pesTipoPessoa").Value
            With M_PdrLib.oFAD
                ' Failing to find the matricula grouping for the person type stops the current
                ' company through SaiProc.
                If Not .CR_fGetAgrupMatricula(M_PdrLib.PES.sTpPessoa, M_PdrLib.PES.CdAgrupMatr) Then
                    Msg = M_fMsgErro(.CR_CodErro, .CR_MsgErro, .CR_TipoErro, .CR_OndeOcorreu)
                    M_sWriteStatus("** Erro na busca do agrupam. de matrícula!")
                    GoTo SaiProc
                End If
            End With

            M_PdrLib.PES.iNroFilial = rs.Fields("mteNroFilial").Value

            M_PdrLib.PES.iCadNorRed = rs.Fields("tppPesFisCadastro").Value

            If iTipo = TPFLH_FER Or iTipo = TPFLH_RES Then
                If iTipoTemp = TPFLH_FER Then
                    sDtIniVigAnt = M_PdrLib.M_dDtIniVig
                    M_PdrLib.M_dDtIniVig = rs.Fields("prfInicUsofruicao").Value
                End If
                iPosic = M_fBuscaLogCalculo(iTipo, mConexao)
                If iTipoTemp = TPFLH_FER Then M_PdrLib.M_dDtIniVig = sDtIniVigAnt
            End If

            M_PdrLib.F_dIniPesq = M_PdrLib.M_dDtIniVig
            M_PdrLib.F_dFimPesq = M_PdrLib.M_dDtFimVig

            Select Case Val(iTipoTemp)
                Case 1
                    ' For complement 4 the vacation fields come from the payroll dates as period
                    ' 1. The person is skipped when M_fExisteGozoFerias reports no gozo.
                    If M_PdrLib.FPG.FolhaComplem = 4 Then
                        M_PdrLib.FER.dtIniUsu = M_PdrLib.M_dDtIniVig
                        M_PdrLib.FER.dtFimUsu = M_PdrLib.M_dDtFimVig
                        M_PdrLib.FER.dtIniAqs = M_PdrLib.PES.dtIniAqs
                        M_PdrLib.FER.dtPag = M_PdrLib.M_dDtPagto
                        M_PdrLib.FER.Periodo = 1
                        If Not M_fExisteGozoFerias(1, M_PdrLib.FER.dtIniUsu) Then
                            GoTo Proximo
                        End If
                    End If
                Case 2
                    M_PdrLib.M_dDtIniVig = rs.Fields("prfInicUsofruicao").Value
                    M_PdrLib.M_dDtFimVig = rs.Fields("prfFimUsofruicao").Value
                    M_PdrLib.FER.dtIniUsu = M_PdrLib.M_dDtIniVig
                    M_PdrLib.FER.dtFimUsu = M_PdrLib.M_dDtFimVig
                    M_PdrLib.M_dDtPagto = rs.Fields("prfDataPagamento").Value
                    M_PdrLib.F_dIniPesq = M_PdrLib.M_dDtIniVig
                    M_PdrLib.F_dFimPesq = M_PdrLib.M_dDtFimVig
                    M_PdrLib.FER.dtIniAqs = rs.Fields("prfInicPerAquisitivo").Value
                    M_PdrLib.FER.Periodo = rs.Fields("prfNroPeriodoGozo").Value

                    ' A period cannot be cancelled while a later period of the same acquisition
                    ' start exists: period 1 is blocked by period 2, and period 2 by period 3.
                    ' Blocked people are logged and skipped, and they are not counted in
                    ' REGTIME.CNT.
                    If M_PdrLib.FER.Periodo = 1 And M_fExisteSegPerFerias(2, M_PdrLib.FER.dtIniAqs) Then
                        M_sWriteStatus("** Cancele primeiro o calculo do 2o. período!")
                        M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
                        GoTo Proximo
                    ElseIf M_PdrLib.FER.Periodo = 2 And M_fExisteSegPerFerias(3, M_PdrLib.FER.dtIniAqs) Then
                        M_sWriteStatus("** Cancele primeiro o calculo do 3o. período!")
                        M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
                        GoTo Proximo
                    Else
                        If Not M_fExisteGozoFerias(M_PdrLib.FER.Periodo, M_PdrLib.FER.dtIniUsu) Then
                            GoTo Proximo
                        End If
                    End If

                Case 3
                    ' For terminations, the search window ends at the termination date and the
                    ' payment date comes from the row.
                    M_PdrLib.M_dDtPagto = rs.Fields("rscDataPagamento").Value
                    M_PdrLib.F_dFimPesq = rs.Fields("rscDataRescisao").Value
                    M_PdrLib.FER.dtIniAqs = rs.Fields("rscDtInicPerAquisitivo").Value
                    M_PdrLib.RSC.dtIniAvi = rs.Fields("rscInicAvisoPrevio").Value
                    M_PdrLib.RSC.dtFimAvi = rs.Fields("rscFimAvisoPrevio").Value
                    M_PdrLib.RSC.DtPagto = M_PdrLib.M_dDtPagto
                    M_PdrLib.RSC.dtResc = rs.Fields("rscDataRescisao").Value
            End Select

            ' Only people with iCadNorRed = 1 have their situation evaluated, using their
            ' pffCodHorario held in sRubrica. A result of -1 stops the company. Everyone else is
            ' given situation 1.
            If M_PdrLib.PES.iCadNorRed = 1 Then

                sRubrica = rs.Fields("pffCodHorario").Value

                M_PdrLib.PES.iSituacao = M_f76GetSitPessoa(M_PdrLib.PES.lCodPess, sRubrica)

                If M_PdrLib.PES.iSituacao = -1 Then
                    M_sWriteStatus("** Erro na avaliação da situação!")
                    M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
                    GoTo SaiProc
                End If
            Else
                M_PdrLib.PES.iSituacao = 1
            End If

            ' A situation not enabled in M_vSituacao skips the person. The one exception is
            ' situation 3 when CalculaDesligados is nonzero, which lets that person through.
            If Not M_PdrLib.M_vSituacao(M_PdrLib.PES.iSituacao) Then
                If M_PdrLib.FPG.CalculaDesligados = 0 Or M_PdrLib.PES.iSituacao <> 3 Then
                    M_sWriteStatus("** Situação não vinculada à folha!")
                    M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ") (Sit:" & M_PdrLib.PES.iSituacao & ")")
                    GoTo Proximo
                End If
            End If

            If M_PdrLib.M_iCancelado Then GoTo UsuarioCancelou
            M_PdrLib.M_s76LimpaRubrica()

            ' mClasseBD selects which fixed-rubric loader runs. A failure in either one stops the
            ' company.
            If mClasseBD = 0 Then
                If Not M_fMontaRFixa2() Then
                    M_sWriteStatus("** Erro na carga das Rubricas Fixas!")
                    M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
                    GoTo SaiProc
                End If
            Else
                If Not M_fMontaRFixa() Then
                    M_sWriteStatus("** Erro na carga das Rubricas Fixas!")
                    M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
                    GoTo SaiProc
                End If
            End If

            If Not M_fLimpaMemCalc(M_PdrLib.PES.lCodPess, M_PdrLib.M_dDtIniVig) Then
                M_sWriteStatus("** Cálculo: Erro na limpeza da Memória de Cálculo!")
                M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
            End If

            If Not M_fLimpaFichaFinanc(M_PdrLib.PES.lCodPess, 1) Then
                M_sWriteStatus("** Erro: Limpeza da F. Financeira")
                M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
                GoTo SaiProc
            End If

            ' Walks the rubrics in calculation order, from index 0 to M_iMaxRubOrd inclusive. A
            ' rubric is logged only when its Proc flag is nonzero and BRD(76).Num is positive. A
            ' non-negative result from M_fLogRFixa is kept in BRD(77).Num and passed to
            ' M_f76SetDescRFixa.
            For nFim = 0 To M_iMaxRubOrd
                iPosic = M_f76GetRFixa(M_PdrLib.OrdCalc(nFim))
                If M_PdrLib.BRB(M_PdrLib.OrdCalc(nFim)).Proc <> 0 Then
                    If M_PdrLib.BRD(76).Num > 0 Then
                        iPosic = M_fLogRFixa(1, 0)
                        If iPosic >= 0 Then
                            M_PdrLib.BRD(77).Num = iPosic
                            iPosic = M_f76SetDescRFixa(M_PdrLib.BRD(77).Num, 1)
                        End If
                    End If
                End If
            Next

            ' The vacation balance and advance are copied from SIT before M_fLimpaDados runs.
            M_PdrLib.FER.Saldo = M_PdrLib.SIT.Saldo
            M_PdrLib.FER.Antecip = M_PdrLib.SIT.Antecip

            ' A history cleanup failure is logged but still counts the person as processed.
            If Not M_fLimpaDados(iTipo) Then
                M_sWriteStatus("** Erro: Limpeza dos Históricos")
                M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
            End If

            M_PdrLib.REGTIME.CNT += 1
            ' CNT counts only people who reached this point. People skipped through Proximo are
            ' not counted, so the bar can stop short of 100.
            nReg = nInc * M_PdrLib.REGTIME.CNT

            RaiseEvent Progresso(sEmpTexto & "Cancelando...", "Matricula: " & M_PdrLib.PES.lNroMatr, nReg, iPontOk)

Proximo:
            rs.MoveNext()
        End While

        If M_PdrLib.REGTIME.CNT = 0 Then
            M_sWriteStatus("** Nenhuma pessoa Selecionada para cancelar!")
        End If

        ' Called once per company, after its last row.
        Call sEncerra(1)

' In global mode, both a finished company and one with no selected people return to LoopMultiEmp.
' The open recordset is closed before the next Execute.
ProximaEmpresa:
        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
            RaiseEvent Progresso(sEmpTexto & "Cancelando...", "", 0, iPontOk)
            bPrime = True
            GoTo LoopMultiEmp
        End If

' Shared exit for every path. It releases the recordset, arrays and status file, copies
' M_PdrLib.Erro into this object's error properties, raises Resposta and clears M_iCalculando.
FimLoopMultiEmpresa:

        If rs IsNot Nothing AndAlso rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
        rs = Nothing
        Erase M_PdrLib.BRD
        Erase M_PdrLib.BRG
        Erase M_PdrLib.OrdCalc
        Erase M_PdrLib.vRFix
        VBLibrary.VB6FileMethods.FileClose6(M_fStHdl)
        mCodRegra = ""
        mNroLinha = 0
        mCodErro = M_PdrLib.Erro.Codigo
        mMsgErro = M_PdrLib.Erro.Descricao
        mTipoErro = M_PdrLib.Erro.Tipo
        mOndeOcorreu = M_PdrLib.Erro.OndeOcorreu
        RaiseEvent Resposta(M_PdrLib.Erro.Status)
        M_iCalculando = 0
        Exit Sub

' Error 5 is reported with message 223. Error 91 (object variable not set) resumes at the next
' statement without logging. Every other error is reported as raised. Then the whole run ends, not
' just the current company.
TrataErro:
        Select Case Err.Number
            Case 5
                iPosic = M_fMsgErro(223, , crAviso, sOnde)
            Case 91
                Resume Next
            Case Else
                iPosic = M_fMsgErro(Err.Number, Err.Description, , sOnde)
        End Select
        M_sWriteStatus("** Erro:(" & Err.Number & ")-" & Err.Description)
        If M_PdrLib.PES.lCodPess > 0 Then
            mNroMatricula = M_PdrLib.PES.lNroMatr
            M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
        End If
        Resume FimLoopMultiEmpresa

' A user cancel ends the whole run in either mode and clears mNroMatricula.
UsuarioCancelou:
        iPosic = M_fMsgErro(140, , crAviso, "Cancelamento do Cálculo")
        M_sWriteStatus("** Processo cancelado pelo usuário!")
        mNroMatricula = 0
        GoTo FimLoopMultiEmpresa

' Records the matricula being processed when the stop happened. In global mode the loop continues
' with the next company, and in single mode the run ends.
SaiProc:
        If M_PdrLib.PES.lCodPess > 0 Then
            mNroMatricula = M_PdrLib.PES.lNroMatr
            M_PdrLib.M_sWriteStatus("** Matrícula: " & M_PdrLib.PES.lNroMatr & " (Filial: " & M_PdrLib.PES.iNroFilial & ")")
        End If
        If pModo = crEnumModoCalculo.cr1ModoGlobal Then
            RaiseEvent Progresso(sEmpTexto & "Cancelando...", "", 0, iPontOk)
            GoTo LoopMultiEmp
        End If
        GoTo FimLoopMultiEmpresa

    End Sub

    ''' <summary>
    ''' Turns a ';'-separated matricula list into a comma list of numeric markers. For example, "12;
    ''' 7" becomes "%12, %7". A non-numeric item makes CLng raise an error, which reaches the
    ''' caller's TrataErro.
    ''' </summary>
    Private Function fListaMatriculas(pMatriculas As String) As String
        Dim aItens() As String = pMatriculas.Split(";"c)
        Dim i As Integer
        For i = 0 To aItens.Length - 1
            aItens(i) = "%" & CLng(aItens(i).Trim)
        Next
        Return String.Join(", ", aItens)
    End Function

End Class
