Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Text
Imports VBLibrary
Imports VB = Microsoft.VisualBasic

Partial Module M_PdrLib

	'Dados de configuração da Biblioteca

	'Flag para indicar erro na Maq RT

	''' <summary>
	''' Reads its arguments from the argument stack and writes its results into BVR slots. When no
	''' leave matches, the slots stay empty or zero.
	''' </summary>
	Sub c0062()
		'+----------------------------------------------------------------------------------------
		'| Rotina que lista os dias de aviso previo do empregado, considerando as datas
		'| de: aviso efetivo,aviso indenizado. Também considera os afastamentos que contemplam algum ou
		'| todos os dias de aviso prévio. O cálculo do aviso prévio é bem descrito em Banco de Horas. Mais
		'| nesta rotina devemos descontar os dias justificados geralmente de afastamentos do total de dias. Exemplo: 30 dias de
		'| avisoe destes, 5 foram justificados ela previdência. No rescisória os 5 dias não serão pagos
		'|
		'| 10/09/2004 - Incluido a parte do codigo que verifica se existe afastamentos para o período de aviso prévio.
		'| Desconsideramos todos os dias de afastamentos a partir da data de fim de estabilidade, pois assim podemos ocorrer da
		'| data de fiim de estabilidade vir a ser menor que a data de inicio do aviso prévio e tambem não existir afastamento no
		'| período do aviso prévio. Isto ocorre pois considerando o contador de dias de aviso prévio e as datas de inicio e fim de estabilidade
		'| do afastamento, estas datas estavam sendo encadeadas.
		'| 010908 - impactou nas seguintes rotinas DIASAVISO.PRG, ZPC.PRG e MAQUINAS RESCISORIA, CONTRATO-PROPORC-13-AVISO(FERIAS/VIAGEM-AVISO),VARRE_DMNO_MARTELO.PRG'
		'|
		'| 05/07/2005 - Considerar os apontamentos de Aviso Prévio para contar o proporcional, deve ser
		'| subtraido do calculo do proporcional de ferias
		'|
		'+----------------------------------------------------------------------------------------

		'Indicação do tratamento de erros

		On Error GoTo TrataErro
		Dim rs As ADODB.Recordset
		Dim iQtdDiasAfast As Short
		Dim tpAfast As String = ""
		Dim iVRS As Short
		Dim iVRCQtdAfast As Short
		Dim iVRCQtdeDAPPAfastJusti As Short
		Dim iVRCQtdeDAPPAfastNJusti As Short
		Dim iVCmp As Short
		Dim sSQL As New StringBuilder
		Dim dInicioJanela As Object = Nothing
		Dim dTerminoJanela As Object = Nothing
		Dim dFimEstab As Object = Nothing
		Dim dIniPeriodo As Object = Nothing
		Dim dCompAi As Object = Nothing
		Dim iDiasAvisoPrevio As Short
		Dim iContadorDias As Short
		Dim iDiasNaoJustificados As Short
		Dim iQtdDias As Short

		' The pop order fixes the argument order: the date result slot, the leave type slot and
		' three count slots, then the leave type string.
		M_s76Pop(1)
		iVCmp = CShort(M_SArg.Num)
		M_s76Pop(1)
		iVRS = CShort(M_SArg.Num)
		M_s76Pop(1)
		iVRCQtdAfast = CShort(M_SArg.Num)
		M_s76Pop(1)
		iVRCQtdeDAPPAfastJusti = CShort(M_SArg.Num)
		M_s76Pop(1)
		iVRCQtdeDAPPAfastNJusti = CShort(M_SArg.Num)
		M_s76Pop(2)

		tpAfast = M_SArg.Str

		' Cleared first so that a run with no matching leave returns empty and zero values.
		BVR(iVCmp).Data = ""
		BVR(iVRS).Str = ""
		BVR(iVRCQtdAfast).Num = 0
		BVR(iVRCQtdeDAPPAfastJusti).Num = 0
		BVR(iVRCQtdeDAPPAfastNJusti).Num = 0

		'Deve ser considerado as datas de aviso prévio
		If RSC.DiasAviso <> 0 Then
			' With indemnified notice the window starts on the last notice day. For example, a
			' start of 01/03 with 30 days gives 30/03.
			If RSC.AvInden = 1 Then
				'aviso prévio indenizado
				dInicioJanela = DateAdd("d", RSC.DiasAviso - 1, RSC.dtIniAvi)
			Else
				'aviso prévio efetivo
				dInicioJanela = RSC.dtFimAvi
			End If
		Else
			dInicioJanela = RSC.dtResc
		End If

		'A Idéia: Verificar algum registro de afastamento que contemple pelo menos 1 dia
		'do aviso previo
		sSQL.Append("SELECT hafTipoAfastamento, hafDataFimEstabil FROM HIST_AFASTAMENTO")
		sSQL.Append(" WHERE hafCodPessoa = " & PES.lCodPess)

		'O tipo de afastamento da funcionária está dentro do tipo selecionado ?
		sSQL.Append(" AND hafTipoAfastamento = '" & Replace(tpAfast, "'", "''") & "'")

		'A data de inicio é menor que a data do primeiro dia de aviso prévio. Se existir afastamento
		'por dês de estabilidade o ultimo dia a ser considerad é o dia anterior ao retorno, onde
		'o dia de retorno é um dia não justificado contando apartir da data de retorno
		sSQL.Append(" AND hafDataInicioAfast < " + oDll.CR_FormatData(dInicioJanela, M_iClasseBD))

		'A data de retorno é maior que a data de inicio do aviso prévio ?
		'Se a data de retorno do afastamento for maior que a data de inicio do
		'aviso prévio então tem dia de aviso prévio contemplado no mês
		sSQL.Append(" AND hafDataFimEstabil is not Null")
		sSQL.Append(" AND hafDataFimEstabil >" + oDll.CR_FormatData(dInicioJanela, M_iClasseBD))

		' Only the first row is read, so the leave with the latest start wins when several match.
		sSQL.Append(" ORDER BY hafDataInicioAfast DESC")
		rs = goCnxA.Execute(sSQL.ToString, , 0)

		'Só vai ser excluido os afastamentos se existir afastamento
		If Not rs.EOF Then
			'Qtde de dias a partir de "dRelat" até o calculo de "dDataFimEstabil"
			iQtdDiasAfast = DateDiff("d", dInicioJanela, rs.Fields("hafDataFimEstabil").Value)
			If iQtdDiasAfast < 0 Then
				iQtdDiasAfast = 0
			End If
			dFimEstab = rs.Fields("hafDataFimEstabil").Value
			dCompAi = dInicioJanela
			iDiasAvisoPrevio = 0
			'****************************************************************************************************
			'PRIMEIRO MÉTODO: DESCONTANDO OS DIAS DE APONTAMENTO, E REGISTRANDO SE EXISTIR DIAS DE APONTAMENTOS
			'****************************************************************************************************
			If VB.Day(PES.dtIniAqs) <= VB.Day(dInicioJanela) Then
				' Dates are kept as dd/MM/yyyy strings, so DateDiff and DateAdd read them back
				' using the current culture.
				dIniPeriodo = CDate(VB.Day(PES.dtIniAqs) & "/" & VB6Methods.Format6(VB.Month(CDate(dInicioJanela)), "0#", 0, 0) & "/" & VB.Year(dInicioJanela)).ToString("dd/MM/yyyy")
			Else
				dIniPeriodo = CDate(Math.Min(VB.Day(PES.dtIniAqs), oDll.CR_fUltimoDiaMes(CShort(VB.Month(DateAdd("m", -1, dInicioJanela))), CShort(VB.Year(DateAdd("m", -1, dInicioJanela))))) & "/" & VB6Methods.Format6(VB.Month(DateAdd("m", -1, dInicioJanela)), "0#", 0, 0) & "/" & VB.Year(DateAdd("m", -1, dInicioJanela))).ToString("dd/MM/yyyy")
			End If

			iContadorDias = 0
			' Each pass covers one month from the anniversary day and counts it once it holds 15
			' days or more. The loop includes the pass where the window start equals the stability
			' end.
			Do While DateDiff("d", dCompAi, dFimEstab) >= 0
				iContadorDias = iContadorDias + 1
				dTerminoJanela = DateAdd("d", -1, DateAdd("m", 1, dIniPeriodo))
				'***************************************************************
				'Se dia final da janela é maior que o dia final do estabilidade
				'o dia final(de desconto) passa a ser o dia de fim de estabilidade
				'***************************************************************
				If DateDiff("d", dTerminoJanela, dFimEstab) < 0 Then
					dTerminoJanela = dFimEstab
				End If
				'*******************************************
				'Qtde Dias de Afastamento na Janela
				'*******************************************
				If iContadorDias = 1 Then
					'Descontou os dias a menos.
					iQtdDias = DateDiff("d", dIniPeriodo, dCompAi) + 1
					' Example for the first month: window 10/03 to 09/04 with a start of 20/03.
					' There are 11 days up to the start, then 20 days after it, so the month
					' counts.
					If iQtdDias < 15 Then
						iQtdDias = DateDiff("d", dCompAi, dTerminoJanela)
						If iQtdDias >= 15 Then
							iDiasAvisoPrevio = iDiasAvisoPrevio + 1
						End If
					End If
				Else
					iQtdDias = DateDiff("d", dCompAi, dTerminoJanela) + 1
					If iQtdDias >= 15 Then
						iDiasAvisoPrevio = iDiasAvisoPrevio + 1
					End If
				End If

				dIniPeriodo = DateAdd("m", 1, dIniPeriodo)
				dCompAi = CDate(Math.Min(VB.Day(PES.dtIniAqs), oDll.CR_fUltimoDiaMes(CShort(VB.Month(CDate(dIniPeriodo))), CShort(VB.Year(CDate(dIniPeriodo))))) & "/" & VB6Methods.Format6(VB.Month(CDate(dIniPeriodo)), "0#", 0, 0) & "/" & VB.Year(CDate(dIniPeriodo))).ToString("dd/MM/yyyy")
			Loop

			'****************************************************************
			'SEGUNDO MÉTODO: NÃO DESCONTANDO OS DIAS DE APONTAMENTO DO ABONO
			'****************************************************************
			dFimEstab = rs.Fields("hafDataFimEstabil").Value
			dCompAi = dInicioJanela

			iDiasNaoJustificados = 0
			iContadorDias = 0
			' Same 15-day rule over calendar months. The strict comparison stops once the
			' stability end is reached.
			Do While DateDiff("d", dCompAi, dFimEstab) > 0
				iContadorDias = iContadorDias + 1
				dIniPeriodo = CDate("01" & "/" & VB6Methods.Format6(VB.Month(CDate(dCompAi)), "0#", 0, 0) & "/" & VB.Year(CDate(dCompAi))).ToString("dd/MM/yyyy")

				' Ultimo dia do Mês
				iQtdDias = oDll.CR_fUltimoDiaMes(CShort(VB.Month(CDate(dCompAi))), CShort(VB.Year(CDate(dCompAi))))
				dTerminoJanela = CDate(CStr(iQtdDias) & "/" & VB6Methods.Format6(VB.Month(CDate(dCompAi)), "0#", 0, 0) & "/" & VB.Year(CDate(dCompAi))).ToString("dd/MM/yyyy")

				If DateDiff("d", dTerminoJanela, dFimEstab) < 0 Then
					dTerminoJanela = dFimEstab
				End If

				'*******************************************
				'Qtde Dias de Afastamento na Janela
				'*******************************************
				If iContadorDias = 1 Then
					'Descontou os dias a menos.
					iQtdDias = DateDiff("d", dIniPeriodo, dCompAi) + 1
					If iQtdDias < 15 Then
						iQtdDias = DateDiff("d", dCompAi, dTerminoJanela)
						If iQtdDias >= 15 Then
							iDiasNaoJustificados = iDiasNaoJustificados + 1
						End If
					End If
				Else
					iQtdDias = DateDiff("d", dCompAi, dTerminoJanela) + 1
					If iQtdDias >= 15 Then
						iDiasNaoJustificados = iDiasNaoJustificados + 1
					End If
				End If
				dIniPeriodo = DateAdd("m", 1, dCompAi)
				dCompAi = CDate("01" & "/" & VB6Methods.Format6(VB.Month(CDate(dIniPeriodo)), "0#", 0, 0) & "/" & VB.Year(CDate(dIniPeriodo))).ToString("dd/MM/yyyy")
			Loop

			'Retorna a data limite e os valores positivos
			BVR(iVCmp).Data = rs.Fields("hafDataFimEstabil").Value
			BVR(iVRS).Str = rs.Fields("hafTipoAfastamento").Value
			' The calendar-month count goes to the leave slot and the anniversary-month count goes
			' to the justified slot.
			BVR(iVRCQtdAfast).Num = iDiasNaoJustificados
			BVR(iVRCQtdeDAPPAfastJusti).Num = iDiasAvisoPrevio
			BVR(iVRCQtdeDAPPAfastNJusti).Num = iQtdDiasAfast
		End If
ERRO:
		' rs is Nothing when the error came before the query, so it is closed only if it exists.
		If Not rs Is Nothing Then
			rs.Close()
		End If
		rs = Nothing
		Exit Sub
TrataErro:
		M_fMaqRTErro = True
		M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.TE_Nenhum, "Comando: EstServMilitar " & tpAfast)
		' Resumes at the cleanup so the recordset is still closed after an error.
		Resume ERRO
	End Sub

End Module
