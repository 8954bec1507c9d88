' Validates the processor's settings, opens two ADO connections to the same database and prepares
' the helper objects, rubric table and loaded executable that later calculation depends on.
' Success sets mInicializado and returns True. Each failure leaves a code and message in mCodErro
' and mMsgErro for the caller to read. Module options fetched through oFAD become the F_ and M_
' flags used elsewhere in the class. CR_sEncerra has no body.
Option Strict Off
Option Explicit On
Imports ADODB


Partial Public Class CRProcessadorLDR

	Public Function CR_Inicializa() As Boolean
		On Error GoTo ErrorCR
		Dim sBuffer1 As String
		sBuffer1 = ""

		' Flags are cleared first so that any early exit from the checks below leaves the object
		' uninitialized, and the function returns its default False.
		mInicializado = False
		mOndeOcorreu = "Inicialização"
		M_fExecValido = False

		mTipoErro = CRLib80.crEnumTipoErro.crTipoErroSistema

		If Trim(mConexao) = "" Then
			mCodErro = -1006
			mMsgErro = "Falta dados da conexão!"
			Exit Function
		End If

		If Trim(mDirTemp) = "" Then
			mCodErro = -1001
			mMsgErro = "Falta diretório de trabalho!"
			Exit Function
		End If

		' The trailing backslash lets the process file name be appended directly when M_sArqPrc is
		' built further down.
		If Right(mDirTemp, 1) <> "\" Then mDirTemp = mDirTemp & "\"
		If Trim(mCodFolha) = "" Then
			mCodErro = -1004
			mMsgErro = "Falta Código da Folha de Pagamento!"
			Exit Function
		End If

		If Trim(mCompetencia) = 0 Then
			mCodErro = -1005
			mMsgErro = "Falta data de Competência!"
			Exit Function
		End If

		' Only -1 is rejected. Values other than 1, 2 or 3 pass this check and simply get no
		' session command below.
		If mClasseBD = -1 Then
			mCodErro = -1008
			mMsgErro = "Tipo de BD não informado!"
			Exit Function
		End If

		If Not (IsDate(mDataIniVig)) Then
			mCodErro = -1009
			mMsgErro = "Data de vigência inválida!"
			Exit Function
		End If


		goCnxA = New ADODB.Connection
		goCnxP = New ADODB.Connection

		' Both connections get identical settings: server-side cursors only when mClasseBD is 2,
		' client-side otherwise. A CommandTimeout of 0 lets ADO commands run without a time limit.
		With goCnxA
			.ConnectionTimeout = 300
			If mClasseBD = 2 Then
				.CursorLocation = ADODB.CursorLocationEnum.adUseServer
			Else
				.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			End If
			.Open(mConexao, , , -1)
			.CommandTimeout = 0
		End With

		With goCnxP
			.ConnectionTimeout = 300
			If mClasseBD = 2 Then
				.CursorLocation = ADODB.CursorLocationEnum.adUseServer
			Else
				.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			End If
			.Open(mConexao, , , -1)
			.CommandTimeout = 0
		End With

		Select Case mClasseBD
			Case 1
				goCnxA.Execute("ALTER SESSION SET NLS_DATE_FORMAT='DD/MM/YYYY'")
				goCnxP.Execute("ALTER SESSION SET NLS_DATE_FORMAT='DD/MM/YYYY'")
			Case 2
				goCnxA.Execute("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED")
				goCnxP.Execute("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED")
			Case 3
				goCnxA.Execute("SET DateStyle='European'")
				goCnxP.Execute("SET DateStyle='European'")
		End Select

		' Index 0 stays unused so that messages can be looked up by positions 1 to 13.
		ReDim M_sMsgErro(13)
		M_sMsgErro(1) = "Regra deve ser compilada!"
		M_sMsgErro(2) = "Código inválido. Regra deve ser traduzida novamente!"
		M_sMsgErro(3) = "Tentativa de divisão por zero!"
		M_sMsgErro(4) = "Estouro da pilha de parâmetros!"
		M_sMsgErro(5) = "UF da pilha de parâmetros!"
		M_sMsgErro(6) = "Regra não Traduzida!"
		M_sMsgErro(7) = ""
		M_sMsgErro(8) = "Comando 'SetProcRFixa' aplicado a rubrica não fixa!"
		M_sMsgErro(9) = "Função 'MudouCaixa' somente se aplica a folha complementar!"
		M_sMsgErro(10) = "Cálculo Interrompido pela Regra!"
		M_sMsgErro(11) = ""
		M_sMsgErro(12) = "Regra Independente não encontrada!"
		M_sMsgErro(13) = "Regra vinculada não pode ser chamada por outra regra!"

		With FPG
			.CodFolha = mCodFolha
			.Competencia = mCompetencia
			.DtIniVig = mDataIniVig
			.FolhaComplem = mCaracFolha
		End With

		oDll = New crLib80.CRBiblioteca
		oFAD = New crLibFAD80.CRFncAccessoDados
		With oFAD
			.CR_ClasseBD = mClasseBD
			.CR_StrConexao = mConexao
		End With

		' The audit trail shares goCnxP. If its initialization fails, the function returns False.
		oAudit = New CRAudit80.CRTrilhaAuditoria
		With oAudit
			.CR_iConexao = goCnxP
			.CR_aCodEmpresa = "000"
			.CR_iClasseBD = mClasseBD
			.CR_aNomeComputador = mNomeComputador
			.CR_iAuditAtiva = True
			.CR_aUserID = UCase(mCodUsuario)
			.CR_aNroModulo = 6
			If Not .CR_Inicializa Then
				mMsgErro = "Falha ao inicializar a trilha de auditoria!"
				Exit Function
			End If
		End With

		' BRB is given bounds 0 to 5000 before M_fCarregaRubricas fills it.
		VBLibrary.VB6ArrayMethods.Redim6(BRB, 0, 5000)

		If Not M_fCarregaRubricas(0) Then
			mCodErro = Erro.Codigo
			mMsgErro = Erro.Descricao
			mTipoErro = Erro.Tipo
			mOndeOcorreu = Erro.OndeOcorreu
			Exit Function
		End If

		M_CnxString = mConexao

		'Carrega o Executavel em memoria...
		If M_f76CarregaExecutavel() Then
			M_fExecValido = True
		Else
			mCodErro = Erro.Codigo
			mMsgErro = Erro.Descricao
			mTipoErro = Erro.Tipo
			mOndeOcorreu = Erro.OndeOcorreu
			' Unlike the earlier exits, this jumps to FimInic, so the return value comes from
			' mInicializado, which is still False.
			GoTo FimInic
		End If

		oSql = New crSql80.CRSql
		oSql.CR_DBClasse = M_iClasseBD
		oSql.CR_DBEsquema = ""

		' The call's result is ignored and sBuffer1 is read afterwards either way. The same buffer
		' is reused for each option.
		If oFAD.CR_fGetOpcaoModulo(6, 13, sBuffer1) Then
		End If

		If Trim(sBuffer1) = "1" Or Trim(sBuffer1) = "2" Then
			F_TipoRateioProjeto = 1
		Else
			F_TipoRateioProjeto = 0
		End If

		If oFAD.CR_fGetOpcaoModulo(6, 19, sBuffer1) Then
		End If

		' A blank or "1" gives 1, and any other value, for example "3", gives 2.
		If Trim(sBuffer1) = "1" Or Trim(sBuffer1) = "" Then
			F_MetodoRescComplem = 1
		Else
			F_MetodoRescComplem = 2
		End If

		If oFAD.CR_fGetOpcaoModulo(6, 40, sBuffer1) Then
		End If

		If Trim(sBuffer1) = "1" Or Trim(sBuffer1) = "" Then
			F_AbrangFolhaComplem = 1
		Else
			F_AbrangFolhaComplem = 2
		End If

		If oFAD.CR_fGetOpcaoModulo(4, 6, sBuffer1) Then
		End If

		If Trim(sBuffer1) = "1" Then
			M_MovPessVincQdrVagas = 1
		Else
			M_MovPessVincQdrVagas = 0
		End If

		If oFAD.CR_fGetOpcaoModulo(6, 42, sBuffer1) Then
		End If

		' Val turns a blank buffer into 0 and "2" into 2.
		F_GrpRubCalcMedia = Val(sBuffer1)

		If oFAD.CR_fGetOpcaoModulo(6, 43, sBuffer1) Then
		End If

		F_ExclFeriadosFerNormal = Val(sBuffer1)

		If oFAD.CR_fGetOpcaoModulo(6, 44, sBuffer1) Then
		End If

		F_IgnoraHorasFolhaCompl = Val(sBuffer1)

		If oFAD.CR_fGetOpcaoModulo(6, 45, sBuffer1) Then
		End If

		F_IgnoraValorFolhaCompl = Val(sBuffer1)

		M_IdFalecDependente = True

		M_IdMatrESocial = True
		M_IdMatrESocialTx = True

		' The flag is True only when the UsaConsensual column is absent from ADC_PARAM.
		If Not (M_f77ExisteColunaTabela("ADC_PARAM", "UsaConsensual")) Then
			M_Avaliacao360SP2 = True
		Else
			M_Avaliacao360SP2 = False
		End If

		sBuffer1 = M_fGetParamGlobalESocial(3)
		' A blank global parameter falls back to type 1.
		If Trim(sBuffer1) = "" Then
			I_TpMatrESocial = 1
		Else
			I_TpMatrESocial = Val(sBuffer1)
		End If

		If oFAD.CR_fGetOpcaoModulo(6, 28, sBuffer1) Then
		End If
		M_CodTipoContratoAnterior = Trim(sBuffer1)
		If oFAD.CR_fGetOpcaoModulo(6, 29, sBuffer1) Then
		End If
		M_CodTipoContratoNovo = Trim(sBuffer1)
		' Both contract codes are kept only when the payroll is confirmed as consolidating.
		If Not M_f77VerifFolhaConsolidadora(FPG.CodFolha) Then
			M_CodTipoContratoAnterior = ""
			M_CodTipoContratoNovo = ""
		End If

		M_CSTGLB = mCodCustom
		M_DesprezaMovOriginal = mDesprezaMovOriginal
		M_DeducPAFeriasPerdido = mDeducPAFeriasPerdido
		M_PermiteRescApropCalc = mPermiteRescApropCalc

		' For example, mDirTemp "C:\tmp\" and mProcessoID 42 produce "C:\tmp\CID00042.TXT".
		M_sArqPrc = mDirTemp & "CID" & VBLibrary.VB6Methods.Format6(mProcessoID, "0000#", 0, 0) & ".TXT"

		' The stack starts empty, and M_iSP at -1 means no entry is in use yet.
		ReDim M_STK(0)
		M_iSP = -1
		If oFAD.CR_fGetOpcaoModulo(9, 20, sUsaMegaADO) Then
		End If
		If oFAD.CR_fGetOpcaoModulo(9, 21, Owner) Then
		End If

		If oFAD.CR_fGetParamGEF(0, "", 0, 73, sUsaPontoMovel) Then 'Usa Ponto Móvel
		End If
		' Only "S", after trimming and ignoring case, configures the connection for oPontoMovel.
		If Trim(UCase(sUsaPontoMovel)) = "S" Then
			'Connection String a ser utlizado pelo Módulo de Ponto Móvel
			With oPontoMovel
				SetaConexaoPDR(.BDConexao, M_iClasseBD, mConexao, False)
				.BDClasse = M_iClasseBD
			End With
		End If

		mInicializado = True

FimInic:
		CR_Inicializa = mInicializado

		Exit Function

' A runtime error is recorded as a component error and resumes at FimInic, so the function returns
' False.
ErrorCR:
		mCodErro = Err.Number
		mMsgErro = Err.Description
		mTipoErro = CRLib80.crEnumTipoErro.crTipoErroComponente
		mInicializado = False

		Resume FimInic

	End Function

	Public Sub CR_sEncerra(ByVal pModo As Short)

	End Sub


End Class
