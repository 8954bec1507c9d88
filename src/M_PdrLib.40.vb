' Calculates one benefit's plan amounts for a person's own entry and for each enrolled dependent.
' Each value is split into a share and a remainder, a detail row may be recorded, and counts and
' totals are returned into BVR slots. Parameters come from M_s76Pop/M_SArg and plan options from
' the database. BFX_E is walked as a linked chain starting at the address that BNF_E gives for the
' benefit code. Labels act as subroutines: before jumping into a shared block the caller pushes a
' return code on oStack, and L_0079_Retorno pops it to jump back. Every failure path zeroes all
' six outputs and sets M_fMaqRTErro before the common cleanup.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Imports ADODB
Imports ZENLERIO.DLL_SQL
Imports ZENLERIO.DllPdrEnum
Imports ZENLERIO.DllPdrTabGlobal

Imports System.Text
Imports System
Partial Module M_PdrLib

	''' <summary>
	''' Each call works on the current PES and FPG contexts. Results reach the caller only through
	''' the BVR slots whose indices are popped below and through the inserted detail rows.
	''' </summary>
	Public Sub c0079() 'CalcBenefícioTitDep() 
		Dim rs As ADODB.Recordset
		Dim rsCertificado As ADODB.Recordset
		Dim vValor As Double
		Dim rs_Pesq As ADODB.Recordset
		Dim rsFolha As ADODB.Recordset
		Dim dFatorMult As Double
		Dim dFatorDiv As Double

		' Return-address stack for the label subroutines. Each push must be matched by one pass
		' through L_0079_Retorno, and popping it while empty raises error 3 into the handler.
		Dim oStack As Stack(Of Integer) = New Stack(Of Integer)()

		On Error GoTo L_0079_E

		Dim sCmd As New Text.StringBuilder
		Dim Erro As Short = M_fMsgErro(0, "", crErroSistema, "")
		Dim lFatorMes As Short
		Dim nIdade As Short
		Dim CodTpBenef As String = ""
		Dim DtNasc_Dep As String = ""
		Dim nFaixa As Short
		Dim nEnquadramento As Short
		Dim iPos As Short
		Dim nEnder As Short
		Dim bFolha As Boolean
		Dim sValor As Double
		Dim sPerdEmp As Double
		Dim dTotalPerdEmp As Double
		Dim dTotalPerdEmp3 As Double
		Dim dCtrPerdEmp As Double
		Dim dCtrPerdEmp3 As Double
		Dim lCtrEmp As Short
		Dim lCtrDep As Short
		Dim nQtePlaDep As Double
		Dim nQtePlaEmp As Double
		Dim nValPlaDepIR1 As Double
		Dim nValPlaDepIR2 As Double
		Dim nValPlaTit As Double
		Dim nValPlaTitIR1 As Double
		Dim CodBenef As String = ""
		Dim sListaEmp As String = ""
		Dim TabelaProd As String
		Dim dValSaldoTot As Double
		Dim ValorTotal As Double
		Dim CodEmpresaFxEtaria As String = ""
		Dim iProporcional As Short
		Dim nQte_EmpAtivos As Short

		Dim sbInsertHistTrabalho As New StringBuilder()

		Dim ValorLimiteSup As ADODB.Field
		Dim FatorMultiplic As ADODB.Field
		Dim FatorDivisao As ADODB.Field
		Dim oFix_LimitePrp As ADODB.Field
		Dim oFix_MultPrp As ADODB.Field
		Dim oFix_DivPrp As ADODB.Field

		' Pops six numbers, which are used later as BVR indices for the outputs in this order:
		' dependent count, own-entry count, dependent share, dependent remainder, own-entry share,
		' own-entry remainder. The benefit code string is popped last.
		M_s76Pop(1)
		nQtePlaDep = M_SArg.Num
		M_s76Pop(1)
		nQtePlaEmp = M_SArg.Num
		M_s76Pop(1)
		nValPlaDepIR1 = M_SArg.Num
		M_s76Pop(1)
		nValPlaDepIR2 = M_SArg.Num
		M_s76Pop(1)
		nValPlaTit = M_SArg.Num
		M_s76Pop(1)
		nValPlaTitIR1 = M_SArg.Num
		M_s76Pop(2)
		CodBenef = M_SArg.Str 'aCodBenef
		' A "#" selects salary-bracket mode (1) and a "%" selects admission-time mode (2). The
		' text after the separator is the bracket table code. "#" is tested first, so a code
		' holding both splits at "#". Example: "ABC#T1" gives benefit ABC, table T1, mode 1.
		Erro = InStr(Trim(CodBenef), "#")
		If Erro Then
			TabelaProd = Trim(CodBenef)
			CodBenef = Mid(TabelaProd, 1, Erro - 1)
			sListaEmp = Mid(TabelaProd, Erro + 1)
			iProporcional = 1
		Else
			Erro = InStr(Trim(CodBenef), "%")
			If Erro Then
				TabelaProd = Trim(CodBenef)
				CodBenef = Mid(TabelaProd, 1, Erro - 1)
				sListaEmp = Mid(TabelaProd, Erro + 1)
				iProporcional = 2
			Else
				iProporcional = 0
				sListaEmp = ""
			End If
		End If

		' Checked after splitting, so "#T1" on its own also fails with error 24.
		If Trim(CodBenef) = "" Then
			Erro = M_fMsgErro(24, "", crErro, "Comando: CalcBenefícioTitDep")
			GoTo L_0079_F
		End If

		' Linear search of BNF_E for the uppercased code. A miss leaves iPos at -1 and reports
		' error 324.
		iPos = -1
		For nEnder = 0 To UBound(BNF_E)
			If BNF_E(nEnder).CdBenef = UCase(CodBenef) Then
				iPos = BNF_E(nEnder).Ender
				Exit For
			End If
		Next nEnder

		If iPos = -1 Then
			Erro = M_fMsgErro(324, "", crErro, "Comando: CalcBenefícioTitDep")
			GoTo L_0079_F
		End If

		sCmd.Clear()

		sCmd.Append("SELECT OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa,OP.bopEnquadramento,")
		sCmd.Append("D.depTipoBeneficiario,D.depDataNascDep, D.depCPFNumeroDigito")
		' Column 7 always exists: the inclusion date for CST0004, a null placeholder otherwise.
		' This keeps the positional field binding below valid.
		If M_CSTGLB = "CST0004" Then
			sCmd.Append(", OP.bopDataInclusaoBenef")
		Else
			sCmd.Append(", DBNULL as t ")
		End If
		sCmd.Append(" FROM (BNF_OPCAO_PESSOA OP LEFT JOIN DEPENDENTE D")
		sCmd.Append(" ON OP.bopCodPessoa=D.depCodPessoa NULL and")
		sCmd.Append("    OP.bopNroDependente=D.depNroDepend NULL)")
		' The text uses markers (%, $[...], @) and is executed only in the form produced by
		' oSql.CR_Traduz. A failed translation reports error 1019 together with the generated SQL.
		sCmd.Append(" WHERE OP.bopCodPessoa=%" & PES.lCodPess)
		sCmd.Append(" AND OP.bopCodBeneficio=$[" & CodBenef & "]")
		' When M_IdFalecDependente is set, dependents who died before FPG.DtIniVigOrig are
		' dropped. Those with no death date stay.
		If M_IdFalecDependente Then
			sCmd.Append(" AND (D.depDtFalecimento is Null OR D.depDtFalecimento  >= @ " & FPG.DtIniVigOrig & ")")
		End If
		' Dependent number 0, which takes its data from PES below, sorts first.
		sCmd.Append(" ORDER BY OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa")

		With oSql
			If .CR_Traduz(sCmd.ToString(), False) Then
				rs = goCnxA.Execute(.CR_SQLGerado, , 0)
			Else
				Erro = M_fMsgErro(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, crErro,
								"Comando: CalcBenefícioTitDep")
				GoTo L_0079_F
			End If
		End With

		' Fields are bound once by position and follow the cursor as it moves, so the SELECT
		' column order must not change.
		Dim rsFix_nDep As ADODB.Field = rs.Fields(0)
		Dim rsFix_CodPlano As ADODB.Field = rs.Fields(1)
		Dim rsFix_IDFaixa As ADODB.Field = rs.Fields(2)
		Dim rsFix_IdEnquadramento As ADODB.Field = rs.Fields(3)
		Dim rsFix_TpBeneficiario_Depend As ADODB.Field = rs.Fields(4)
		Dim rsFix_DtNasc_Dep As ADODB.Field = rs.Fields(5)
		Dim rsFix_CPFNumeroDigito As ADODB.Field = rs.Fields(6)
		Dim rsFix_dtCadFilho As ADODB.Field = rs.Fields(7)

		' Share totals (sValor) and remainder totals (sPerdEmp), plus counters, are kept
		' separately for entry 0 and for dependents.
		sValor = 0
		sPerdEmp = 0
		dTotalPerdEmp = 0
		dTotalPerdEmp3 = 0
		dCtrPerdEmp = 0
		dCtrPerdEmp3 = 0
		lCtrEmp = 0
		lCtrDep = 0

		GoTo L_0079_TestaReg

L_0079_Reg:
		' Entry 0 uses the person's own beneficiary type and birth date. Other rows use the
		' DEPENDENTE columns, and prefixing "" turns a null column into text.
		If rsFix_nDep.Value = 0 Then
			CodTpBenef = Trim(PES.TpBenef)
			DtNasc_Dep = PES.DtNasc
		Else
			CodTpBenef = "" & rsFix_TpBeneficiario_Depend.Value
			DtNasc_Dep = "" & rsFix_DtNasc_Dep.Value
		End If
		' A bracket number of 0 is treated as bracket 1.
		nFaixa = rsFix_IDFaixa.Value
		If nFaixa = 0 Then
			nFaixa = 1
		End If

		nEnquadramento = rsFix_IdEnquadramento.Value
		' In either proportional mode the enquadramento value is ignored, so the record takes the
		' salary or age route instead of the fixed-bracket route.
		If iProporcional <> 0 AndAlso sListaEmp <> "" Then
			nEnquadramento = 0
		End If

		' bFolha records whether the age route has already produced a value for this record.
		' L_0079_Ret2 uses it to choose between the next chain node and the next record.
		bFolha = False
		nEnder = iPos
		GoTo L_0079_Cadeia

L_0079_Plano:
		' A node matches on the uppercased plan code and the beneficiary type. The fixed-bracket
		' route pushes nothing here. Mode 1 pushes 1, so control goes straight to the next record
		' after the salary lookup. Otherwise 2 is pushed, so the chain can continue when the age
		' range misses.
		If BFX_E(nEnder).CdPlano = UCase(rsFix_CodPlano.Value) And BFX_E(nEnder).TpBenef = CodTpBenef Then
			If nEnquadramento <> 0 Then
				GoTo L_0079_Faixa
			End If
			If iProporcional = 1 Then
				oStack.Push(1)
				GoTo L_0079_Salario
			End If
			oStack.Push(2)
			GoTo L_0079_Idade
		End If
		GoTo L_0079_ProxPlano

' Return point for the age route (code 2).
L_0079_Ret2:
		If Not bFolha Then
			GoTo L_0079_ProxPlano
		End If
		GoTo L_0079_ProxReg

L_0079_Faixa:
		' Only the first chain node with the same bracket number is used; after it the record ends
		' at L_0079_Ret3.
		If nFaixa <> BFX_E(nEnder).NFaixa Then
			GoTo L_0079_ProxPlano
		End If
		vValor = BFX_E(nEnder).Valor
		If M_CSTGLB = "CST0004" Then 'Inclusao logica de proporcionalidade - Primeiro calculo (inclusao do depend)
			If (IsDate(rsFix_dtCadFilho.Value)) Then ' verifica se realmente tem id inclusao e se eh data valida
				If (Year(rsFix_dtCadFilho.Value) = Year(FPG.DtIniVigOrig) And Month(rsFix_dtCadFilho.Value) = Month(FPG.DtIniVigOrig)) Then 'funciona apenas se o cad do dependente estiver dentro da competencia
					If (Day(rsFix_dtCadFilho.Value) <> 1) Then 'se dia do cad do dependente for 01 nao precisa calcular, pois o primeiro pagto tera mes integral
						lFatorMes = oDll.CR_fUltimoDiaMes(Month(rsFix_dtCadFilho.Value), Year(rsFix_dtCadFilho.Value))
						' Counts the days from the inclusion day up to the value returned for that
						' month, inclusive. For example, a return of 30 with inclusion on day 21
						' gives 10 days, so a value of 300 becomes 300 / 30 * 10 = 100.
						lFatorMes = lFatorMes - Day(rsFix_dtCadFilho.Value) + 1
						vValor = Format6(BFX_E(nEnder).Valor / 30 * lFatorMes, "#,##0.00", 0, 0)
					End If
				End If
			End If
		End If

		' PercEmp is a percentage. A value of 100 with PercEmp 80 gives share 80 and remainder 20,
		' and the remainder is what L_0079_Grava stores.
		sValor = Format6(vValor * (BFX_E(nEnder).PercEmp / 100), "#,##0.00", 0, 0)
		sPerdEmp = Format6(vValor - sValor, "#,##0.00", 0, 0)
		oStack.Push(3)
		GoTo L_0079_Grava

L_0079_Ret3:
		' Entry 0 feeds the own-entry totals; any other dependent number feeds the dependent
		' totals.
		If rsFix_nDep.Value = 0 Then
			dTotalPerdEmp = dTotalPerdEmp + sValor
			dTotalPerdEmp3 = dTotalPerdEmp3 + sPerdEmp
			lCtrEmp = lCtrEmp + 1
		Else
			dCtrPerdEmp = dCtrPerdEmp + sValor
			dCtrPerdEmp3 = dCtrPerdEmp3 + sPerdEmp
			lCtrDep = lCtrDep + 1
		End If
		GoTo L_0079_ProxReg

L_0079_ProxPlano:
		' Follows Rlink to the next BFX_E node, and -1 ends the chain. A record whose chain ends
		' without a match adds nothing.
		nEnder = BFX_E(nEnder).Rlink
		System.Windows.Forms.Application.DoEvents()

L_0079_Cadeia:
		If nEnder <> -1 Then
			GoTo L_0079_Plano
		End If

L_0079_ProxReg:
		rs.MoveNext()
		System.Windows.Forms.Application.DoEvents()

L_0079_TestaReg:
		If Not rs.EOF Then
			GoTo L_0079_Reg
		End If

		' Outputs are written only after all records are read, passed through Format6 with a
		' four-decimal mask.
		BVR(nQtePlaDep).Num = lCtrDep
		BVR(nQtePlaEmp).Num = lCtrEmp
		BVR(nValPlaDepIR1).Num = Format6(dCtrPerdEmp, "#,##0.0000", 0, 0)
		BVR(nValPlaDepIR2).Num = Format6(dCtrPerdEmp3, "#,##0.0000", 0, 0)
		BVR(nValPlaTit).Num = Format6(dTotalPerdEmp, "#,##0.0000", 0, 0)
		BVR(nValPlaTitIR1).Num = Format6(dTotalPerdEmp3, "#,##0.0000", 0, 0)

		' Inserts queued for database class 2 are sent here in one Execute, which is reached only
		' on normal completion.
		If sbInsertHistTrabalho.Length > 0 Then
			goCnxA.Execute(sbInsertHistTrabalho.ToString())
		End If

' Shared cleanup for success and every error path. It closes only the recordsets that were
' actually opened.
L_0079_Fim:

		If Not rs Is Nothing Then
			rs.Close()
		End If
		rs = Nothing

		If Not rs_Pesq Is Nothing Then
			rs_Pesq.Close()
		End If
		rs_Pesq = Nothing

		If Not rsFolha Is Nothing Then
			rsFolha.Close()
		End If
		rsFolha = Nothing

		If Not rsCertificado Is Nothing Then
			rsCertificado.Close()
		End If
		rsCertificado = Nothing

		Exit Sub

' Runtime errors, including error 3 from an empty return stack, land here. Resume clears the error
' state before cleanup.
L_0079_E:
		Erro = M_fMsgErro(Err.Number, Err.Description, crErroSistema, "Comando: CalcBenefícioTitDep")
		BVR(nQtePlaDep).Num = 0
		BVR(nQtePlaEmp).Num = 0
		BVR(nValPlaDepIR1).Num = 0
		BVR(nValPlaDepIR2).Num = 0
		BVR(nValPlaTit).Num = 0
		BVR(nValPlaTitIR1).Num = 0
		M_fMaqRTErro = True
		Resume L_0079_Fim

' Exit for failures already reported before the jump (errors 24, 324, 1019).
L_0079_F:
		BVR(nQtePlaDep).Num = 0
		BVR(nQtePlaEmp).Num = 0
		BVR(nValPlaDepIR1).Num = 0
		BVR(nValPlaDepIR2).Num = 0
		BVR(nValPlaTit).Num = 0
		BVR(nValPlaTitIR1).Num = 0
		M_fMaqRTErro = True
		GoTo L_0079_Fim

' Reached when the age route finds no valid birth date.
L_0079_Erro323:
		Erro = M_fMsgErro(323, "", crErro, "Comando: CalcBenefícioTitDep")
		BVR(nQtePlaDep).Num = 0
		BVR(nQtePlaEmp).Num = 0
		BVR(nValPlaDepIR1).Num = 0
		BVR(nValPlaDepIR2).Num = 0
		BVR(nValPlaTit).Num = 0
		BVR(nValPlaTitIR1).Num = 0
		M_fMaqRTErro = True
		GoTo L_0079_Fim

' Reached when no TABELA_FAIXA rows exist for either the person's company or company "000". The
' message shows sListaEmp followed by CodTpBenef.
L_0079_Erro20:
		Erro = M_fMsgErro(20, "", crErro, "CalcBenefícioTitDep Tabela: " & sListaEmp & CodTpBenef)
		BVR(nQtePlaDep).Num = 0
		BVR(nQtePlaEmp).Num = 0
		BVR(nValPlaDepIR1).Num = 0
		BVR(nValPlaDepIR2).Num = 0
		BVR(nValPlaTit).Num = 0
		BVR(nValPlaTitIR1).Num = 0
		M_fMaqRTErro = True
		GoTo L_0079_Fim

' Age is measured at FPG.DtFimVig, in years unless IdAnoMes is 1, in which case it is in months.
L_0079_Idade:
		If Not IsDate(DtNasc_Dep) Then
			GoTo L_0079_Erro323
		End If
		If BFX_E(nEnder).IdAnoMes <> 1 Then
			' DateDiff counts calendar-year boundaries, so one year is taken off when the birthday
			' has not been reached. Example: born in August with a reference date in March
			' fourteen calendar years later gives 14, but adding 14 years lands after the
			' reference, so the age is 13. The yyyy/MM/dd text form makes string order follow date
			' order.
			nIdade = DateDiff("yyyy", DtNasc_Dep, FPG.DtFimVig)
			If DateAdd("yyyy", nIdade, DtNasc_Dep).ToString("yyyy/MM/dd") > Format6(FPG.DtFimVig, "yyyy/mm/dd", 0, 0) Then
				nIdade = nIdade - 1
			End If
			If nIdade < 0 Then
				nIdade = 0
			End If
		Else
			' Same correction for months: born on the 20th with a reference on the 10th three
			' months later gives 3, corrected to 2.
			nIdade = DateDiff("m", DtNasc_Dep, FPG.DtFimVig)
			If DateAdd("m", nIdade, DtNasc_Dep).ToString("yyyy/MM/dd") > Format6(FPG.DtFimVig, "yyyy/mm/dd", 0, 0) Then
				nIdade = nIdade - 1
			End If
		End If
		' IdLimite 0 means there is no upper bound. Otherwise the age must lie in
		' IdInicio..IdLimite inclusive, and a miss returns through code 2 to try the next node.
		If BFX_E(nEnder).IdLimite = 0 Then
			GoTo L_0079_SemLimite
		End If
		If Not (nIdade <= BFX_E(nEnder).IdLimite And nIdade >= BFX_E(nEnder).IdInicio) Then
			GoTo L_0079_Retorno
		End If
		vValor = BFX_E(nEnder).Valor
		If M_CSTGLB = "CST0004" Then 'Inclusao logica de proporcionalidade - Primeiro calculo (inclusao do depend)
			If (IsDate(rsFix_dtCadFilho.Value)) Then ' verifica se realmente tem id inclusao e se eh data valida
				If (Year(rsFix_dtCadFilho.Value) = Year(FPG.DtIniVigOrig) And Month(rsFix_dtCadFilho.Value) = Month(FPG.DtIniVigOrig)) Then 'funciona apenas se o cad do dependente estiver dentro da competencia
					If (Day(rsFix_dtCadFilho.Value) <> 1) Then 'se dia do cad do dependente for 01 nao precisa calcular, pois o primeiro pagto tera mes integral
						lFatorMes = oDll.CR_fUltimoDiaMes(Month(rsFix_dtCadFilho.Value), Year(rsFix_dtCadFilho.Value))
						lFatorMes = lFatorMes - Day(rsFix_dtCadFilho.Value) + 1
						vValor = Format6(BFX_E(nEnder).Valor / 30 * lFatorMes, "#,##0.00", 0, 0)
					End If
				End If
			End If
		End If

		' Mode 2: the months since admission pick a factor pair through L_0079_Fator (code 4). The
		' share then becomes value * mult / div instead of the percentage.
		If iProporcional = 2 Then
			nQte_EmpAtivos = DateDiff("m", PES.dtAdmissao, FPG.DtFimVig)
			oStack.Push(4)
			GoTo L_0079_Fator
		End If
		sValor = Format6(vValor * (BFX_E(nEnder).PercEmp / 100), "#,##0.00", 0, 0)
		sPerdEmp = Format6(vValor - sValor, "#,##0.00", 0, 0)
		GoTo L_0079_Push5

L_0079_Ret4:
		' Example: a value of 200 with factors 3 and 4 gives share 150 and remainder 50. If no
		' bracket matched, factors 0 and 1 leave the whole value as remainder.
		sValor = Format6(vValor * dFatorMult / dFatorDiv, "#,##0.00", 0, 0)
		sPerdEmp = Format6(vValor - sValor, "#,##0.00", 0, 0)

L_0079_Push5:
		oStack.Push(5)
		GoTo L_0079_Grava

L_0079_Ret5:
		If rsFix_nDep.Value = 0 Then
			dTotalPerdEmp = dTotalPerdEmp + sValor
			dTotalPerdEmp3 = dTotalPerdEmp3 + sPerdEmp
			lCtrEmp = lCtrEmp + 1
		Else
			dCtrPerdEmp = dCtrPerdEmp + sValor
			dCtrPerdEmp3 = dCtrPerdEmp3 + sPerdEmp
			lCtrDep = lCtrDep + 1
		End If
		' Marks the record as served, so the pop of code 2 moves on to the next record rather than
		' the next node.
		bFolha = True
		GoTo L_0079_Retorno

' Same calculation as the bounded branch, checking only the lower age bound.
L_0079_SemLimite:
		If nIdade < BFX_E(nEnder).IdInicio Then
			GoTo L_0079_Retorno
		End If
		vValor = BFX_E(nEnder).Valor
		If M_CSTGLB = "CST0004" Then 'Inclusao logica de proporcionalidade - Primeiro calculo (inclusao do depend)
			If (IsDate(rsFix_dtCadFilho.Value)) Then ' verifica se realmente tem id inclusao e se eh data valida
				If (Year(rsFix_dtCadFilho.Value) = Year(FPG.DtIniVigOrig) And Month(rsFix_dtCadFilho.Value) = Month(FPG.DtIniVigOrig)) Then 'funciona apenas se o cad do dependente estiver dentro da competencia
					If (Day(rsFix_dtCadFilho.Value) <> 1) Then 'se dia do cad do dependente for 01 nao precisa calcular, pois o primeiro pagto tera mes integral
						lFatorMes = oDll.CR_fUltimoDiaMes(Month(rsFix_dtCadFilho.Value), Year(rsFix_dtCadFilho.Value))
						lFatorMes = lFatorMes - Day(rsFix_dtCadFilho.Value) + 1
						vValor = Format6(BFX_E(nEnder).Valor / 30 * lFatorMes, "#,##0.00", 0, 0)
					End If
				End If
			End If
		End If
		If iProporcional = 2 Then
			nQte_EmpAtivos = DateDiff("m", PES.dtAdmissao, FPG.DtFimVig)
			oStack.Push(6)
			GoTo L_0079_Fator
		End If
		sValor = Format6(vValor * (BFX_E(nEnder).PercEmp / 100), "#,##0.00", 0, 0)
		sPerdEmp = Format6(vValor - sValor, "#,##0.00", 0, 0)
		GoTo L_0079_Push7

L_0079_Ret6:
		sValor = Format6(vValor * dFatorMult / dFatorDiv, "#,##0.00", 0, 0)
		sPerdEmp = Format6(vValor - sValor, "#,##0.00", 0, 0)

L_0079_Push7:
		oStack.Push(7)
		GoTo L_0079_Grava

L_0079_Ret7:
		If rsFix_nDep.Value = 0 Then
			dTotalPerdEmp = dTotalPerdEmp + sValor
			dTotalPerdEmp3 = dTotalPerdEmp3 + sPerdEmp
			lCtrEmp = lCtrEmp + 1
		Else
			dCtrPerdEmp = dCtrPerdEmp + sValor
			dCtrPerdEmp3 = dCtrPerdEmp3 + sPerdEmp
			lCtrDep = lCtrDep + 1
		End If
		bFolha = True
		GoTo L_0079_Retorno

' Salary route (mode 1). The latest salary effective by M_dDtFimVigOrig selects a bracket, or
' BRD(1).Num when no salary row exists.
L_0079_Salario:
		sCmd.Clear()
		sCmd.Append("SELECT ValorSalario FROM RGL_HISTORICO_SALARIAL")
		sCmd.Append(" WHERE CodPessoa=" & PES.lCodPess)
		sCmd.Append(" AND DataAlteracao <=" & oDll.CR_FormatData(CStr(M_dDtFimVigOrig), M_iClasseBD))
		sCmd.Append(" ORDER BY DataAlteracao DESC")

		rs_Pesq = goCnxA.Execute(sCmd.ToString(), , 0)

		If rs_Pesq.EOF Then
			dValSaldoTot = BRD(1).Num
		Else
			dValSaldoTot = rs_Pesq.Fields("ValorSalario").Value
		End If

		CodEmpresaFxEtaria = FPG.CodEmpresa

' The table code is the suffix after "#" followed by the beneficiary type; for example, T1 with
' type D gives T1D. Rows come newest validity first, then brackets ascending.
L_0079_TabSalario:
		sCmd.Clear()
		sCmd.Append("SELECT tbfValorLimiteSup, tbfFatorMultiplic, tbfFatorDivisao FROM TABELA_FAIXA  ")
		sCmd.Append(" WHERE tbfCodEmpresa='" & Replace(CodEmpresaFxEtaria, "'", "''") & "' ")
		sCmd.Append(" AND tbfCodTabela='" & Replace(sListaEmp & CodTpBenef, "'", "''") & "'")
		sCmd.Append(" AND tbfDtInicVigencia<=" & oDll.CR_FormatData(CStr(M_dDtFimVigOrig), M_iClasseBD))
		sCmd.Append(" ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC")

		rsFolha = goCnxA.Execute(sCmd.ToString(), , 0)

		ValorLimiteSup = rsFolha.Fields(0)
		FatorMultiplic = rsFolha.Fields(1)
		FatorDivisao = rsFolha.Fields(2)

		' With no rows for the company, the lookup falls back to company "000".
		If rsFolha.EOF Then
			GoTo L_0079_TabSalarioGeral
		End If

		Do While Not rsFolha.EOF
			ValorTotal = oDll.CR_fFormataValor(ValorLimiteSup.Value)

			' The first row whose upper limit is not below the salary is used and the record is
			' written. If no row qualifies, control returns through code 1 to the next record with
			' nothing added.
			If dValSaldoTot <= ValorTotal Then
				dFatorMult = oDll.CR_fFormataValor(FatorMultiplic.Value)
				dFatorDiv = oDll.CR_fFormataValor(FatorDivisao.Value)

				vValor = BFX_E(nEnder).Valor
				If M_CSTGLB = "CST0004" Then 'Inclusao logica de proporcionalidade - Primeiro calculo (inclusao do depend)
					If (IsDate(rsFix_dtCadFilho.Value)) Then ' verifica se realmente tem id inclusao e se eh data valida
						If (Year(rsFix_dtCadFilho.Value) = Year(FPG.DtIniVigOrig) And Month(rsFix_dtCadFilho.Value) = Month(FPG.DtIniVigOrig)) Then 'funciona apenas se o cad do dependente estiver dentro da competencia
							If (Day(rsFix_dtCadFilho.Value) <> 1) Then 'se dia do cad do dependente for 01 nao precisa calcular, pois o primeiro pagto tera mes integral
								lFatorMes = oDll.CR_fUltimoDiaMes(Month(rsFix_dtCadFilho.Value), Year(rsFix_dtCadFilho.Value))
								lFatorMes = lFatorMes - Day(rsFix_dtCadFilho.Value) + 1
								vValor = Format6(BFX_E(nEnder).Valor / 30 * lFatorMes, "#,##0.00", 0, 0)
							End If
						End If
					End If
				End If

				sValor = Format6(vValor * dFatorMult / dFatorDiv, "#,##0.00", 0, 0)
				sPerdEmp = Format6(vValor - sValor, "#,##0.00", 0, 0)

				oStack.Push(8)
				GoTo L_0079_Grava
			End If

			rsFolha.MoveNext()
		Loop
		GoTo L_0079_Retorno

L_0079_Ret8:
		If rsFix_nDep.Value = 0 Then
			dTotalPerdEmp = dTotalPerdEmp + sValor
			dTotalPerdEmp3 = dTotalPerdEmp3 + sPerdEmp
			lCtrEmp = lCtrEmp + 1
		Else
			dCtrPerdEmp = dCtrPerdEmp + sValor
			dCtrPerdEmp3 = dCtrPerdEmp3 + sPerdEmp
			lCtrDep = lCtrDep + 1
		End If
		GoTo L_0079_Retorno

L_0079_TabSalarioGeral:
		' The fallback runs once. A second miss, or a person whose company is already "000", ends
		' in error 20.
		If CodEmpresaFxEtaria <> FPG.CodEmpresa Or CodEmpresaFxEtaria = "000" Then
			GoTo L_0079_Erro20
		End If
		CodEmpresaFxEtaria = "000"
		GoTo L_0079_TabSalario

L_0079_Grava:
		' Nothing is written unless AssistMedica is 1, and for the three listed client codes
		' BRB(iRubCalcPDR) must also have type 1 (AndAlso binds tighter than OrElse). Skipping
		' still returns to the caller, which adds the amounts to the totals.
		If BFX_E(nEnder).AssistMedica <> 1 OrElse (M_CSTGLB = "CST0004" Or M_CSTGLB = "CST0229" Or M_CSTGLB = "CST0297") AndAlso BRB(iRubCalcPDR).Tipo <> 1 Then
			GoTo L_0079_Retorno
		End If

		sCmd.Clear()
		' If a detail row already exists for the same person, dependent, payroll pair, competence,
		' start date, complement flag and rubric BRD(56).Num, no insert is made.
		sCmd.Append("SELECT * FROM FICHAFINANC_DETALHE_BENEF")
		sCmd.Append(" WHERE ")
		sCmd.Append(" finCodPessoa = " & PES.lCodPess)
		sCmd.Append(" AND finNroDependente = " & rsFix_nDep.Value)
		sCmd.Append(" AND finTipoFolha ='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
		sCmd.Append(" AND finTipoFolhaSecund ='" & Replace(FPG.CodFolha, "'", "''") & "'")
		sCmd.Append(" AND finDataCompet = " & FPG.Competencia)
		sCmd.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(CStr(M_dDtIniVig), M_iClasseBD))
		sCmd.Append(" AND finCaracFolha = " & FPG.FolhaComplem)
		sCmd.Append(" AND finCodigoRubrica = " & BRD(56).Num)

		rsCertificado = goCnxA.Execute(sCmd.ToString(), , 0)

		If Not rsCertificado.EOF Then
			GoTo L_0079_Retorno
		End If

		sCmd.Clear()
		sCmd.Append("INSERT INTO FICHAFINANC_DETALHE_BENEF(")
		sCmd.Append(" finCodPessoa,")
		sCmd.Append(" finNroDependente,")
		sCmd.Append(" finTipoFolha,")
		sCmd.Append(" finTipoFolhaSecund,")
		sCmd.Append(" finDataCompet,")
		sCmd.Append(" finDtInicVigencia,")
		sCmd.Append(" finDtFimVigencia,")
		sCmd.Append(" finCaracFolha,")
		sCmd.Append(" finCodigoRubrica,")
		sCmd.Append(" finValorMonetario,")
		sCmd.Append(" finDataPagto,")
		sCmd.Append(" finCodFornecedor,")
		sCmd.Append(" finCodBeneficio,")
		sCmd.Append(" finBenefCPF,")
		sCmd.Append(" finBenefDataNascimento, finBenefCPFTitular")

		sCmd.Append(", finCodigoIdentificacao")
		sCmd.Append(", finCodigoIdentificacaoTipo")
		sCmd.Append(")")
		sCmd.Append(" VALUES (")
		sCmd.Append(PES.lCodPess & ",")
		sCmd.Append(rsFix_nDep.Value & ",")
		sCmd.Append("'" & Replace(FPG.CodFolhaApr, "'", "''") & "',")
		sCmd.Append("'" & Replace(FPG.CodFolha, "'", "''") & "',")
		sCmd.Append(FPG.Competencia & ",")
		sCmd.Append(oDll.CR_FormatDataEdit(CStr(M_dDtIniVig), M_iClasseBD, "") & ",")
		sCmd.Append(oDll.CR_FormatDataEdit(CStr(M_dDtFimVig), M_iClasseBD, "") & ",")
		sCmd.Append(FPG.FolhaComplem & ",")
		sCmd.Append(BRD(56).Num & ",")
		' The stored amount is the remainder sPerdEmp, not the share.
		sCmd.Append(oDll.CR_DesformatVlr(CStr(sPerdEmp)) & ",")
		sCmd.Append(oDll.CR_FormatDataEdit(M_dDtPagto, M_iClasseBD, "") & ",")
		sCmd.Append("'" & Replace(BFX_E(nEnder).CdPrestador, "'", "''") & "',")
		sCmd.Append("'" & Replace(CodBenef, "'", "''") & "',")
		' Entry 0 takes the person's CPF and other rows the dependent's. A blank birth date is
		' written as NULL.
		If rsFix_nDep.Value = 0 Then
			sCmd.Append("'" & Replace(PES.CPFNumeroDigito, "'", "''") & "',")
		Else
			sCmd.Append("'" & Replace("" & rsFix_CPFNumeroDigito.Value, "'", "''") & "',")
		End If
		If (Trim(DtNasc_Dep) = "") Then
			sCmd.Append("NULL,")
		Else
			sCmd.Append(oDll.CR_FormatDataEdit(DtNasc_Dep, M_iClasseBD, "") & ",")
		End If
		'IDENTIFICACAO TITULAR
		sCmd.Append("'" & Replace(PES.CPFNumeroDigito, "'", "''") & "'")

		'IDENTIFICACAO RELATORIO ARQUIVO
		sCmd.Append(",''")
		sCmd.Append(",2") 'CPF

		sCmd.Append(")")

		' For database class 2 the insert is queued and sent after the loop; otherwise it runs
		' immediately.
		If M_iClasseBD = 2 Then
			sbInsertHistTrabalho.AppendLine(sCmd.ToString() & ";")
			GoTo L_0079_Retorno
		End If
		goCnxA.Execute(sCmd.ToString())
		GoTo L_0079_Retorno

' Admission-time factor lookup for mode 2. It uses the table code sListaEmp alone, with the same
' company-then-"000" fallback as the salary route.
L_0079_Fator:
		CodEmpresaFxEtaria = FPG.CodEmpresa
L_0079_TabFator:
		' Cleared so factors from an earlier record are not reused; with no bracket the share is 0.
		dFatorMult = 0
		dFatorDiv = 1

		sCmd.Clear()
		sCmd.Append("SELECT * FROM TABELA_FAIXA WHERE tbfCodEmpresa='" & Replace(CodEmpresaFxEtaria, "'", "''") & "' ")
		sCmd.Append(" AND tbfCodTabela='" & Replace(sListaEmp, "'", "''") & "'")
		sCmd.Append(" AND tbfDtInicVigencia<=" & oDll.CR_FormatData(CStr(M_dDtFimVigOrig), M_iClasseBD))
		sCmd.Append(" ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC")

		rsFolha = goCnxA.Execute(sCmd.ToString(), , 0)

		oFix_LimitePrp = rsFolha.Fields("tbfValorLimiteSup")
		oFix_MultPrp = rsFolha.Fields("tbfFatorMultiplic")
		oFix_DivPrp = rsFolha.Fields("tbfFatorDivisao")

		If Not rsFolha.EOF Then
			Do While Not rsFolha.EOF
				ValorTotal = oDll.CR_fFormataValor(oFix_LimitePrp.Value)

				' The first row whose upper limit covers the month count supplies the factors. For
				' example, 18 months against limits 12, 24 and 36 picks the 24 row.
				If nQte_EmpAtivos <= ValorTotal Then
					dFatorMult = oDll.CR_fFormataValor(oFix_MultPrp.Value)
					dFatorDiv = oDll.CR_fFormataValor(oFix_DivPrp.Value)
					GoTo L_0079_Retorno
				End If
				rsFolha.MoveNext()
			Loop
			GoTo L_0079_Retorno
		End If

		If CodEmpresaFxEtaria <> FPG.CodEmpresa Or CodEmpresaFxEtaria = "000" Then
			GoTo L_0079_Erro20
		End If
		CodEmpresaFxEtaria = "000"
		GoTo L_0079_TabFator

' Return dispatcher: pops the code that the caller of the block just finished had pushed.
L_0079_Retorno:
		If oStack.Count = 0 Then
			Err.Raise(3)
		End If
		Select Case oStack.Pop()
			Case 1
				GoTo L_0079_ProxReg
			Case 2
				GoTo L_0079_Ret2
			Case 3
				GoTo L_0079_Ret3
			Case 4
				GoTo L_0079_Ret4
			Case 5
				GoTo L_0079_Ret5
			Case 6
				GoTo L_0079_Ret6
			Case 7
				GoTo L_0079_Ret7
			Case 8
				GoTo L_0079_Ret8
		End Select

	End Sub
End Module
