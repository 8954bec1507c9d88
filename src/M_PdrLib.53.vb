' Writes the pending leave-premium acquisition periods for a person whose contract is ending,
' adding one row to HIST_LIC_PREMIO_GOZO and one to PROGRAMACAO_LIC_PREMIO for each yearly period.
' It works on module-level state: PES for the person, RSC for the termination dates, FPG for the
' company, goCnxA for the connection and oDll for formatting, and it does nothing unless
' RSC.DtPagto is a date. With no stored programming rows, the periods start at
' fBuscaInicioPerAqsLP. Otherwise they start at fEnquadraPeriodoLP, and a cursor over the stored
' rows moves one row per period, so rows are written only once the cursor is past the last stored
' row. Each period is stretched by any paid absence that fRetornaAfastRemuneradoLP reports, and it
' earns half a day for each counted month up to RSC.dtFimAvi.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Text
Partial Module M_PdrLib

	'---------------------------------------------------------------------------------------
	' gravo as programações de licença prêmio baseadas no período aquisitivo a vencer
	'---------------------------------------------------------------------------------------
	Private Sub sGravaLPPendentes()
		Dim dNumDiasT As Double
		On Error GoTo Trata_Erro
		Dim lIndice As Short
		Dim RSct As Recordset
        Dim dDtIniPer2 As String = ""
        Dim dDtFimPer2 As String = ""
        Dim iNumDias As Short
        Dim I As Short
        Dim CkLP As Boolean
        Dim iNumDias2 As Double
        Dim iDiasAjusteBixSt As Short
        Dim sDtRetornoAux As String = ""
		Dim iNroMatr As Integer
		Dim objAFAST As TD_AFA_LP
		Dim iDiasAfastados As Short
        Dim iMesesAfastados As Short
        ' One builder is reused for every statement, and each new statement clears it first.
        Dim sSql As New System.Text.StringBuilder

		sSql.Append("SELECT plpInicPerAquisitivo, plpFimPerAquisitivo ")
		sSql.Append(" FROM PROGRAMACAO_LIC_PREMIO ")
		sSql.Append(" WHERE plpCodPessoa=" & PES.lCodPess)
		sSql.Append(" ORDER BY plpInicPerAquisitivo ASC")

		' Only EOF is read from this first query, and it picks the branch; the other branch closes
		' it and runs a new query.
		RSct = goCnxA.Execute(sSql.ToString, , 0)

		' Without a payment date there is no competence to record, so control goes straight to
		' cleanup.
		If IsDate(RSC.DtPagto) Then
			'vale qualquer data dentro do mês, vou pegar a última
			iNroMatr = CInt(Year(CDate(RSC.DtPagto)) & (VB.Right("0" & Month(CDate(RSC.DtPagto)), 2)))
			lIndice = 1

			If RSct.EOF Then

				' No stored rows exist, so the first period starts at the date returned for the
				' person.
				dDtIniPer2 = fBuscaInicioPerAqsLP(PES.lCodPess)

				' The Or lIndice < 6 keeps the loop going through at least five passes, but the
				' Exit While checks below stop it once a period reaches RSC.dtFimAvi.
				While CDate(dDtIniPer2) < CDate(RSC.dtFimAvi) Or lIndice < 6
					If lIndice = 1 Then
						' First period: one year less a day. For example, a start of 10/05/2020
						' gives an end of 09/05/2021.
						dDtFimPer2 = CStr(VB.DateAdd("d", -1, CDate(dDtIniPer2)))
						dDtFimPer2 = CStr(VB.DateAdd("yyyy", 1, CDate(dDtFimPer2)))
					Else
						' Later periods start the day after the previous end and again last one
						' year less a day.
						dDtIniPer2 = CStr(VB.DateAdd("d", 1, CDate(dDtFimPer2)))
						dDtFimPer2 = CStr(VB.DateAdd("d", -1, CDate(dDtIniPer2)))
						dDtFimPer2 = CStr(VB.DateAdd("yyyy", 1, CDate(dDtFimPer2)))
					End If

					' Looks for a paid absence that falls inside this period; the period is
					' lengthened only when DiasAfastados > 0.
					objAFAST = fRetornaAfastRemuneradoLP(PES.lCodPess, dDtIniPer2, dDtFimPer2)

					iDiasAjusteBixSt = 0
					iDiasAfastados = 0
					iMesesAfastados = 0

					' The days accrued before leaving (start to absence date) are subtracted from
					' 365 and added after the return date. For example, a start of 01/01/2021 and
					' an absence from 01/03/2021 to 01/06/2021 give 59 days and 3 months, so the
					' end becomes 01/06/2021 + 305 days.
					If objAFAST.DiasAfastados > 0 Then
						iDiasAfastados = VB.DateDiff("d", CDate(dDtIniPer2), CDate(objAFAST.DataAfastamento))
						iMesesAfastados = VB.DateDiff("m", CDate(objAFAST.DataAfastamento), CDate(objAFAST.DataRetorno))
						' Walks each absent month and adds a day for each February that has a
						' 29th, and for a return that falls on 29/02.
						For I = 0 To (iMesesAfastados - 1)
							sDtRetornoAux = CStr(VB.DateAdd("m", I, CDate(objAFAST.DataAfastamento)))
							' bissexto
							If VB.Month(CDate(sDtRetornoAux)) = 2 And I + 1 < iMesesAfastados Then
								' The "29/02/yyyy" string parses only in leap years, and only
								' under a day-first date format.
								If IsDate("29/02/" & CStr(VB.Year(CDate(sDtRetornoAux)))) Then
									iDiasAjusteBixSt = CShort(iDiasAjusteBixSt + 1)
								End If
							End If
							If I = iMesesAfastados - 1 And VB.Month(CDate(sDtRetornoAux)) = 2 Then
								If objAFAST.DataRetorno = "29/02/" & CStr(VB.Year(CDate(objAFAST.DataRetorno))) Then
									iDiasAjusteBixSt = CShort(iDiasAjusteBixSt + 1)
								End If
							End If
						Next
						'inclui os dias de afastamento mais o ajuste
						'de bissexto, se for o caso
						dDtFimPer2 = CStr(VB.DateAdd("d", 365 - iDiasAfastados - 1 + iDiasAjusteBixSt, CDate(objAFAST.DataRetorno)))
					End If

					' DateDiff "yyyy" counts calendar-year boundaries, not full years. For
					' example, an end of 31/12/2022 against 01/01/2023 gives 1, so the period
					' counts as a full 12 months.
					If VB.DateDiff("yyyy", CDate(dDtFimPer2), CDate(RSC.dtFimAvi)) > 0 Then
						iNumDias = 12
					Else
						' Counts whole months up to the notice end. For example, 10/05/2023 to
						' 05/11/2023 gives 6, which drops to 5 because the month is incomplete;
						' absence months are then subtracted, and the result is kept within 0..12.
						iNumDias = CShort(VB.DateDiff("m", CDate(dDtIniPer2), CDate(RSC.dtFimAvi)))

						If VB.Day(CDate(dDtIniPer2)) > VB.Day(CDate(RSC.dtFimAvi)) Then
							iNumDias = CShort(iNumDias - 1)
						End If
						' Negative counts are clamped after the absence months are taken off.
						If iMesesAfastados > 0 Then
							'DADOS DO AFASTAMENTO
							iNumDias = CShort(iNumDias - iMesesAfastados)
						End If
						If iNumDias < 0 Then iNumDias = 0

						If iNumDias > 12 Then iNumDias = 12
					End If

					' Half a day per month, so 12 months gives 6 and 5 months gives 2.5.
					iNumDias2 = iNumDias / 2
					dNumDiasT = dNumDiasT + iNumDias2

					' A period that starts after the notice end is not written.
					If CDate(dDtIniPer2) > CDate(RSC.dtFimAvi) Then
						Exit While
					End If
					' The last period is cut at the notice end date.
					If CDate(dDtFimPer2) > CDate(RSC.dtFimAvi) Then
						dDtFimPer2 = CStr(CDate(RSC.dtFimAvi))
					End If

					'grava histórico
					sSql.Clear()
					' Values match the column list only by position, so adding or removing a
					' column means shifting every value after it.
					sSql.Append("INSERT INTO HIST_LIC_PREMIO_GOZO(")
					sSql.Append(" hlgCodPessoa,")
					sSql.Append(" hlgNroSeq,")
					sSql.Append(" hlgInicPerAquisitivo,")
					sSql.Append(" hlgFimPerAquisitivo,")
					sSql.Append(" hlgInicUsofruicao,")
					sSql.Append(" hlgFimUsofruicao,")
					sSql.Append(" hlgAbonoPecuniario,")
					sSql.Append(" hlgTipoLicenca,")
					sSql.Append(" hlgCompetPagamento,")
					sSql.Append(" hlgNroDias,")
					sSql.Append(" hlgAlteracaoManual,")
					sSql.Append(" hlgStatus,")
					sSql.Append(" hlgSituacao,")
					sSql.Append(" hlgObservacao,")
					sSql.Append(" hlgDataPagamento ")
					sSql.Append(")")
					sSql.Append(" VALUES (")
					sSql.Append(PES.lCodPess & ",")
					' The sequence number is always 1 in every row this routine writes.
					sSql.Append("1,")
					If Trim(dDtIniPer2) = "" Then
						sSql.Append("NULL,")
					Else
						sSql.Append(oDll.CR_FormatData(dDtIniPer2, M_iClasseBD) & ",")
					End If
					If Trim(dDtFimPer2) = "" Then
						sSql.Append("NULL,")
					Else
						sSql.Append(oDll.CR_FormatData(dDtFimPer2, M_iClasseBD) & ",")
					End If
					sSql.Append("NULL,")
					sSql.Append("NULL,")
                    sSql.Append("1,") 'tipo lp
                    sSql.Append("7,") 'status
					sSql.Append(iNroMatr & ",")
					' Writes 6 only for a full 12 months. A value such as 5.5 rounds to 6 under
					' CInt but fails the >= 6 test, so it goes through CR_DesformatVlr instead.
					sSql.Append(If(CInt(iNumDias2) Mod 6 = 0 And iNumDias2 >= 6, 6, oDll.CR_DesformatVlr(CStr(iNumDias2))) & ",")
                    sSql.Append("0,") 'rescisão
					sSql.Append("6,") ' gozada
					sSql.Append("0,") ' automatico
					sSql.Append("'Rescisão de contrato',")
					If Not IsDate(RSC.DtPagto) Then
						sSql.Append("NULL")
					Else
						sSql.Append(oDll.CR_FormatData(CStr(RSC.DtPagto), M_iClasseBD))
					End If
					sSql.Append(")")

					goCnxA.Execute(sSql.ToString)

					'inclui programação
					sSql.Clear()
                    ' The programming row repeats the period and the day count, and adds company,
                    ' branch, external registration and the competence number twice.
                    sSql.Append("INSERT INTO PROGRAMACAO_LIC_PREMIO")
                    sSql.Append("(plpCodPessoa,plpNroSeq,plpInicPerAquisitivo,plpFimPerAquisitivo,")
                    sSql.Append("plpInicUsofruicao,plpFimUsofruicao,plpAbonoPecuniario,")
                    sSql.Append("plpTipoLicenca,plpCompetPagamento,plpNroDias,plpCodEmpresa,")
                    sSql.Append("plpNroFilial,plpNroMatrExterno,")
                    sSql.Append("plpCompetLP,plpStatus,plpSituacao, plpObservacao, plpInicPerAqsFerias, plpDataPagamento ")
                    sSql.Append(") VALUES (")
                    sSql.Append(PES.lCodPess & ",")
                    sSql.Append("1,") 'NroSeq
                    sSql.Append(oDll.CR_FormatData(CStr(CDate(dDtIniPer2)), M_iClasseBD) & ",")
                    sSql.Append(oDll.CR_FormatData(CStr(CDate(dDtFimPer2)), M_iClasseBD) & ",")
                    sSql.Append("null,")
                    sSql.Append("null,")
                    sSql.Append("1,") 'Tipo LP
                    sSql.Append("7,") 'status
                    sSql.Append(iNroMatr & ",")
                    sSql.Append(If(CInt(iNumDias2) Mod 6 = 0 And iNumDias2 >= 6, 6, oDll.CR_DesformatVlr(CStr(iNumDias2))) & ",")
                    ' Doubling single quotes keeps the company code inside its SQL literal.
                    sSql.Append("'" & Replace(FPG.CodEmpresa, "'", "''") & "',")
                    sSql.Append(PES.iNroFilial & ",")
                    sSql.Append(PES.lNroMatr & ",")
                    sSql.Append(iNroMatr & ",")
                    sSql.Append("6,") ' gozada
                    sSql.Append("0,") ' automatico
                    sSql.Append("'Rescisão de Contrato',")
                    sSql.Append("null,")
                    If Not IsDate(RSC.DtPagto) Then
                        sSql.Append("NULL")
                    Else
                        sSql.Append(oDll.CR_FormatData(CStr(RSC.DtPagto), M_iClasseBD))
                    End If
                    sSql.Append(")")

					goCnxA.Execute(sSql.ToString)

					' Stops once a written period reaches the notice end; otherwise it moves on to
					' the next yearly period.
					If CDate(dDtFimPer2) >= CDate(RSC.dtFimAvi) Then Exit While
					lIndice = CShort(lIndice + 1)
				End While
			Else

				' A null result becomes "", and CDate("") in the query below raises an error,
				' which sends control to Trata_Erro.
				dDtIniPer2 = If(fEnquadraPeriodoLP(PES.lCodPess, iNroMatr), "")

				sSql.Clear()
				sSql.Append("SELECT * FROM PROGRAMACAO_LIC_PREMIO ")
				sSql.Append(" WHERE plpCodPessoa=" & PES.lCodPess)
				sSql.Append(" AND plpInicPerAquisitivo >= " & oDll.CR_FormatData(CStr(CDate(dDtIniPer2)), M_iClasseBD))
				sSql.Append(" ORDER BY plpInicPerAquisitivo ASC")

				' Replaces the first recordset with the stored rows from the fitted start onward,
				' in ascending order, so each pass lines up with one stored row.
				RSct.Close()
				RSct = goCnxA.Execute(sSql.ToString, , 0)

				lIndice = 1

				' Same yearly stepping and absence stretching as the branch above; only the
				' month-count test is written the other way round.
				While CDate(dDtIniPer2) < CDate(RSC.dtFimAvi) Or lIndice < 6
					If lIndice = 1 Then
						dDtFimPer2 = CStr(VB.DateAdd("d", -1, CDate(dDtIniPer2)))
						dDtFimPer2 = CStr(VB.DateAdd("yyyy", 1, CDate(dDtFimPer2)))
					Else
						dDtIniPer2 = CStr(VB.DateAdd("d", 1, CDate(dDtFimPer2)))
						dDtFimPer2 = CStr(VB.DateAdd("d", -1, CDate(dDtIniPer2)))
						dDtFimPer2 = CStr(VB.DateAdd("yyyy", 1, CDate(dDtFimPer2)))
					End If

					objAFAST = fRetornaAfastRemuneradoLP(PES.lCodPess, dDtIniPer2, dDtFimPer2)

					iDiasAjusteBixSt = 0
					iDiasAfastados = 0
					iMesesAfastados = 0

					If objAFAST.DiasAfastados > 0 Then
						iDiasAfastados = VB.DateDiff("d", CDate(dDtIniPer2), CDate(objAFAST.DataAfastamento))
						iMesesAfastados = VB.DateDiff("m", CDate(objAFAST.DataAfastamento), CDate(objAFAST.DataRetorno))
						For I = 0 To (iMesesAfastados - 1)
							sDtRetornoAux = CStr(VB.DateAdd("m", I, CDate(objAFAST.DataAfastamento)))
							' bissexto
							If VB.Month(CDate(sDtRetornoAux)) = 2 And I + 1 < iMesesAfastados Then
								If IsDate("29/02/" & CStr(VB.Year(CDate(sDtRetornoAux)))) Then
									iDiasAjusteBixSt = CShort(iDiasAjusteBixSt + 1)
								End If
							End If
							If I = iMesesAfastados - 1 And VB.Month(CDate(sDtRetornoAux)) = 2 Then
								If objAFAST.DataRetorno = "29/02/" & CStr(VB.Year(CDate(objAFAST.DataRetorno))) Then
									iDiasAjusteBixSt = CShort(iDiasAjusteBixSt + 1)
								End If
							End If
						Next
						'inclui os dias de afastamento mais o ajuste
						'de bissexto, se for o caso
						dDtFimPer2 = CStr(VB.DateAdd("d", 365 - iDiasAfastados - 1 + iDiasAjusteBixSt, CDate(objAFAST.DataRetorno)))
					End If

					' Same rule as the first branch: at most one calendar-year boundary of
					' difference means the months are counted, and a larger difference means 12.
					If VB.DateDiff("yyyy", CDate(dDtFimPer2), CDate(RSC.dtFimAvi)) <= 0 Then
						iNumDias = CShort(VB.DateDiff("m", CDate(dDtIniPer2), CDate(RSC.dtFimAvi)))

						If VB.Day(CDate(dDtIniPer2)) > VB.Day(CDate(RSC.dtFimAvi)) Then
							iNumDias = CShort(iNumDias - 1)
						End If
						If iMesesAfastados > 0 Then
							'DADOS DO AFASTAMENTO
							iNumDias = CShort(iNumDias - iMesesAfastados)
						End If
						If iNumDias < 0 Then iNumDias = 0

						If iNumDias > 12 Then iNumDias = 12
					Else
						iNumDias = 12
					End If

					If CDate(dDtIniPer2) > CDate(RSC.dtFimAvi) Then
						Exit While
					End If
					If CDate(dDtFimPer2) > CDate(RSC.dtFimAvi) Then
						dDtFimPer2 = CStr(CDate(RSC.dtFimAvi))
					End If
					' CkLP is True only when a stored row is current and its plpStatus is above 2.
					If Not RSct.EOF Then
						CkLP = True
						If RSct.Fields("plpStatus").Value <= 2 Then
							CkLP = False
						End If
					Else
						'fins apenas de informar nas mensagens
						CkLP = False
					End If

					iNumDias2 = iNumDias / 2
					dNumDiasT = dNumDiasT + iNumDias2

					' Leaves the loop when dDtIniPer2 compares greater than RSC.dtResc; no CDate
					' conversion is applied to either side here.
					If dDtIniPer2 > RSC.dtResc Then Exit While

					If CkLP Then
						If RSct("plpAbonoPecuniario").Value = 0 Then
							If CDate(dDtFimPer2) = CDate(RSct.Fields("plpFimPerAquisitivo").Value) Then
							End If
						Else
							If CDate(dDtFimPer2) > CDate(RSct.Fields("plpFimPerAquisitivo").Value) Then
							End If
						End If
						If RSct.EOF Then CkLP = False
					End If

					' Rows are written only when no stored row is left for this pass, so periods
					' that already exist in PROGRAMACAO_LIC_PREMIO are not inserted again.
					If RSct.EOF Then
						CkLP = False

						'grava histórico
						sSql.Clear()
						sSql.Append("INSERT INTO HIST_LIC_PREMIO_GOZO(")
						sSql.Append(" hlgCodPessoa,")
						sSql.Append(" hlgNroSeq,")
						sSql.Append(" hlgInicPerAquisitivo,")
						sSql.Append(" hlgFimPerAquisitivo,")
						sSql.Append(" hlgInicUsofruicao,")
						sSql.Append(" hlgFimUsofruicao,")
						sSql.Append(" hlgAbonoPecuniario,")
						sSql.Append(" hlgTipoLicenca,")
						sSql.Append(" hlgCompetPagamento,")
						sSql.Append(" hlgNroDias,")
						sSql.Append(" hlgAlteracaoManual,")
						sSql.Append(" hlgStatus,")
						sSql.Append(" hlgSituacao,")
						sSql.Append(" hlgObservacao,")
						sSql.Append(" hlgDataPagamento ")
						sSql.Append(")")
						sSql.Append(" VALUES (")
						sSql.Append(PES.lCodPess & ",")
						sSql.Append("1,")
						If Trim(dDtIniPer2) = "" Then
							sSql.Append("NULL,")
						Else
							sSql.Append(oDll.CR_FormatData(dDtIniPer2, M_iClasseBD) & ",")
						End If
						If Trim(dDtFimPer2) = "" Then
							sSql.Append("NULL,")
						Else
							sSql.Append(oDll.CR_FormatData(dDtFimPer2, M_iClasseBD) & ",")
						End If
						sSql.Append("NULL,")
						sSql.Append("NULL,")
                        sSql.Append("1,") 'tipo lp
                        sSql.Append("7,") 'status
						sSql.Append(iNroMatr & ",")
						sSql.Append(If(CInt(iNumDias2) Mod 6 = 0 And iNumDias2 >= 6, 6, oDll.CR_DesformatVlr(CStr(iNumDias2))) & ",")
                        sSql.Append("0,") 'rescisão
						sSql.Append("6,") ' gozada
						sSql.Append("0,") ' automatico
						sSql.Append("'Rescisão de contrato',")
						If Not IsDate(RSC.DtPagto) Then
							sSql.Append("NULL")
						Else
							sSql.Append(oDll.CR_FormatData(CStr(RSC.DtPagto), M_iClasseBD))
						End If
						sSql.Append(")")

						goCnxA.Execute(sSql.ToString)

						'inclui programação
						sSql.Clear()
                        sSql.Append("INSERT INTO PROGRAMACAO_LIC_PREMIO")
                        sSql.Append("(plpCodPessoa,plpNroSeq,plpInicPerAquisitivo,plpFimPerAquisitivo,")
                        sSql.Append("plpInicUsofruicao,plpFimUsofruicao,plpAbonoPecuniario,")
                        sSql.Append("plpTipoLicenca,plpCompetPagamento,plpNroDias,plpCodEmpresa,")
                        sSql.Append("plpNroFilial,plpNroMatrExterno,")
                        sSql.Append("plpCompetLP,plpStatus,plpSituacao, plpObservacao, plpInicPerAqsFerias, plpDataPagamento ")
                        sSql.Append(") VALUES (")
                        sSql.Append(PES.lCodPess & ",")
                        sSql.Append("1,") 'NroSeq
                        ' Unlike the first branch, the dates go to CR_FormatData as held, without
                        ' a CDate round trip.
                        sSql.Append(oDll.CR_FormatData(dDtIniPer2, M_iClasseBD) & ",")
                        sSql.Append(oDll.CR_FormatData(dDtFimPer2, M_iClasseBD) & ",")
                        sSql.Append("null,")
                        sSql.Append("null,")
                        sSql.Append("1,") 'Tipo LP
                        sSql.Append("7,") 'status
                        sSql.Append(iNroMatr & ",")
                        sSql.Append(If(CInt(iNumDias2) Mod 6 = 0 And iNumDias2 >= 6, 6, oDll.CR_DesformatVlr(CStr(iNumDias2))) & ",")
                        sSql.Append("'" & Replace(FPG.CodEmpresa, "'", "''") & "',")
                        sSql.Append(PES.iNroFilial & ",")
                        sSql.Append(PES.lNroMatr & ",")
                        sSql.Append(iNroMatr & ",")
                        sSql.Append("6,") ' gozada
                        sSql.Append("0,") ' automatico
                        sSql.Append("'Rescisão de Contrato',")
                        sSql.Append("null,")
                        If Not IsDate(RSC.DtPagto) Then
                            sSql.Append("NULL")
                        Else
                            sSql.Append(oDll.CR_FormatData(CStr(RSC.DtPagto), M_iClasseBD))
                        End If
                        sSql.Append(")")

						goCnxA.Execute(sSql.ToString)
					End If
					' Only the While test sees this start-plus-one-year value; the next pass
					' recomputes the start from dDtFimPer2.
					dDtIniPer2 = If(CStr(VB.DateAdd("yyyy", 1, CDate(dDtIniPer2))), "")

					If CDate(dDtFimPer2) >= CDate(RSC.dtFimAvi) Then
						Exit While
					End If
					' Moves the stored-row cursor forward by one per period, and never past EOF.
					If Not RSct.EOF Then RSct.MoveNext()
					lIndice = CShort(lIndice + 1)
				End While
			End If
		Else
			' Without a payment date, control skips everything and goes to cleanup.
			GoTo Sai
		End If

Sai:
		' Runs on every exit, including the error path, so the recordset is closed only if it is
		' open.
		If Not RSct Is Nothing AndAlso RSct.State = ADODB.ObjectStateEnum.adStateOpen Then RSct.Close()
		RSct = Nothing
		Exit Sub

Trata_Erro:
		' Reports the error through M_fMsgErro and then resumes at Sai, so the recordset cleanup
		' still runs.
		I = M_fMsgErro(VB.Err.Number, VB.Err.Description, CRLib80.crEnumTipoErro.VB, "sCarregaGrid")
		Resume Sai
		Resume
	End Sub

End Module
