' Runtime functions that take their arguments through M_s76Pop and answer either from a query on
' goCnxA or from the in-memory Cmp array. After each pop, the value is read from M_SArg: .Num for
' selector 1, .Data for 0 and .Str for 2. Each function first calls M_fMsgErro with code 0. On
' failure, the value-returning functions report through M_fMsgErro, set M_fMaqRTErro to True and
' still return a result. The last function loads benefit plan bands into BNF_E, one entry per
' benefit, and BFX_E, whose rows are chained per benefit through Rlink.
Option Strict Off
Option Explicit On

Imports CRLib80
Imports CRLibFAD80
Imports CRAudit80
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports FileIO = Microsoft.VisualBasic.FileIO
Imports System.Text


Partial Module M_PdrLib

    '----------------------------------
    '20/02/2012 - 3312
    '----------------------------------
    'Benef. Hdr + faixas


    Function f0035() As Double
        Dim rs As Recordset
        On Error GoTo MsgErr

        Dim sMensParam As New System.Text.StringBuilder

        Dim iRetorno As Short
        iRetorno = M_fMsgErro(0, "", crError, "")

        Dim dIndice As Double


        Dim iFator As Double
		Dim sData As String = ""
		Dim sStr As String = ""

		' Arguments are taken in pop order: first the fallback number, then the date, then the
		' index code. If the lookup cannot be made, the fallback number is what the function
		' returns.
		M_s76Pop(1) 'Valor
		iFator = M_SArg.Num
        M_s76Pop(0) 'Data
        sData = M_SArg.Data
		M_s76Pop(2) 'Codigo de Indice
		sStr = M_SArg.Str

        ' An empty code or an invalid date skips the query. MsgRTErro then returns the fallback
        ' number with M_fMaqRTErro set, and rs is still Nothing there.
        If Len(sStr) = 0 Then
            iRetorno = M_fMsgErro(242, "", crWarning, "Função: IndEconomico")
            GoTo MsgRTErro
        End If

        If Not IsDate(sData) Then
            iRetorno = M_fMsgErro(22, "", crWarning, "Função: IndEconomico")
            GoTo MsgRTErro
        End If

        sMensParam.Append("SELECT ifaValorIndice, ifaFatorMultiplicacao, ifaFatorDivisao FROM INDICE_FATOR WHERE ")
        ' Single quotes in the code are doubled so the text stays inside the SQL literal. The date
        ' is rendered by CR_FormatData for the database class in M_iClasseBD.
        sMensParam.Append(" ifaCodIndicEconomico='" & Replace(sStr, "'", "''") & "'")
        sMensParam.Append(" AND ifaDtInicVigencia=" & oDll.CR_FormatData(sData, M_iClasseBD))

        dIndice = 0

        rs = goCnxA.Execute(sMensParam.ToString)

        ' Only the first matching row is used, and the result is value times multiplier divided by
        ' divisor before CR_fFormataValor. For example, value 2.5, multiplier 10 and divisor 100
        ' give 0.25. With no row for that code and date, the fallback number is returned
        ' unchanged.
        If Not rs.EOF Then
            dIndice = oDll.CR_fFormataValor(rs.Fields("ifaValorIndice").Value * rs.Fields("ifaFatorMultiplicacao").Value / rs.Fields("ifaFatorDivisao").Value)
        Else
            dIndice = VB.Val(iFator)
        End If

        f0035 = dIndice

MsgRTFim:

        ' The guard is needed because the validation path reaches this label without ever opening
        ' rs.
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function
MsgErr:
        iRetorno = M_fMsgErro(Err.Number, Err.Description, crError, "Função: IndEconomico")

        M_fMaqRTErro = True
        ' Runtime errors also yield the fallback number, so callers always receive a value
        ' together with the error flag.
        f0035 = VB.Val(iFator)
        Resume MsgRTFim

MsgRTErro:

        f0035 = VB.Val(iFator)

        M_fMaqRTErro = True
        GoTo MsgRTFim

    End Function

    Function f0038() As Object
        On Error GoTo MsgErr

        Dim i As Short
        Dim iIndCmp As Short = -1
        Dim iRet As Short

        Dim iTipo As Short
        Dim iTamanho As Short
        Dim iComponente As Short

        iRet = M_fMsgErro(0, "", crError, "")

        ' Pops the size, the type and the component number in that order. The component number is
        ' matched against Cmp(i).NroCmp, and the first match wins.
        M_s76Pop(1) 'Tamanho
        iTamanho = M_SArg.Num
        M_s76Pop(1) 'Tipo
        iTipo = M_SArg.Num
        M_s76Pop(1) 'Nro de Componente
        iComponente = M_SArg.Num

        For i = 0 To UBound(Cmp)
            If VB.Val(iComponente) = Cmp(i).NroCmp Then
                iIndCmp = i
                Exit For
            End If
        Next

        ' When no component matches, types 0 and 2 give an empty string and every other type gives
        ' 0.
        If iIndCmp = -1 Then
            Select Case VB.Val(iTipo)
                Case 0, 2
                    Return ""
                Case Else
                    Return 0
            End Select
        Else
            Select Case VB.Val(iTipo)
                ' Type 0 returns the stored value as a dd/MM/yyyy date, or an empty string for
                ' DBNull.
                Case 0
                    If IsDBNull(Cmp(iIndCmp).Valor) Then
                        Return ""
                    Else
                        Return CDate(Cmp(iIndCmp).Valor).ToString("dd/MM/yyyy")
                    End If
                Case 2
                    If Cmp(iIndCmp).Valor = "" Then
                        Return ""
                    Else
                        ' Type 2 returns the text uppercased and cut to the requested size, capped
                        ' at 32 characters. A size of 40 keeps 32 characters, and a size of 5
                        ' turns "abcdefg" into "ABCDE".
                        If VB.Val(iTamanho) > 32 Then
                            Return UCase(Microsoft.VisualBasic.Left(CStr(Cmp(iIndCmp).Valor), 32))
                        Else
                            Return UCase(Microsoft.VisualBasic.Left(CStr(Cmp(iIndCmp).Valor), VB.Val(iTamanho)))
                        End If
                    End If
                Case Else 'Numérico ou valor ref da tabela
                    Return Cmp(iIndCmp).Valor
            End Select

        End If

MsgRTFim:

        Exit Function
MsgErr:
        ' On error the result is an empty string whatever the requested type was.
        f0038 = ""
        iRet = M_fMsgErro(Err.Number, Err.Description, crError, "Campo de Usuário")

        M_fMaqRTErro = True
        Resume MsgRTFim
    End Function

    Function f0074() As String
        On Error GoTo MsgErr

        Dim iRetorno As Short
        Dim iIndCp As Short
        Dim iIndGef As Short
        Dim sChave As String = ""
        Dim iModulo As Short
        Dim sValor As String = ""

        iRetorno = M_fMsgErro(0, "", crError, "")

        ' Pops the component index, the GEF parameter position, the search key and the module in
        ' that order, then passes all four to CR_fGetParamGEF. The result is sValor, trimmed after
        ' the call.
        M_s76Pop(1) 'Componente 
        iIndCp = M_SArg.Num
        M_s76Pop(1) 'Posição do parametro de GEF 
        iIndGef = M_SArg.Num

        M_s76Pop(2) 'chave de pesquisa
        sChave = M_SArg.Str
        M_s76Pop(1) 'Módulo 
        iModulo = M_SArg.Num

        iRetorno = M_fMsgErro(0, "", crError, "")

        iRetorno = oFAD.CR_fGetParamGEF(iModulo, sChave, iIndGef, iIndCp, sValor)

        Return Trim(sValor)


MsgRTFim:

        Exit Function
MsgErr:
        f0074 = ""
        iRetorno = M_fMsgErro(Err.Number, Err.Description, crError, "Busca Parâmetro")
        M_fMaqRTErro = True
        Resume MsgRTFim
    End Function

    Function f0043() As String
        On Error GoTo MsgErr

        Dim iRet As Short
        Dim rs As Recordset

        Dim sTipoSaida As String = ""
        Dim sWork As System.Text.StringBuilder = New System.Text.StringBuilder

        iRet = M_fMsgErro(0, "", crError, "")

        ' An empty movement type returns an empty string before any query is built.
        M_s76Pop(2) 'str/tipo de movimentação
        sTipoSaida = M_SArg.Str

        If sTipoSaida = "" Then
            Return ""
        End If

        sWork.Append("SELECT hmvDataMovimentacao ")
        sWork.Append(" FROM HIST_MOVIMENTACAO")
        sWork.Append(" WHERE hmvCodPessoa=" & PES.lCodPess)
        sWork.Append(" AND hmvTipoMovimentacao='" & Replace(sTipoSaida, "'", "''") & "'")
        ' Descending date order makes the first row the most recent movement of this type for
        ' PES.lCodPess. No row gives an empty string.
        sWork.Append(" ORDER BY hmvDataMovimentacao DESC")

        rs = goCnxA.Execute(sWork.ToString)
        If rs.EOF Then
            f0043 = ""
        Else
            f0043 = CDate(rs.Fields("hmvDataMovimentacao").Value).ToString("dd/MM/yyyy")
        End If

MsgRTFim:

        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function
MsgErr:
        iRet = M_fMsgErro(Err.Number, Err.Description, crError, "Comando: DataTransfer")

        M_fMaqRTErro = True
        Resume MsgRTFim
    End Function

	Function f0047() As Short
		On Error GoTo MsgErr
		
		Dim sWork As System.Text.StringBuilder = New System.Text.StringBuilder
		Dim iRet As Short
        Dim rs As Recordset
		Dim swDias As Single
        Dim swDataIni As Object
        Dim swDataFim As Object

        Dim iTipoDias As Short
        Dim sDataPeriodo As String = ""
        Dim sDataCalc As String = ""

        Dim rsAfasta0 As Field
        Dim rsAfasta1 As Field
		
		iRet = M_fMsgErro(0, "", crError, "")
		
		swDias = 0
        swDataIni = Nothing
        swDataFim = Nothing

        ' Pops the type, then the period end date, then the calculation start date. The window
        ' runs from sDataCalc to sDataPeriodo, inclusive at both ends.
        M_s76Pop(1) 'tipo de cálculo
        iTipoDias = M_SArg.Num
        M_s76Pop(0)
        sDataPeriodo = M_SArg.Data
        M_s76Pop(0)
        sDataCalc = M_SArg.Data

        If Not IsDate(sDataCalc) Then
            iRet = M_fMsgErro(22, "", crWarning, "Função: DiasAfastados")
            GoTo MsgRTErro
        End If

        If Not IsDate(sDataPeriodo) Then
            iRet = M_fMsgErro(22, "", crWarning, "Função: DiasAfastados")
            GoTo MsgRTErro
        End If

        ' A period end earlier than the start date is rejected with message 238. The function then
        ' returns 0 with M_fMaqRTErro set.
        If DateDiff("d", sDataCalc, sDataPeriodo) < 0 Then
            iRet = M_fMsgErro(238, "", crWarning, "Função: DiasAfastados")
            GoTo MsgRTErro
        End If

        sWork.Append("SELECT hafDataInicioAfast, hafDataRetorno")
        sWork.Append(" FROM HIST_AFASTAMENTO")

        ' Type 1, which the inline comment marks as vacation, joins TIPO_AFASTAMENTO and keeps
        ' only leave types with tafAfetaFerias 1 or 3. Any other type counts every leave record of
        ' the person.
        If iTipoDias = 1 Then 'férias
            sWork.Append(" ,TIPO_AFASTAMENTO")
            sWork.Append(" WHERE hafTipoAfastamento=tafTipoAfastamento")
            sWork.Append(" AND (tafAfetaFerias=1 OR tafAfetaFerias=3)")
            sWork.Append(" AND hafCodPessoa=" & PES.lCodPess)
        Else
            sWork.Append(" WHERE hafCodPessoa=" & PES.lCodPess)
        End If
        ' Keeps leaves that start on or before the period end and that are either still open (null
        ' return date) or return on or after the start date, so every row overlaps the window.
        sWork.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(sDataPeriodo, M_iClasseBD))
        sWork.Append(" AND (hafDataRetorno is Null or hafDataRetorno >=" & oDll.CR_FormatData(sDataCalc, M_iClasseBD) & ")")
        sWork.Append(" ORDER BY hafDataInicioAfast ASC")

        rs = goCnxA.Execute(sWork.ToString)

        ' The Field objects are bound once and follow the current row, so each MoveNext changes
        ' what they read.
        rsAfasta0 = rs.Fields(0)
        rsAfasta1 = rs.Fields(1)

        If rs.EOF Then
            f0047 = 0
            GoTo MsgRTFim
        End If
		
		Do While rs.EOF = False
            ' Each leave is clipped to the window and counted inclusively. For a window of 01/03
            ' to 31/03, a leave from 25/02 to 05/03 becomes 01/03 to 05/03, which is 5 days.
            ' Overlapping records are each added in full.
            If DateDiff("d", sDataCalc, rsAfasta0.Value) < 0 Then
                swDataIni = sDataCalc
            Else
                swDataIni = rsAfasta0.Value
            End If
			
            If IsDBNull(rsAfasta1.Value) Then
                swDataFim = sDataPeriodo
            Else
                If DateDiff("d", rsAfasta1.Value, sDataPeriodo) < 0 Then
                    swDataFim = sDataPeriodo
                Else
                    swDataFim = rsAfasta1.Value
                End If
            End If

            swDias = swDias + (DateDiff("d", swDataIni, swDataFim) + 1)
            rs.MoveNext()
        Loop

        f0047 = swDias

MsgRTFim:

        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function
MsgErr:
        iRet = M_fMsgErro(Err.Number, Err.Description, crError, "Função: DiasAfastados")

        M_fMaqRTErro = True
        Resume MsgRTFim

MsgRTErro:

        M_fMaqRTErro = True
        GoTo MsgRTFim

    End Function

#Region "Carga de Benefícios"


    Function M_fCarregaBenefEstend() As Boolean

        ' The stack imitates GoSub. A code is pushed before each jump to loopOUT or loopIN, and
        ' retornoSub pops it to decide where control resumes: 1 goes to retOUT, 2 to retIN and 3
        ' to MsgRTFim.
        Dim dIN As New System.Collections.Generic.Stack(Of Int32)
        On Error GoTo MsgErr

        Dim rs As Recordset

        Dim sWork As System.Text.StringBuilder = New System.Text.StringBuilder

        Dim iRet As Short
        Dim sCdBnf As String = ""
        Dim iCtBnf As Short = -1
        Dim iCtBnfFx As Short = -1
        Dim iFxAns As Short = -1
        Dim iEnder As Short = 0
        M_fCarregaBenefEstend = True

        iRet = M_fMsgErro(0, "", crError, "")

        sWork.Append("SELECT bpvCodbeneficio, bpvCodPlano, bpvTipoBeneficiario, bpvNrofaixa, bpvValor, bpvIdadeInicial, bpvIdadeLimite, ")
        sWork.Append(" bnpAnoMes, bpvPercEmpresa, bnfAssistMedica, bnfCodPrestador ")
        sWork.Append(" FROM BNF_PLANO_VALOR,BNF_BENEFICIO_PLANO,EMPRESA_DESCRITOR, BENEFICIO")
        sWork.Append(" WHERE bpvCodEmpresa = bnpCodEmpresa")
        sWork.Append(" And bpvCodEmpresa=dcrCodEmpBenef")
        sWork.Append(" And bpvCodBeneficio = bnpCodBeneficio")
        sWork.Append(" And bnpCodEmpresa=bnfCodEmpresa")
        sWork.Append(" And bnpCodBeneficio = bnfCodBeneficio")
        '28/04/2009
        sWork.Append(" And bpvCodPlano = bnpCodPlano")
        '28/04/2009

        sWork.Append(" And dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        ' Ordering by benefit keeps each benefit's rows contiguous, which the single pass relies
        ' on to close one benefit when the code changes.
        sWork.Append(" ORDER BY bpvCodBeneficio,bpvCodPlano,bpvTipoBeneficiario, bpvNroFaixa")

        rs = goCnxA.Execute(sWork.ToString)

        Dim rsBPV0 As ADODB.Field = rs.Fields(0)
        Dim rsBPV1 As ADODB.Field = rs.Fields(1)
        Dim rsBPV2 As ADODB.Field = rs.Fields(2)
        Dim rsBPV3 As ADODB.Field = rs.Fields(3)
        Dim rsBPV4 As ADODB.Field = rs.Fields(4)
        Dim rsBPV5 As ADODB.Field = rs.Fields(5)
        Dim rsBPV6 As ADODB.Field = rs.Fields(6)
        Dim rsBPV7 As ADODB.Field = rs.Fields(7)
        Dim rsBPV8 As ADODB.Field = rs.Fields(8)
        Dim rsBPV9 As ADODB.Field = rs.Fields(9)
        Dim rsBPV10 As ADODB.Field = rs.Fields(10)

        ' Both arrays are reset first. With no rows they keep one empty element and the function
        ' still returns True.
        ReDim BNF_E(0)
        ReDim BFX_E(0)

        If rs.EOF Then GoTo MsgRTFim

        'primeiro beneficio
		sCdBnf = UCase(rsBPV0.Value)
        Do While rs.EOF = False
			' When the benefit code changes, loopOUT stores the previous code with its first-row
			' index. retOUT then starts the new benefit at the next BFX_E slot and clears iFxAns
			' so Rlink chains never cross benefits.
			If UCase(rsBPV0.Value) <> sCdBnf Then
                dIN.Push(1)
                GoTo loopOUT
retOUT:
                sCdBnf = UCase(rsBPV0.Value)
                iEnder = iCtBnfFx + 1
                iFxAns = -1
            End If

            dIN.Push(2)
            GoTo loopIN

retIN:
            rs.MoveNext()
            System.Windows.Forms.Application.DoEvents()
        Loop
        ' After the last row, the final benefit still has to be stored, so code 3 sends loopOUT
        ' through retornoSub to the exit.
        dIN.Push(3)
        GoTo loopOUT

MsgRTFim:

        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function
MsgErr:
        iRet = M_fMsgErro(Err.Number, Err.Description, crError, "Carga Benefícios")

        M_fCarregaBenefEstend = False
        Resume MsgRTFim
' Records one benefit and grows BNF_E one slot at a time. Ender is the BFX_E index of its first
' row: if benefit A has rows 0 and 1 and benefit B has row 2, then A gets Ender 0 and B gets Ender
' 2.
loopOUT:
        iCtBnf = iCtBnf + 1
        If iCtBnf > UBound(BNF_E) Then
            ReDim Preserve BNF_E(iCtBnf)
        End If
		BNF_E(iCtBnf).CdBenef = UCase(sCdBnf)
        BNF_E(iCtBnf).Ender = iEnder
        GoTo retornoSub
loopIN:
        iCtBnfFx = iCtBnfFx + 1
        If iCtBnfFx > UBound(BFX_E) Then
            ReDim Preserve BFX_E(iCtBnfFx)
        End If
		BFX_E(iCtBnfFx).CdPlano = UCase(rsBPV1.Value)
        BFX_E(iCtBnfFx).TpBenef = rsBPV2.Value
        BFX_E(iCtBnfFx).NFaixa = rsBPV3.Value
        BFX_E(iCtBnfFx).Valor = oDll.CR_fFormataValor(rsBPV4.Value)
        BFX_E(iCtBnfFx).IdInicio = rsBPV5.Value
        BFX_E(iCtBnfFx).IdLimite = rsBPV6.Value
        ' A null or zero bnpAnoMes stores 0, and any other value stores 1.
        If IsDBNull(rsBPV7.Value) Then
            BFX_E(iCtBnfFx).IdAnoMes = 0
        ElseIf rsBPV7.Value = 0 Then
            BFX_E(iCtBnfFx).IdAnoMes = 0
        Else
            BFX_E(iCtBnfFx).IdAnoMes = 1
        End If
        If IsDBNull(rsBPV8.Value) Then
            BFX_E(iCtBnfFx).PercEmp = 0
        Else
            BFX_E(iCtBnfFx).PercEmp = oDll.CR_fFormataValor(rsBPV8.Value)
        End If
        ' Concatenation turns a null AssistMedica into "0" and a null CdPrestador into an empty
        ' string.
        BFX_E(iCtBnfFx).AssistMedica = 0 & rsBPV9.Value
        BFX_E(iCtBnfFx).CdPrestador = "" & rsBPV10.Value
        ' Each new row ends its chain with -1, and the previous row of the same benefit is pointed
        ' at it. In the example, BFX_E(0).Rlink becomes 1, while rows 1 and 2 keep -1.
        BFX_E(iCtBnfFx).Rlink = -1
        If iFxAns <> -1 Then
            BFX_E(iFxAns).Rlink = iCtBnfFx
        End If
        iFxAns = iCtBnfFx

retornoSub:
        ' An empty stack means a jump arrived without a return code. Raising error 3 sends control
        ' to MsgErr, which makes the load return False.
        If dIN.Count = 0 Then
            Err.Raise(3)
        End If

        Select Case dIN.Pop()
            Case 1
                GoTo retOUT
            Case 2
                GoTo retIN
            Case 3
                GoTo MsgRTFim
        End Select

    End Function
#End Region


End Module
