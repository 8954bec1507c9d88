' Computes three counts for the current person over a date range laid out as two month rows: leave
' days that fall on working or type-4 calendar days, type-4 calendar days not on leave, and the
' number of type-4 calendar entries in the range as passed. Arguments come from the M_s76Pop stack
' through M_SArg, and results go into the BVR slots whose indexes were passed in. Labelled blocks
' act as subroutines: the caller pushes a return code on PilhaGoSub and jumps, and RetornoGoSub
' pops the code and jumps back. The blocks share M_iVetor, RSCalend and the period dates, and run
' in this order: type-4 count, calendar layout, then leaves.
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports VBRUN = Microsoft.VisualBasic.compatibility.vb6
Imports CR
Imports VBLibrary.VB6Methods
Imports ADODB

Partial Module M_PdrLib
	
	Sub c0075()
		
		Dim RSCalend As ADODB.Recordset
		' Holds return codes 1 to 4 for the labelled blocks; RetornoGoSub pops the top code to
		' choose the label to jump back to.
		Dim PilhaGoSub As New Stack(Of Integer)
		
		On Error GoTo TrataErro
		
		Dim SSQL As New System.Text.StringBuilder
		
		Dim iRet As Short
		iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")
		
		Dim S76DataFim As Object
		Dim S76DataInic As Object
		
		Dim iDia As Short
		Dim n, d, x As Short
		
		Dim DtIni As Object
		Dim DtFim As Object
		
		Dim iQtdTP, iQtdTA As Short
		Dim iUltimoDiaMes As Short
		Dim iUltimoDiaMesIni As Short
		Dim iMesFim As Short
		
		Dim RegrasPossiveis As String
		
		Dim InicioPeriodoVT As Object
		Dim FinalPeriodoVT As Object
		
		Dim iArg1, iArg2, iArg3 As Short
		Dim iMes As Short
		
		Dim lngPop As Object
		' Arguments come off in reverse push order: the three BVR slot indexes first, then the end
		' date, the start date and the string of accepted leave types.
		lngPop = M_s76Pop(1)
		iArg1 = M_SArg.Num
		lngPop = M_s76Pop(1)
		iArg2 = M_SArg.Num
		lngPop = M_s76Pop(1)
		iArg3 = M_SArg.Num
		
		lngPop = M_s76Pop(0)
		S76DataFim = M_SArg.Data
		
		lngPop = M_s76Pop(0)
		S76DataInic = M_SArg.Data
		
		lngPop = M_s76Pop(2)
		RegrasPossiveis = M_SArg.Str
		
		' Outputs are zeroed before validation, so a call that fails validation leaves zeros
		' rather than earlier values.
		BVR(iArg1).Num = 0
		BVR(iArg2).Num = 0
		BVR(iArg3).Num = 0
		
		If Not IsDate(S76DataInic) Then
			iRet = M_fMsgErro(22, "" & vbNullString, CRLib80.crEnumTipoErro.crErroUsuario, "DiasAfastadosComVT (Data Inicial)")
			GoTo SairErro
		End If
		
		If Not IsDate(S76DataFim) Then
			iRet = M_fMsgErro(22, "" & vbNullString, CRLib80.crEnumTipoErro.crErroUsuario, "DiasAfastadosComVT (Data Final)")
			GoTo SairErro
		End If
		
		' Equal dates give 0 and are allowed; only an end date before the start date is rejected.
		If DateDiff("d", S76DataInic, S76DataFim) < 0 Then
			iRet = M_fMsgErro(238, "" & vbNullString, CRLib80.crEnumTipoErro.crErroUsuario, "DiasAfastadosComVT  (Data Final < Data Inicial)")
			GoTo SairErro
		End If
		' Two rows of days 1 to 31, with index 0 unused: row 0 is the start month, and row 1 is
		' the end month when it differs. Cell codes: -1 outside the period, 0 working day, 1 day
		' off or branch holiday, 4 type-4 day, 2 leave on a 0 or 4 cell, 3 leave on any other
		' cell.
		M_iVetor = New Short(1, 31) {}
		
		DtIni = S76DataInic
		DtFim = S76DataFim
		
		iMes = Month(DtIni)
		iUltimoDiaMesIni = 0
		iQtdTP = 0
		iQtdTA = 0
		
		' The type-4 count runs before DtIni may move to the admission date, so it covers the
		' range as passed.
		PilhaGoSub.Push(1)
		GoTo ContaDiasTipo4
Retorno1:
		
		' Both sides are text in year/month/day order, so string order matches date order; if
		' admission is on or after F_dIniPesq, the period starts at admission.
		If CDate(PES.dtAdmissao).ToString("yyyy/MM/dd") >= Format6(F_dIniPesq, "yyyy/mm/dd", 0, 0) Then
			DtIni = PES.dtAdmissao
		End If
		
		PilhaGoSub.Push(2)
		GoTo MontaVetor
Retorno2:
		
		PilhaGoSub.Push(3)
		GoTo LeAfastamentos
Retorno3:
		
		' Only codes 2 and 4 are counted, so a type-4 day under a matching leave counts as leave,
		' not as type-4.
		For n = 0 To 1
			For d = 1 To 31
				If M_iVetor(n, d) = 2 Then
					iQtdTA = iQtdTA + 1
				ElseIf M_iVetor(n, d) = 4 Then
					iQtdTP = iQtdTP + 1
				End If
			Next d
		Next n
		
		BVR(iArg1).Num = iQtdTA
		BVR(iArg2).Num = iQtdTP
		BVR(iArg3).Num = iUltimoDiaMesIni
		
Sair: 
		' Every exit path comes here, so an open recordset is closed.
		If Not (RSCalend Is Nothing) AndAlso RSCalend.State = ADODB.ObjectStateEnum.adStateOpen Then
			RSCalend.Close()
		End If
		RSCalend = Nothing
		Exit Sub
		
TrataErro: 
		M_fMaqRTErro = True
		iRet = M_fMsgErro(Err.Number, Err.Description, CRLib80.crEnumTipoErro.crErroSistema, "DiasAfastadosComVT")
		Resume Sair
		
SairErro: 
		M_fMaqRTErro = True
		GoTo Sair
		
ContaDiasTipo4: 
		' This block also opens RSCalend, which MontaVetor and LeAfastamentos close before they
		' reopen it, so this block must run first.
		SSQL.Clear()
		SSQL.Append("SELECT Count(HC.TipoOcorrencia) AS FTP")
		SSQL.Append(" FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
		SSQL.Append(" WHERE HC.CodEmpresa=H.CodEmpresa")
		SSQL.Append(" AND HC.CodGrupo=H.CodGrupo")
		SSQL.Append(" AND HC.CodEmpresa=dcrCodEmpHorar")
		' Embedded quotes are doubled so that the code values stay inside their SQL string
		' literals.
		SSQL.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
		SSQL.Append(" AND H.CodHorario='" & Replace(BRD(17).Str, "'", "''") & "'")
		SSQL.Append(" AND HC.Dia BETWEEN " & oDll.CR_FormatData(DtIni, M_iClasseBD))
		SSQL.Append(" AND " & oDll.CR_FormatData(DtFim, M_iClasseBD))
		SSQL.Append(" AND HC.TipoOcorrencia=4")
		
		RSCalend = goCnxA.Execute(SSQL.ToString())
		
		If Not RSCalend.EOF AndAlso Not IsDBNull(RSCalend.Fields("FTP").Value) Then
			iUltimoDiaMesIni = RSCalend.Fields("FTP").Value
		End If
		GoTo RetornoGoSub
		
MontaVetor: 
		For n = 0 To 1
			For d = 1 To 31
				M_iVetor(n, d) = -1
			Next d
		Next n
		
		iMes = Month(DtIni)
		iMesFim = Month(DtFim)
		iDia = Day(DtIni)
		' A nonzero month difference means the range spans two months. For 28 Jan to 3 Feb, row 0
		' gets days 28 to 31 set to 0 and row 1 gets days 1 to 3. For 5 to 20 Mar, only row 0 days
		' 5 to 20 are set.
		If iMesFim - iMes Then
			iUltimoDiaMes = oDll.CR_fUltimoDiaMes(iMes, Year(DtIni))
		Else
			iUltimoDiaMes = Day(DtFim)
		End If
		For d = iDia To iUltimoDiaMes
			M_iVetor(0, d) = 0
		Next d
		
		If iMesFim - iMes Then
			For d = 1 To Day(DtFim)
				M_iVetor(1, d) = 0
			Next d
		End If
		
		'Pegar o tipo de ocorrencia
		SSQL.Clear()
		SSQL.Append("SELECT HC.TipoOcorrencia,HC.Dia ")
		SSQL.Append(" FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
		SSQL.Append(" WHERE HC.CodEmpresa=H.CodEmpresa")
		SSQL.Append(" AND HC.CodGrupo=H.CodGrupo")
		SSQL.Append(" AND HC.CodEmpresa=dcrCodEmpHorar")
		SSQL.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
		SSQL.Append(" AND H.CodHorario='" & Replace(BRD(17).Str, "'", "''") & "'")
		SSQL.Append(" AND HC.Dia BETWEEN " & oDll.CR_FormatData(DtIni, M_iClasseBD))
		SSQL.Append(" AND " & oDll.CR_FormatData(DtFim, M_iClasseBD))
		SSQL.Append(" ORDER BY HC.Dia ASC")
		
		RSCalend.Close()
		RSCalend = goCnxA.Execute(SSQL.ToString())
		
		Dim TipoOcor = RSCalend.Fields(0)
		Dim DiaOcor = RSCalend.Fields(1)
		
		' Type-4 entries become 4 and all other occurrence types become 1; a day whose month
		' differs from the start month goes to row 1.
		While Not (((RSCalend.EOF))) = True
			If (TipoOcor.Value <> 4) Then
				If (Month(DiaOcor.Value) - iMes) Then
					M_iVetor(1, (Day(DiaOcor.Value))) = 1
				Else
					M_iVetor(0, (Day(DiaOcor.Value))) = 1
				End If
			Else
				If (Month(DiaOcor.Value) - iMes) Then
					M_iVetor(1, (Day(DiaOcor.Value))) = 4
				Else
					M_iVetor(0, (Day(DiaOcor.Value))) = 4
				End If
			End If
			RSCalend.MoveNext()
			System.Windows.Forms.Application.DoEvents()
		End While
		
		SSQL.Clear()
		SSQL.Append("select Dia from FILIAL_CALENDARIO")
		SSQL.Append(" where CodEmpresa = '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
		SSQL.Append(" and NroFilial = " & PES.iNroFilial & "")
		SSQL.Append(" AND Dia BETWEEN " & oDll.CR_FormatData(DtIni, M_iClasseBD))
		SSQL.Append(" AND " & oDll.CR_FormatData(DtFim, M_iClasseBD))
		
		RSCalend.Close()
		RSCalend = goCnxA.Execute(SSQL.ToString())
		
		' Branch calendar days overwrite earlier marks with 1, so a branch holiday is not counted
		' as a type-4 day.
		While RSCalend.EOF = False
			If (Month(RSCalend.Fields("dia").Value) - iMes) Then
				M_iVetor(1, (Day(RSCalend.Fields("dia").Value))) = 1
			Else
				M_iVetor(0, (Day(RSCalend.Fields("dia").Value))) = 1
			End If
			
			RSCalend.MoveNext()
		End While
		GoTo RetornoGoSub
		
LeAfastamentos: 
		SSQL.Clear()
		SSQL.Append("SELECT hafTipoAfastamento, hafDataInicioAfast, hafDataRetorno FROM HIST_AFASTAMENTO")
		SSQL.Append(" WHERE hafCodPessoa=" & PES.lCodPess & "")
		SSQL.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(DtFim, M_iClasseBD))
		' Selects leaves that overlap the period, including open leaves with no return date.
		SSQL.Append(" AND (hafDataRetorno is Null or hafDataRetorno >=" & oDll.CR_FormatData(DtIni, M_iClasseBD) & ")")
		SSQL.Append(" ORDER BY hafDataInicioAfast ASC")
		
		RSCalend.Close()
		RSCalend = goCnxA.Execute(SSQL.ToString())
		
		Dim TipoAfast = RSCalend.Fields(0)
		Dim DtIniAfast = RSCalend.Fields(1)
		Dim DtFimAfast = RSCalend.Fields(2)
		
		If RSCalend.EOF Then
			GoTo RetornoGoSub
		End If
		
		While (((RSCalend.EOF))) <> True
			' InStr returns the position of the leave type within RegrasPossiveis, so any nonzero
			' position (a substring match) accepts the leave.
			If InStr(1, RegrasPossiveis, TipoAfast.Value) Then
				' The leave is clipped to the period: a leave from 5 Mar with no return date,
				' checked against 10 to 25 Mar, is marked from 10 to 25 Mar.
				If (DateDiff("d", DtIni, DtIniAfast.Value) < 0) Then
					InicioPeriodoVT = DtIni
				Else
					InicioPeriodoVT = DtIniAfast.Value
				End If
				If IsDBNull(DtFimAfast.Value) = True Then ' Afastado Atualmente
					FinalPeriodoVT = DtFim
				ElseIf (DateDiff("d", DtFimAfast.Value, DtFim) < 0) Then
					FinalPeriodoVT = DtFim
				Else
					FinalPeriodoVT = DtFimAfast.Value
				End If
				
				PilhaGoSub.Push(4)
				GoTo MarcaPeriodoVT
			End If
Retorno4:
			RSCalend.MoveNext()
		End While
		GoTo RetornoGoSub
		
MarcaPeriodoVT: 
		' Only working (0) and type-4 (4) cells become 2 and count as leave; any other value,
		' including a day already marked 2, becomes 3 and is not counted.
		If Month(InicioPeriodoVT) <> Month(FinalPeriodoVT) Then
			For iDia = (Day(InicioPeriodoVT)) To oDll.CR_fUltimoDiaMes(Month(InicioPeriodoVT), (Year(InicioPeriodoVT)))
				If (M_iVetor(0, iDia) = 0) Or (M_iVetor(0, iDia) = 4) Then
					M_iVetor(0, iDia) = 2
				Else
					M_iVetor(0, iDia) = 3
				End If
			Next iDia
			For iDia = 1 To (Day(FinalPeriodoVT))
				If (M_iVetor(1, iDia) = 0) Or (M_iVetor(1, iDia) = 4) Then
					M_iVetor(1, iDia) = 2
				Else
					M_iVetor(1, iDia) = 3
				End If
			Next iDia
		Else
			' A single-month leave goes to row 0 only when its month matches the start month of
			' the period.
			If iMes = Month(InicioPeriodoVT) Then
				x = 0
			Else
				x = 1
			End If
			For iDia = (Day(InicioPeriodoVT)) To (Day(FinalPeriodoVT))
				If (M_iVetor(x, iDia) = 0) Or (M_iVetor(x, iDia) = 4) Then
					M_iVetor(x, iDia) = 2
				Else
					M_iVetor(x, iDia) = 3
				End If
			Next iDia
		End If
		
RetornoGoSub: 
		' An empty stack means a block was reached without a push; error 3 sends control to
		' TrataErro.
		If PilhaGoSub.Count = 0 Then
			Err.Raise(3)
		End If
		Select Case PilhaGoSub.Pop()
			Case 1
				GoTo Retorno1
			Case 2
				GoTo Retorno2
			Case 3
				GoTo Retorno3
			Case 4
				GoTo Retorno4
		End Select
		
	End Sub
	
End Module
