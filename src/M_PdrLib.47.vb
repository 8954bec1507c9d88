' Computes the average of one payroll item for the current person over a window of competence
' months, and can write one calculation-memory row for each month it uses. The arguments popped at
' the start choose how the window is built: months back from the end, months forward from a start
' date, vacation twelfths, or acquisition years. They also set the window's yyyyMM start and end
' and the divisor iNumMeses. Monthly sums come from the BRTot totals list when the window lies
' inside the loaded range, and from a grouped query on FICHAFINANC_DETALHE otherwise. Gera_VT is a
' local subroutine reached by GoTo, and Stck_From holds the call site to return to; all exits pass
' through GeraVtExit.
Option Strict Off
Option Explicit On

Imports ADODB
Imports CRLib80
Imports CRLibFAD80
Imports CRAudit80
Imports VB = Microsoft.VisualBasic
Imports System
Imports VBLibrary.VB6Methods
Imports VBLibrary
Imports System.Text

Partial Module M_PdrLib

	'===========================================================================================
	Public Function f0029() As Double
		'-------------------------------------------------------------------------------------------
		' Descricao: Calcula media em meses cheios - indep. da data.
		'-------------------------------------------------------------------------------------------
		Dim oRST As ADODB.Recordset
		Dim iCompIni As Integer
		Dim iTra As Short
		Dim bCalcEstagio As Boolean
		Dim bAchouAlt As Boolean
		Dim iDataAcm As Integer
		Dim iCompAnt As Integer
		Dim iEndTot As Short
		Dim iRegParcIni As Integer
		Dim aComp() As String
		Dim rs As Recordset
		Dim fldCompet As Field
		Dim fldVlrRef As Field
		Dim fldVlrMon As Field
		Dim Stck_From As New System.Collections.Generic.Stack(Of Integer)

		On Error GoTo TrataErro

		Dim rsVT As Recordset
		Dim sSql As New StringBuilder
		Dim sInsert As New System.Text.StringBuilder
		Dim iCompAte As Integer
		Dim iAcM As Short
		Dim iMes As Short
		Dim iTra1 As Short
		Dim dDt As String = ""
		Dim dDtAtu As String = ""
		Dim iNumMeses As Short
		Dim sCodMoeda As String = ""
		Dim dValorMedia As Double
		Dim iI1 As Integer
		Dim iQtdCorr As Short
		Dim sDtAlt As String = ""
		Dim dValorInic As Double
		Dim dValorCorr As Double
		Dim dValorDec As Double
		Dim iI2, iI5 As Double
		Dim bContSusp As Boolean
		Dim dValorAcum As Double
		Dim iCompFinan As Integer
		Dim bAchou As Boolean
		Dim bCalcMedia As Boolean
		Dim bTotAcm As Boolean
		Dim bGerouVT As Boolean
		Dim iI3, iI4 As Integer
		Dim iAnoParc, iMesParc As Short
		Dim sComp As String = ""
		Dim bClassif As Boolean
		Dim sItensVT As String = ""
		Dim bTava As Boolean
		Dim sDtImpPr As String = ""
		Dim sDtInicCont As String = ""
		Dim iMesZer As Short
		Dim iResAlfa As Short
		Dim iTipoMedia, iMedAte, iCodFaix, iTrataAdm, iNumMesesQuant, iMesFim As Short
		Dim sDataConcUP As String = ""
		Dim iBaseMedia As Short
		Dim sCodInd As String = ""
		Dim iIndUnid, iCodRubrica As Short

		' Pops eleven arguments in a fixed order, reading M_SArg.Num after kind 1, .Data after
		' kind 0 and .Str after kind 2; this order must match the order in which the caller pushed
		' them.
		iResAlfa = M_fMsgErro(0, "", crEnumTipoErro.crNenhum, "")
		M_s76Pop(1)
		iTipoMedia = M_SArg.Num
		M_s76Pop(1)
		iMedAte = M_SArg.Num
		M_s76Pop(1)
		iCodFaix = M_SArg.Num
		M_s76Pop(1)
		iTrataAdm = M_SArg.Num
		M_s76Pop(1)
		iNumMesesQuant = M_SArg.Num
		M_s76Pop(1)
		iMesFim = M_SArg.Num
		M_s76Pop(0)
		sDataConcUP = M_SArg.Data
		M_s76Pop(1)
		iBaseMedia = M_SArg.Num
		M_s76Pop(2)
		sCodInd = M_SArg.Str
		M_s76Pop(1)
		iIndUnid = M_SArg.Num
		M_s76Pop(1)
		iCodRubrica = M_SArg.Num

		sInsert.Clear()
		' For database class 1 the memory-row INSERTs are collected in one Begin ... End; block
		' and run together at the end.
		If M_iClasseBD = 1 Then sInsert.Append("Begin ")

		' Bases above 0 take their start from sDataConcUP, so a value that is not a date there
		' stops with a warning and result 0.
		If Val(iBaseMedia) > 0 And Not IsDate(sDataConcUP) Then
			iResAlfa = M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Função: CalcMedia")
			GoTo TrataErro_2
		End If

		' iNumMesesQuant becomes the divisor, and for bases 0 and 1 iMesFim sets the window
		' length, so a zero in either is rejected before any date work.
		If Val(iNumMesesQuant) = 0 Then
			iResAlfa = M_fMsgErro(1002, "Tentativa de divisão por zero!", crEnumTipoErro.crErro, "Função: CalcMedia")
			GoTo TrataErro_2
		End If
		If Val(iBaseMedia) < 2 And Val(iMesFim) = 0 Then
			iResAlfa = M_fMsgErro(1002, "Tentativa de divisão por zero!", crEnumTipoErro.crErro, "Função: CalcMedia")
			GoTo TrataErro_2
		End If

		' Competences are yyyyMM integers built from the year and the zero-padded month, so they
		' compare in calendar order; iCompFinan keeps the payroll's own month so it can be
		' recognised later.
		dDtAtu = oDll.CR_fExtendCompetencia(CStr(FPG.CompetOriginal))
		iCompFinan = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))
		' With iMedAte = 0 the window ends at the month before the payroll competence; with 1 it
		' includes the current month, whose value is added through dValorAcum.
		If Val(iMedAte) = 0 Then
			dDtAtu = DateAdd("m", -1, dDtAtu)
		End If
		iCompAte = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))
		iNumMeses = Val(iNumMesesQuant)

		Select Case Val(iBaseMedia)
			Case 0				'Meses
				If M_CSTGLB = "CST0116" Then
					' The window covers iMesFim months up to the end month: iMesFim = 12 moves the
					' start back 11 months, which gives 12 competences inclusive. CST0116 anchors
					' the end at sDataConcUP instead.
					sDtAlt = DateAdd("m", (iMesFim * -1) + 1, sDataConcUP)
					iCompAte = CInt(Year(CDate(sDataConcUP)) & Format6(Month(CDate(sDataConcUP)), "0#", 0, 0))
				Else
					sDtAlt = DateAdd("m", (iMesFim * -1) + 1, dDtAtu)
				End If

				iCompIni = CInt(Year(CDate(sDtAlt)) & Format6(Month(CDate(sDtAlt)), "0#", 0, 0))

				' Trata questao de datas < admissao
				If iTrataAdm = 1 _
				  AndAlso CInt(Year(CDate(PES.dtAdmissao)) & Format6(Month(CDate(PES.dtAdmissao)), "0#", 0, 0)) >= iCompIni Then
					' When admission falls inside the window, the start moves to admission. If
					' fewer than 15 days of that month remained (last day minus admission day plus
					' one), the next month is used instead: admission on day 20 of a 30-day month
					' leaves 11 days.
					If CShort(oDll.CR_fUltimoDiaMes(CShort(Month(CDate(PES.dtAdmissao))), CShort(Year(CDate(PES.dtAdmissao)))) - Day(CDate(PES.dtAdmissao)) + 1) < 15 Then
						dDt = CStr(DateAdd("m", 1, PES.dtAdmissao))
					Else
						dDt = CStr(PES.dtAdmissao)
					End If

					iCompIni = CInt(Year(CDate(dDt)) & Format6(Month(CDate(dDt)), "0#", 0, 0))
					' Type 0 divides by every month from the new start to the end inclusive; types
					' 2 and 3 only cap the requested count at that number.
					iQtdCorr = CShort(DateDiff("m", dDt, dDtAtu))
					If iTipoMedia = 0 Then
						iNumMeses = iQtdCorr + 1
					ElseIf iTipoMedia = 2 Or iTipoMedia = 3 Then
						If iNumMeses > (iQtdCorr + 1) Then
							iNumMeses = iQtdCorr + 1
						End If
					End If
				End If

			Case 1			'Dias
				' Base 1 starts in the month of sDataConcUP; a start after the end month leaves
				' nothing to average, so the result is 0.
				dDt = sDataConcUP
				iCompIni = CInt(Year(CDate(dDt)) & Format6(Month(CDate(dDt)), "0#", 0, 0))
				If iCompIni > iCompAte Then
					f0029 = 0
					GoTo GeraVtExit
				End If
				' If iMesFim months from the start run past the end month, type 0 drops the excess
				' months from its divisor; otherwise the end is pulled back to that month.
				sDtAlt = DateAdd("m", (iMesFim - 1), sDataConcUP)
				If CInt(Year(CDate(sDtAlt)) & Format6(Month(CDate(sDtAlt)), "0#", 0, 0)) > iCompAte Then
					If iTipoMedia = 0 Then
						iQtdCorr = CShort(DateDiff("m", dDtAtu, sDtAlt))
						iNumMeses = iNumMeses - iQtdCorr
						sDtAlt = dDtAtu
					End If
				Else
					'Ajusta data final da media para o mes do de term. da alteracao
					dDtAtu = sDtAlt
					iCompAte = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))
				End If

				'Trata questao de datas < admissao
				If iTrataAdm = 1 _
				  AndAlso CInt(Year(CDate(PES.dtAdmissao)) & Format6(Month(CDate(PES.dtAdmissao)), "0#", 0, 0)) >= iCompIni Then
					' Same 15-day admission rule as base 0. The old start is kept in sDtAlt so
					' type 0 can subtract the months before admission, while types 2 and 3 divide
					' by the months from admission to the end.
					iMesZer = CShort(oDll.CR_fUltimoDiaMes(CShort(Month(CDate(PES.dtAdmissao))), CShort(Year(CDate(PES.dtAdmissao)))) - Day(CDate(PES.dtAdmissao)) + 1)
					sDtAlt = dDt
					If iMesZer < 15 Then
						dDt = CStr(DateAdd("m", 1, PES.dtAdmissao))
					Else
						dDt = CStr(PES.dtAdmissao)
					End If
					iCompIni = CInt(Year(CDate(dDt)) & Format6(Month(CDate(dDt)), "0#", 0, 0))
					If iTipoMedia = 0 Then
						iQtdCorr = CShort(DateDiff("m", sDtAlt, dDt))
						iNumMeses = iNumMeses - iQtdCorr
					ElseIf iTipoMedia = 2 Or iTipoMedia = 3 Then
						iQtdCorr = CShort(DateDiff("m", dDt, dDtAtu) + 1)
						iNumMeses = iQtdCorr
					End If
				End If
		End Select

		' A requested count of 1 always divides by 1; otherwise a count that fell to zero or below
		' returns 0 instead of dividing.
		If Val(iNumMesesQuant) = 1 Then
			iNumMeses = iNumMesesQuant
		Else
			If iNumMeses <= 0 Then
				f0029 = 0
				GoTo GeraVtExit
			End If
		End If

		' A non-empty index code makes each monthly value be corrected by that index.
		If (Len(sCodInd) > 0) Then
			bContSusp = True
		Else
			bContSusp = False
10980:
		End If

		bTava = False
		' Bases 2 and 4 read the person's latest acquisition period first.
		If Val(iBaseMedia) = 2 Or Val(iBaseMedia) = 4 Then
			sSql.Clear()
			sSql.Append("SELECT hfaInicPerAquisitivo, hfaFimPerAquisitivo FROM HIST_FERIAS_AQS")
			sSql.Append(" WHERE hfaCodPessoa=" & PES.lCodPess)
			sSql.Append(" ORDER BY hfaInicPerAquisitivo DESC")
			rs = goCnxA.Execute(sSql.ToString, , 0)
			' Tem historico?
			If Not rs.EOF Then
				' bTava marks a period that starts at sDataConcUP but does not end one year less a
				' day later. rs stays on this row because base 2 reads its end date below.
				If (DateAdd("d", -1, DateAdd("yyyy", 1, rs.Fields("hfaInicPerAquisitivo").Value)) <> rs.Fields("hfaFimPerAquisitivo").Value _
					And CDate(sDataConcUP) = rs.Fields("hfaInicPerAquisitivo").Value) Then
					bTava = True
				End If
			End If
			' A shortened period makes base 4 fall back to the twelfths rule of base 2.
			If bTava And Val(iBaseMedia) = 4 Then
				iBaseMedia = 2
			End If
		End If

		Select Case Val(iBaseMedia)
			Case 2		 '12avos de ferias (30 dias)
				iCompIni = CInt(Year(CDate(sDataConcUP)) & Format6(Month(CDate(sDataConcUP)), "0#", 0, 0))

				If bTava Then
					' Window ends the month before the shortened period's end, and the divisor is
					' capped at the months it spans.
					iQtdCorr = CShort(DateDiff("m", sDataConcUP, rs.Fields("hfaFimPerAquisitivo").Value))
					dDt = CStr(DateAdd("m", -1, rs.Fields("hfaFimPerAquisitivo").Value))
					iCompAte = CInt(Year(CDate(dDt)) & Format6(Month(CDate(dDt)), "0#", 0, 0))
					If iQtdCorr < iNumMeses Then
						iNumMeses = iQtdCorr
					End If
				Else
10995:
					' Fewer than 12 inclusive months means the year is still running: the window
					' ends at the end month and, except for type 1, the divisor is capped.
					iQtdCorr = CShort(DateDiff("m", sDataConcUP, dDtAtu) + 1)
					If iQtdCorr < 12 Then
						If iQtdCorr < iNumMeses AndAlso iTipoMedia <> 1 Then
							iNumMeses = iQtdCorr
						End If
						iCompAte = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))
					ElseIf M_f77VerifSuspContr(PES.lCodPess, sDataConcUP, CStr(DateAdd("m", -1, DateAdd("yyyy", 1, sDataConcUP)))) = 1 Then
						sDtImpPr = M_f77DeterFimPerAqs(PES.lCodPess, PES.dtIniAqs, CStr(FER.dtFimAqs))
						dDt = sDtImpPr
						iCompAte = CInt(Year(CDate(dDt)) & Format6(Month(CDate(dDt)), "0#", 0, 0))
						sDtInicCont = CStr(DateAdd("d", 1, sDtImpPr))
					Else
						dDt = CStr(DateAdd("yyyy", 1, sDataConcUP))
						dDt = CStr(DateAdd("m", -1, dDt))
						iCompAte = CInt(Year(CDate(dDt)) & Format6(Month(CDate(dDt)), "0#", 0, 0))
					End If
				End If

			Case 3
				' Base 3 works only when BRD(31) is non-zero.
				If BRD(31).Num = 0 Then
					f0029 = 0
					GoTo GeraVtExit
				End If
11080:
				If M_CSTGLB = "CST0095" Or M_CSTGLB = "CST0218" Or M_CSTGLB = "CST0273" Then
11085:
					If IsDate6(M_dtPerAqsProporcional) Then
11090:
						sDataConcUP = CStr(M_dtPerAqsProporcional)
					End If
				End If

				If Trim(sDtInicCont) <> "" Then
					sDataConcUP = sDtInicCont
				End If

				' Inclusive month count; with BRD(44) = 1 and iMedAte = 0 one more month is
				' counted.
				iQtdCorr = CShort(DateDiff("m", sDataConcUP, dDtAtu) + 1)
				If BRD(44).Num = 1 AndAlso Val(iMedAte) = 0 Then
					iQtdCorr = iQtdCorr + 1
				End If
				If iQtdCorr < 0 Then
					f0029 = 0
					GoTo GeraVtExit
				End If

				' iAcM is the number of elapsed years, and CShort rounds halves to even, so both
				' 18 and 30 months give 2. With 24 months, iMedAte non-zero and BRD(41) = 0, the
				' first test sees 2*12 = 24 and lowers iAcM to 1, so the window starts one year
				' after sDataConcUP.
				iAcM = CShort(iQtdCorr / 12)
				If (iAcM * 12 = iQtdCorr And Val(iMedAte) <> 0 And BRD(41).Num = 0) Or _
				  (iAcM * 12 + 1 = iQtdCorr And Val(iMedAte) <> 0 And BRD(44).Num = 0 And BRD(41).Num = 0) Then
					iAcM = iAcM - 1
				Else
					If iAcM * 12 >= iQtdCorr And BRD(41).Num = 0 And BRD(44).Num = 1 And Val(iMedAte) = 0 Then
						iAcM = iAcM - 1
					ElseIf iAcM * 12 >= iQtdCorr And BRD(41).Num = 0 And BRD(44).Num = 0 And Val(iMedAte) = 0 Then
						iAcM = iAcM - 1
					ElseIf iAcM * 12 >= iQtdCorr And iAcM >= 2 And BRD(41).Num <> 0 And BRD(44).Num = 0 Then
						iAcM = iAcM - 1
					End If
11170:
				End If

				' dDt is the anniversary of sDataConcUP that opens the current acquisition year,
				' and the window runs from there to the end month.
				If iAcM > 0 Then
					dDt = CStr(DateAdd("yyyy", iAcM, sDataConcUP))
				Else
					dDt = sDataConcUP
				End If
				iQtdCorr = CShort(DateDiff("m", dDt, dDtAtu))
				If iQtdCorr < 0 Then
					If iAcM > 0 Then
						dDt = CStr(DateAdd("yyyy", iAcM, sDataConcUP))
					Else
						dDt = sDataConcUP
					End If
					iQtdCorr = CShort(DateDiff("m", dDt, dDtAtu))
				End If
				If iTipoMedia = 0 Then
					iNumMeses = iQtdCorr + 1
				ElseIf iTipoMedia = 2 Or iTipoMedia = 3 Then
					If iNumMeses > iQtdCorr + 1 Then
						iNumMeses = iQtdCorr + 1
					End If
				End If

				If iNumMeses <= 0 Then
					f0029 = 0
					GoTo GeraVtExit
				End If

				iCompIni = CInt(Year(CDate(dDt)) & Format6(Month(CDate(dDt)), "0#", 0, 0))

			Case 4 ' 12avos de ferias (Dias uteis ano)
				' Base 4 needs BRD(41) non-zero. bCalcEstagio will mark windows made of the
				' M_vtCompPAIni/M_vtCompPAFim periods instead of one range.
				bCalcEstagio = False
				If BRD(41).Num = 0 Then
					f0029 = 0
					GoTo GeraVtExit
				End If

				' Inclusive months, turned into years by CShort when BRD(31) is non-zero; zero
				' units gives result 0.
				iAcM = CShort(DateDiff("m", sDataConcUP, dDtAtu) + 1)
				If BRD(44).Num = 1 AndAlso Val(iMedAte) = 0 AndAlso BRD(31).Num <> 0 Then
					iAcM = iAcM + 1
				End If
				If iAcM < 0 Then
					f0029 = 0
					GoTo GeraVtExit
				End If
				If BRD(31).Num <> 0 Then
					iAcM = CShort(iAcM / 12)
				End If
				If iAcM = 0 Then
					f0029 = 0
					GoTo GeraVtExit
				End If
				iCompIni = CInt(Year(CDate(sDataConcUP)) & Format6(Month(CDate(sDataConcUP)), "0#", 0, 0))

				If BRD(31).Num <> 0 Then
					' With lost-vacation deduction on payroll type TPFLH_RES or 4, the divisor is
					' 12 for each period listed from index 1, so two periods give 24.
					If M_DeducPAFeriasPerdido And UBound(M_vtCompPAIni) > 0 And (FPG.TipoFolha = TPFLH_RES Or FPG.TipoFolha = 4) Then
						iAcM = 0
						For iTra1 = 1 To UBound(M_vtCompPAIni)
							iAcM = iAcM + 12
						Next
						If iTipoMedia <> 1 Then
							iNumMeses = iAcM
						End If
						bCalcEstagio = True
					Else
						' Otherwise the window is iAcM years from sDataConcUP, ending the month
						' before the last anniversary and divided by 12 per year; a suspension
						' moves the end to M_f77DeterFimPerAqs.
						dDtAtu = CStr(DateAdd("yyyy", iAcM, sDataConcUP))
						If iTipoMedia <> 1 Then
							iNumMeses = 12 * iAcM
						End If
						dDtAtu = CStr(DateAdd("m", -1, dDtAtu))
						iCompAte = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))

						If M_f77VerifSuspContr(PES.lCodPess, sDataConcUP, dDtAtu) = 1 Then
							sDtImpPr = M_f77DeterFimPerAqs(PES.lCodPess, sDataConcUP, dDtAtu)
							dDtAtu = sDtImpPr
							iCompAte = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))
						End If
					End If
				ElseIf M_DeducPAFeriasPerdido And UBound(M_vtCompPAIni) > 0 And (FPG.TipoFolha = TPFLH_RES Or FPG.TipoFolha = 4) Then
					iAcM = 0
					For iTra1 = 1 To UBound(M_vtCompPAIni)
						iAcM = iAcM + 12
					Next
					If iTipoMedia <> 1 Then
						iNumMeses = iAcM
					End If
					bCalcEstagio = True
				Else
					' When BRD(31) is zero, iAcM stays a month count, so the window is iAcM months
					' and the divisor is iAcM.
					dDtAtu = CStr(DateAdd("m", iAcM, sDataConcUP))
					If iTipoMedia <> 1 Then
						iNumMeses = iAcM
					End If
					dDtAtu = CStr(DateAdd("m", -1, dDtAtu))
					iCompAte = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))

					If M_f77VerifSuspContr(PES.lCodPess, sDataConcUP, dDtAtu) = 1 Then
						sDtImpPr = M_f77DeterFimPerAqs(PES.lCodPess, sDataConcUP, dDtAtu)
						dDtAtu = sDtImpPr
						iCompAte = CInt(Year(CDate(dDtAtu)) & Format6(Month(CDate(dDtAtu)), "0#", 0, 0))
					End If
				End If
		End Select

		dValorAcum = 0

		' When the window ends at the payroll month and iMedAte = 1, the item's current value from
		' BRB (reference or amount, chosen by iIndUnid) is carried in dValorAcum, unless BRD(39)
		' is 4.
		If Val(iMedAte) = 1 And iCompAte = iCompFinan Then
			If BRD(39).Num <> 4 Then
				dValorAcum = BRB(Val(iCodRubrica)).Campo(Val(iIndUnid))
			Else
				dValorAcum = 0
			End If
		Else
			dValorAcum = 0
		End If

		bAchou = True

		' BRTot is used only if the window lies strictly inside the loaded range, that is, it
		' starts after iI3 and ends before iI4; for lost-vacation windows every period is checked.
		iI3 = CInt(Year(M_dRTotDtInic) & Format6(Month(M_dRTotDtInic), "0#", 0, 0))
		iI4 = CInt(Year(M_dRTotDtFim) & Format6(Month(M_dRTotDtFim), "0#", 0, 0))

		If Val(iBaseMedia) = 4 And M_DeducPAFeriasPerdido And bCalcEstagio Then
			For iTra1 = 1 To UBound(M_vtCompPAIni)
				If M_vtCompPAIni(iTra1) <= iI3 Or M_vtCompPAFim(iTra1) >= iI4 Then
					bAchou = False
				End If
			Next
		ElseIf iCompIni <= iI3 Or iCompAte >= iI4 Then
			bAchou = False
		End If
		' Ranking by value (types 2 and 3) and the index lookup for each month both need the
		' database query.
		If iTipoMedia = 2 Or iTipoMedia = 3 Then
			bAchou = False
		End If
		If bContSusp Then bAchou = False

		If bAchou Then
			GoTo ConsultaTotais
		End If

		bGerouVT = False
		' Type 3 averages a group: the item codes in group F_GrpRubCalcMedia whose subgroup is
		' this item form an IN list, and an empty group yields "0" so the list is never empty.
		If iTipoMedia = 3 Then
			sSql.Clear()
			sSql.Append("SELECT grrCodigoRubrica FROM GRUPAMENTO_RUBRICA, GRUPAMENTO")
			sSql.Append(" WHERE grrCodEmpresa='000'")
			sSql.Append(" AND grrCodGrupo=" & F_GrpRubCalcMedia)
			sSql.Append(" AND grrCodSubGrupo=" & iCodRubrica)
			sSql.Append(" AND gsgCodEmpresa=grrCodEmpresa")
			sSql.Append(" AND gsgCodGrupo=grrCodGrupo")
			sSql.Append(" AND gsgCodSubGrupo = grrCodSubGrupo")

			rsVT = goCnxA.Execute(sSql.ToString, , 0)
			sItensVT = ""
			Dim fldRs As Field = rsVT.Fields(0)

			If Not rsVT.EOF Then
				Do Until rsVT.EOF
					If sItensVT = "" Then
						sItensVT = fldRs.Value
					Else
						sItensVT = sItensVT & "," & fldRs.Value
					End If
					rsVT.MoveNext()
				Loop
			Else
				sItensVT = "0"
			End If
		End If

		sSql.Clear()
		' One row per competence with summed reference and amount; the range is either the periods
		' joined by OR inside one parenthesis or iCompIni to iCompAte.
		sSql.Append("SELECT finDataCompet, sum(finValorReferencia) AS VR, sum(finValorMonetario) AS VM")
		sSql.Append(" FROM FICHAFINANC_DETALHE ")
		sSql.Append(" WHERE finCodPessoa=" & PES.lCodPess)

		If Val(iBaseMedia) = 4 And M_DeducPAFeriasPerdido And bCalcEstagio Then
			For iTra1 = 1 To UBound(M_vtCompPAIni)
				If iTra1 = 1 Then
					sSql.Append(" AND ((finDataCompet >= " & M_vtCompPAIni(iTra1))
					sSql.Append(" AND finDataCompet <= " & M_vtCompPAFim(iTra1) & ")")
				Else
					sSql.Append(" OR (finDataCompet >= " & M_vtCompPAIni(iTra1))
					sSql.Append(" AND finDataCompet <= " & M_vtCompPAFim(iTra1) & ")")
				End If
			Next
			If UBound(M_vtCompPAIni) > 0 Then
				sSql.Append(")")
			End If
		Else
			sSql.Append(" AND finDataCompet >= " & iCompIni)
			sSql.Append(" AND finDataCompet <= " & iCompAte)
		End If

		' Classificacao pode mudar!
		If iTipoMedia = 3 Then
			sSql.Append(" AND finCodigoRubrica IN (" & sItensVT & ")")
		Else
			sSql.Append(" AND finCodigoRubrica=" & iCodRubrica)
		End If
		sSql.Append(" GROUP BY finDataCompet")

		' Classificacao pode mudar!
		If iTipoMedia = 2 Or iTipoMedia = 3 Then
			' Types 2 and 3 sort months by the chosen column, largest first, so the loop can keep
			' the top iNumMeses.
			If iIndUnid = 0 Then
				sSql.Append(" ORDER BY sum(finValorReferencia) DESC")
			Else
				sSql.Append(" ORDER BY sum(finValorMonetario) DESC")
			End If
		End If

		dValorMedia = 0
		oRST = goCnxA.Execute(sSql.ToString, , 0)

		fldCompet = oRST.Fields(0)
		fldVlrRef = oRST.Fields(1)
		fldVlrMon = oRST.Fields(2)

		' With no rows, type 3 still writes a zero row for each month, stepping yyyyMM by hand
		' (month 12 rolls to month 1 of the next year). The totals section's database branch then
		' sets the result.
		If oRST.EOF Then
			If iTipoMedia = 3 Then
				iRegParcIni = iCompIni
				Do
					dValorInic = 0
					dValorCorr = 0
					iI1 = iRegParcIni
					Stck_From.Push(1)
					GoTo Gera_VT	'ir para: gerar regitros de vale transporte
Gera_VT_ReTorn1:
					iAnoParc = CShort(Val(Left(CStr(iRegParcIni), 4)))
					iMesParc = CShort(Val(Right(CStr(iRegParcIni), 2)))
					iMesParc = iMesParc + 1
					If iMesParc = 13 Then
						iAnoParc = iAnoParc + 1
						iMesParc = 1
					End If
					iRegParcIni = CInt(Format6(iAnoParc, "000#", 0, 0) & Format6(iMesParc, "0#", 0, 0))
				Loop While iRegParcIni <= iCompAte
			End If
			f0029 = 0
			GoTo ConsultaTotais
		End If

		iTra = 0
		sComp = ""

		' sComp lists each competence returned, so months with no rows can be found after the
		' loop.
		While Not oRST.EOF
			If sComp = "" Then
				sComp = sComp & fldCompet.Value
			Else
				sComp = sComp & "," & fldCompet.Value
			End If

			dValorDec = 1
			iI2 = 1
			iI5 = 1

			If bContSusp Then
				' The index is looked up for the first day of the month, written day/month/year.
				' Value times index times FatorMult over FatorDiv: 100, 1.5, 2 and 4 give 75. A
				' missing index stops with result 0.
				iAcM = CShort(Val(Left(fldCompet.Value, 4)))
				iMes = CShort(Val(Right(fldCompet.Value, 2)))
				dDt = ("01" & "/" & CStr(iMes) & "/" & CStr(iAcM))

				sCodMoeda = "ifaDtInicVigencia =" & oDll.CR_FormatData(dDt, M_iClasseBD)

				If M_fBuscaMoeda(sCodInd, sCodMoeda) Then
					dValorDec = M_IE.Valor
					iI2 = M_IE.FatorMult
					iI5 = M_IE.FatorDiv
				Else
					Erro.Status = True
					Erro.Codigo = 0
					Erro.Descricao = "Código de moeda inexistente! (" & sCodInd & "-" & sCodMoeda & ")"
					Erro.Tipo = crEnumTipoErro.crErro
					GoTo TrataErro_2
				End If
			End If

			If iIndUnid = 0 Then
				dValorInic = oDll.CR_fFormataValor(fldVlrRef.Value)
			Else
				dValorInic = oDll.CR_fFormataValor(fldVlrMon.Value)
			End If

			dValorCorr = dValorInic * dValorDec * iI2 / iI5

			' The carried current-month value is added to that month's row once and then cleared,
			' so the final sum does not count it twice.
			If Val(iMedAte) = 1 And iCompAte = iCompFinan And fldCompet.Value = iCompFinan AndAlso dValorAcum > 0 Then
				dValorCorr = dValorCorr + dValorAcum
				dValorInic = dValorCorr
				dValorAcum = 0
			End If

			dValorMedia = dValorMedia + dValorCorr

12405:
			' Type 3 writes its own memory row after deciding whether the month counts.
			If iTipoMedia = 3 Then
				GoTo TrataRS
			End If

12410:
			If Val(iCodFaix) = 1 Then
				iI1 = CInt(fldCompet.Value)
12420:
				Stck_From.Push(2)
				GoTo Gera_VT
Gera_VT_ReTorn2:
12425:
			End If

12430:
TrataRS:
12435:
			' Type 2 stops after iNumMeses rows, and the descending order means it keeps the
			' highest months.
			If iTipoMedia = 2 Then
12440:
				iTra = iTra + 1
				If iTra >= iNumMeses Then
					Exit While
				End If
12460:
			End If
12465:
			' Type 3 reads every row: the first iNumMeses are kept, and later ones are taken back
			' out of the sum but still recorded with initial value 0.
			If iTipoMedia = 3 Then
12470:
				If iTra < iNumMeses Then
12475:
					iTra = iTra + 1
12480:
				Else
12485:
					dValorMedia = dValorMedia - dValorCorr
12490:
					dValorInic = 0
12495:
				End If

12500:
				'registro vale transporte
				If Val(iCodFaix) = 1 Then
12505:
					iI1 = CInt(fldCompet.Value)
12510:
					Stck_From.Push(3)
					GoTo Gera_VT
Gera_VT_ReTorn3:
12515:
				End If
12520:
			End If

12525:
			oRST.MoveNext()
12530:
			System.Windows.Forms.Application.DoEvents()
		End While

		' Type 3 writes a zero row for each window month whose yyyyMM is missing from sComp.
		If iTipoMedia = 3 AndAlso sComp <> "" Then
			aComp = Split6(sComp, ",", -1, CompareMethod.Binary)

			iRegParcIni = iCompIni
			Do
				bClassif = False
				For iTra1 = 0 To UBound(aComp)
12575:
					If iRegParcIni = CDbl(aComp(iTra1)) Then
12580:
						bClassif = True
					End If
				Next

				If Not bClassif Then
					dValorInic = 0
					dValorCorr = 0
					iI1 = iRegParcIni
					Stck_From.Push(4)
					GoTo Gera_VT	'ir para: gerar regitros de vale transporte
				End If
Gera_VT_ReTorn4:
				iAnoParc = CShort(Val(Left(CStr(iRegParcIni), 4)))
				iMesParc = CShort(Val(Right(CStr(iRegParcIni), 2)))
				iMesParc = iMesParc + 1
				If iMesParc = 13 Then
					iAnoParc = iAnoParc + 1
					iMesParc = 1
				End If
				iRegParcIni = CInt(Format6(iAnoParc, "000#", 0, 0) & Format6(iMesParc, "0#", 0, 0))
			Loop While iRegParcIni <= iCompAte
		End If

ConsultaTotais:
		' Walks BRTot from the item's EndTot through Link until -1. Consecutive entries of the
		' same month are summed in dValorInic, and each change of month adds the finished month
		' and writes its row.
		If bAchou Then
			bAchouAlt = True
			bTotAcm = False
			bGerouVT = False
			dValorMedia = 0
			dValorInic = 0
			iEndTot = BRB(iCodRubrica).EndTot

			Do While iEndTot <> -1

				iDataAcm = CInt(Year(BRTot(iEndTot).DataInic) & Format6(Month(BRTot(iEndTot).DataInic), "0#", 0, 0))

				' Skips entries outside the window. For the listed client codes a month inside any
				' period counts; otherwise only the span from the first start to the last end is
				' checked.
				bCalcMedia = True
				If Val(iBaseMedia) = 4 And M_DeducPAFeriasPerdido And bCalcEstagio Then
12755:
					If M_CSTGLB = "CST0095" Or M_CSTGLB = "CST0218" Or M_CSTGLB = "CST0273" Then
						bCalcMedia = False
						For iTra1 = 1 To UBound(M_vtCompPAIni)
							If iDataAcm >= M_vtCompPAIni(iTra1) And iDataAcm <= M_vtCompPAFim(iTra1) Then
								bCalcMedia = True
							Else
								If Not bCalcMedia Then
									bCalcMedia = False
								End If
							End If
						Next
					ElseIf iDataAcm < M_vtCompPAIni(1) Or iDataAcm > M_vtCompPAFim(UBound(M_vtCompPAIni)) Then
						' Registros estao classificados por competencia (inversamente)
						bCalcMedia = False
					End If
				ElseIf iDataAcm < iCompIni Or iDataAcm > iCompAte Then
					' Registros estao classificados por competencia (inversamente)
					bCalcMedia = False
				End If

				If bCalcMedia Then
					If bAchouAlt Then
						iCompAnt = iDataAcm
						bAchouAlt = False
						dValorInic = 0
						dValorMedia = 0
					End If

					If iDataAcm = iCompAnt Then
						If Val(iIndUnid) = 0 Then
							dValorInic = dValorInic + BRTot(iEndTot).Ref
						Else
							dValorInic = dValorInic + BRTot(iEndTot).Vlr
						End If
						bTotAcm = True
					Else
						dValorCorr = dValorInic
						If Val(iMedAte) = 1 And iCompAnt = iCompFinan AndAlso dValorAcum > 0 Then
							dValorCorr = dValorCorr + dValorAcum
							dValorInic = dValorCorr
							dValorAcum = 0
						End If
						dValorMedia = dValorMedia + dValorCorr
						'registro vale transporte
						If Val(iCodFaix) = 1 Then
							iI1 = iCompAnt
12985:
							Stck_From.Push(5)
							GoTo Gera_VT
Gera_VT_ReTorn5:
12990:
						End If
						bTotAcm = False
						iCompAnt = iDataAcm
						dValorInic = 0
						If Val(iIndUnid) = 0 Then
							dValorInic = dValorInic + BRTot(iEndTot).Ref
						Else
							dValorInic = dValorInic + BRTot(iEndTot).Vlr
						End If
						bTotAcm = True
					End If
				End If
				iEndTot = BRTot(iEndTot).Link
			Loop

			' Calcula valor para o ultimo mes acumulado.
			If bTotAcm Then
				' The loop closes a group only when the month changes, so the last group is closed
				' here.
				dValorCorr = dValorInic
				If Val(iMedAte) = 1 And iCompAnt = iCompFinan AndAlso dValorAcum > 0 Then
					dValorCorr = dValorCorr + dValorAcum
					dValorInic = dValorCorr
					dValorAcum = 0
				End If
				dValorMedia = dValorMedia + dValorCorr
				'registro vale transporte
				If Val(iCodFaix) = 1 Then
					iI1 = iCompAnt
13120:
					Stck_From.Push(6)
					GoTo Gera_VT
Gera_VT_ReTorn6:
13125:
				End If
			End If

			' A value still in dValorAcum means the current month had no entry, so it gets its own
			' row and is added in the division.
			If dValorAcum > 0 Then
				If Val(iCodFaix) = 1 Then
					dValorInic = dValorAcum
					dValorCorr = dValorAcum
					iI1 = iCompFinan
13160:
					Stck_From.Push(7)
					GoTo Gera_VT
Gera_VT_ReTorn7:
13165:
				End If
			End If

			' Batched INSERTs (classes other than 0 and 4) run once, here; class 1 closes its
			' Begin block first.
			If bGerouVT Then
				If M_iClasseBD = 1 Then
					sInsert.Append("End;")
				End If

				If M_iClasseBD <> 0 And M_iClasseBD <> 4 Then
					goCnxA.Execute(sInsert.ToString)
					sInsert.Clear()
				End If
			End If

			If iNumMeses = 0 Then
				f0029 = 0
			Else
				' Sum of the monthly values plus any uncounted current-month value, divided by
				' iNumMeses.
				f0029 = (dValorMedia + dValorAcum) / iNumMeses
			End If

			GoTo GeraVtExit
		Else
			If dValorAcum > 0 Then
				If Val(iCodFaix) = 1 Then
					dValorInic = dValorAcum
					dValorCorr = dValorAcum
					iI1 = iCompFinan
13280:
					Stck_From.Push(8)
					GoTo Gera_VT
Gera_VT_ReTorn8:
13285:
				End If
			End If

			If bGerouVT Then
				If M_iClasseBD = 1 Then
					sInsert.Append("End;")
				End If

				If M_iClasseBD <> 0 And M_iClasseBD <> 4 Then
					goCnxA.Execute(sInsert.ToString)
				End If
			End If

			If iNumMeses = 0 Then
				f0029 = 0
			Else
				f0029 = (dValorMedia + dValorAcum) / iNumMeses
			End If
		End If

GeraVtExit:
		' Closes whichever recordsets were opened; reached from the normal end and from both error
		' handlers.
		If Not (oRST Is Nothing) Then
			oRST.Close()
		End If
		oRST = Nothing
		If Not (rs Is Nothing) Then
			rs.Close()
		End If
		rs = Nothing
		If Not (rsVT Is Nothing) Then
			rsVT.Close()
		End If
		rsVT = Nothing
		Exit Function

		' Tratamento de erros
TrataErro:
		' Reports the error number, description and Erl position, sets M_fMaqRTErro and resumes at
		' cleanup; TrataErro_2 also forces the result to 0.
		iResAlfa = M_fMsgErro(Err.Number, Err.Description,
							  crEnumTipoErro.crNenhum, "Função: CalcMédia " & "Lin.: " & Erl())
		M_fMaqRTErro = True
		Resume GeraVtExit
TrataErro_2:
		f0029 = 0
		M_fMaqRTErro = True
		GoTo GeraVtExit

		'gerar regitros de vale transporte
Gera_VT:
		' Each caller pushes its return id (1–8) on Stck_From and jumps here; after one
		' MEMORIA_CALCULO row is written for month iI1, the id is popped and control jumps back.
		If M_iClasseBD = 0 Or M_iClasseBD = 4 Then
			sInsert.Append("INSERT INTO MEMORIA_CALCULO VALUES (")
		Else
			sInsert.Append("INSERT INTO MEMORIA_CALCULO VALUES (")
		End If
		sInsert.Append(PES.lCodPess & ",")
		sInsert.Append("'" & Replace(FPG.CodFolhaApr, "'", "''") & "',")
		sInsert.Append("'" & Replace(FPG.CodFolha, "'", "''") & "',")
		sInsert.Append(FPG.Competencia & ",")
		sInsert.Append(oDll.CR_FormatDataEdit(CStr(M_dDtIniVig), M_iClasseBD, "") & ",")
		sInsert.Append(oDll.CR_FormatDataEdit(CStr(M_dDtFimVig), M_iClasseBD, "") & ",")
		sInsert.Append(FPG.FolhaComplem & ",")
		sInsert.Append(BRD(56).Num & ",")
		sInsert.Append(Val(iCodRubrica) & ",")
		sInsert.Append(iI1 & ",")
		If Val(iIndUnid) = 0 Then
			sInsert.Append(oDll.CR_DesformatVlr(CStr(iNumMeses)) & ",")
		Else
			' The months count is raised by 10000 when the amount rather than the reference is
			' averaged.
			sInsert.Append(oDll.CR_DesformatVlr(CStr(iNumMeses + 10000)) & ",")
		End If
		sInsert.Append(oDll.CR_DesformatVlr(CStr(dValorInic)) & ",")
		sInsert.Append(oDll.CR_DesformatVlr(CStr(dValorCorr)) & ")")

		' Classes 0 and 4 run each INSERT at once; the others append ";" and wait for the batch,
		' and bGerouVT notes that rows are pending.
		If M_iClasseBD = 0 Or M_iClasseBD = 4 Then
			goCnxA.Execute(sInsert.ToString)
			sInsert.Clear()
		Else
			sInsert.Append(";")
		End If
		bGerouVT = True
		' An empty return stack raises error 3, which goes to TrataErro.
		If Stck_From.Count = 0 Then
			Err.Raise(3)
		End If
		Select Case Stck_From.Pop
			Case 1
				GoTo Gera_VT_ReTorn1
			Case 2
				GoTo Gera_VT_ReTorn2
			Case 3
				GoTo Gera_VT_ReTorn3
			Case 4
				GoTo Gera_VT_ReTorn4
			Case 5
				GoTo Gera_VT_ReTorn5
			Case 6
				GoTo Gera_VT_ReTorn6
			Case 7
				GoTo Gera_VT_ReTorn7
			Case 8
				GoTo Gera_VT_ReTorn8
		End Select

	End Function

End Module
