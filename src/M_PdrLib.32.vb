' Two routines driven by the variable-stack machine. The first takes four numeric arguments and
' validates them. It then walks one person's ConsigaLinx detail rows for a competence, deciding
' for each parcel how much goes into the payroll and which parcels get a pending notification. The
' second takes a table code, date, validity flag, base, value and two BVR slot indexes. It finds
' the bracket that covers the base and writes the computed amount and days into those slots. Both
' read arguments through M_s76Pop and M_SArg, filter by PES.lCodPess and FPG values, and report
' failure by setting M_fMaqRTErro.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports VBLibrary
Imports CRLib80
Imports CRLibFAD80
Imports CRSql80
Imports CRAudit80
Imports System.Text

Partial Module M_PdrLib

    '                     DECLARACAO DE VARIAVEIS GLOBAIS                         *
    '-- Variaveis da Maquina de Estados

    '-- Barramento de acesso a Pilha de Variáveis --
    '-- Barramento de Funções

    '-- Barramento de geração de arquivo de erro --

    Public Function f0096() As Double
        Dim rs As ADODB.Recordset = Nothing
        On Error GoTo TrataErro
        Dim sbSql As New StringBuilder()
        M_fMsgErro(0, "", crEnumTipoErro.crErroSistema, "")
        Dim vStatus As Object = Nothing
        Dim vStatusNotif As Object = Nothing
        Dim vPercDesc As Object = Nothing
        Dim vLimite As Object = Nothing
        ' Arguments come off in this order: limit, discount percentage, notification status, then
        ' status, each read from M_SArg.Num after its pop.
        M_s76Pop(1)
        vLimite = M_SArg.Num
        M_s76Pop(1)
        vPercDesc = M_SArg.Num
        M_s76Pop(1)
        vStatusNotif = M_SArg.Num
        M_s76Pop(1)
        vStatus = M_SArg.Num
        ' Status must be 1 to 3. Each failed check here sets -1 and the error flag, then leaves
        ' through Sair before any database work.
        If vStatus < 1 Or vStatus > 3 Then
            M_fMsgErro(0, "Status ConsigaLinx inválido!", crEnumTipoErro.crErroUsuario, "Função: AtualizaStatusParcelasConsigaLinx")
            GoTo ErroValidacao
        End If
        If vStatusNotif < 0 Or vStatusNotif > 7 Then
            M_fMsgErro(0, "Status Notificação ConsigaLinx inválido!", crEnumTipoErro.crErroUsuario, "Função: AtualizaStatusParcelasConsigaLinx")
            GoTo ErroValidacao
        End If
        If vPercDesc < 0 Or vPercDesc > 100 Then
            M_fMsgErro(0, "Percentual de desconto ConsigaLinx inválido!", crEnumTipoErro.crErroUsuario, "Função: AtualizaStatusParcelasConsigaLinx")
            GoTo ErroValidacao
        End If
        If vLimite <= 0 Then
            M_fMsgErro(0, "O valor limite de desconto deve ser maior que zero!", crEnumTipoErro.crErroUsuario, "Função: AtualizaStatusParcelasConsigaLinx")
            GoTo ErroValidacao
        End If
        ' When this table check is false, nothing is read or written and the function still
        ' returns 0.
        If M_f77ExisteColunaTabela("CONSIGALINX_INFORME_DETALHE", "*") Then
            sbSql.Append("SELECT ipdIdLote, ipdIdParcela, ipdValor FROM CONSIGALINX_INFORME_DETALHE ")
            sbSql.Append(" WHERE ipdCodPessoa = " & PES.lCodPess)
            sbSql.Append(" AND ipdCompetencia = " & FPG.CompetOriginal)
            ' Ordering by contract decides which parcels are fitted under the limit first when
            ' status is 2.
            sbSql.Append(" ORDER BY ipdIdContrato ASC")
            Dim fLote, fParcela, fValor As ADODB.Field
            Dim dTotal As Double
            Dim iStatusDesc As Integer
            ' The Field objects are bound once and reflect the current row as MoveNext advances.
            rs = goCnxA.Execute(sbSql.ToString(), , 0)
            fLote = rs.Fields(0)
            fParcela = rs.Fields(1)
            fValor = rs.Fields(2)
            dTotal = 0
            ' Statuses 1 and 3 keep this value for every row; only status 2 rewrites it row by
            ' row.
            iStatusDesc = CInt(vStatus)
            Do While Not rs.EOF
                Dim dValorFolha As Double = 0
                Dim vValorDesc As Object
                Select Case vStatus
                    Case 1
                        dValorFolha = CDbl(fValor.Value)
                    Case 2
                        ' Status 2 tries the full value, then the discounted value, then zero
                        ' against the running total. Example: limit 100, 50 percent, three parcels
                        ' of 60. The first fits whole (total 60, status 1), the second only
                        ' discounted to 30 (total 90, status 2), and the third fits neither way
                        ' (0, status 3).
                        vValorDesc = Math.Round(fValor.Value * vPercDesc / 100, 2)
                        If dTotal + fValor.Value <= vLimite Then
                            dValorFolha = CDbl(fValor.Value)
                            iStatusDesc = 1
                        ElseIf dTotal + vValorDesc <= vLimite Then
                            dValorFolha = CDbl(vValorDesc)
                            iStatusDesc = 2
                        Else
                            dValorFolha = 0
                            iStatusDesc = 3
                        End If
                    Case 3
                        dValorFolha = 0
                End Select
                ' The total holds only amounts placed in the payroll, so a reduced or skipped
                ' parcel leaves room for later ones.
                dTotal += dValorFolha
                sbSql.Clear()
                ' The amount is passed through CR_DesformatVlr before being embedded, and key
                ' values have single quotes doubled.
                sbSql.Append(String.Format("UPDATE CONSIGALINX_INFORME_DETALHE SET ipdStatusDesconto = {0}, ipdValorIncluidoNaFolha = {1} ", iStatusDesc, oDll.CR_DesformatVlr(CStr(dValorFolha))))
                sbSql.Append(String.Format(" WHERE ipdCodPessoa={0} AND ipdCompetencia = {1} AND ipdIdLote = '{2}' AND ipdIdParcela = '{3}'", PES.lCodPess, FPG.CompetOriginal, Replace(fLote.Value.ToString(), "'", "''"), Replace(fParcela.Value.ToString(), "'", "''")))
                goCnxA.Execute(sbSql.ToString())
                sbSql.Clear()
                ' Any earlier notification for the parcel is removed on every pass, so a rerun
                ' replaces rather than stacks this routine's notifications.
                sbSql.Append(String.Format("DELETE FROM CONSIGALINX_INFORME_NOTIFICA WHERE ipnIdLote = '{0}' AND ipnIdParcela = '{1}'", Replace(fLote.Value.ToString(), "'", "''"), Replace(fParcela.Value.ToString(), "'", "''")))
                goCnxA.Execute(sbSql.ToString())
                ' Only reduced (2) or excluded (3) parcels get a notification, stored with the
                ' notification status argument and ipnEnviado 0.
                If iStatusDesc = 2 Or iStatusDesc = 3 Then
                    sbSql.Clear()
                    sbSql.Append("INSERT INTO CONSIGALINX_INFORME_NOTIFICA (ipnIdLote, ipnIdParcela, ipnStatus, ipnEnviado")
                    sbSql.Append(String.Format(") VALUES ('{0}','{1}',{2}, 0)", Replace(fLote.Value.ToString(), "'", "''"), Replace(fParcela.Value.ToString(), "'", "''"), vStatusNotif))
                    goCnxA.Execute(sbSql.ToString())
                End If
                rs.MoveNext()
            Loop
        End If
        f0096 = 0
Sair:
        If Not rs Is Nothing Then
            rs.Close()
        End If
        rs = Nothing
        Exit Function
' A runtime error is reported and flagged, but the return value is never assigned on this path, so
' it stays at the Double default of 0.
TrataErro:
        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErroSistema, "Função: AtualizaStatusParcelasConsigaLinx")
        M_fMaqRTErro = True
        Resume Sair
ErroValidacao:
        f0096 = -1
        M_fMaqRTErro = True
        GoTo Sair
    End Function

    ''' <summary>
    ''' Prevents the JIT from inlining or optimizing this method.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub c0060()
        Dim rs As ADODB.Recordset = Nothing
        ' Emulates a return address: a code is pushed before jumping to CalculaFaixa, and the code
        ' popped at its end picks the label to jump back to.
        Dim stkRetorno As New Stack(Of Integer)()
        On Error GoTo TrataErro
        M_fMsgErro(0, "", crEnumTipoErro.crErroSistema, "")
        Dim dBase, dValor, dResult As Double
        Dim iDias As Integer
        Dim sFatorMult, sFatorDiv As Single
        Dim dLimiteSup, dSoma, dDeduzir As Double
        Dim sCodTabela As String = ""
        Dim vData As Object = Nothing
        Dim iVigExata As Short
        Dim dArgBase, dArgValor, dIdxValor As Double
        Dim iIdxDias As Integer
        Dim sbSql As New StringBuilder()
        Dim sCodEmpresa As String = ""
        ' Arguments come off last-first: day slot index, value slot index, value, base,
        ' exact-validity flag, date, and finally the table code.
        M_s76Pop(1)
        iIdxDias = CInt(M_SArg.Num)
        M_s76Pop(1)
        dIdxValor = M_SArg.Num
        M_s76Pop(1)
        dArgValor = M_SArg.Num
        M_s76Pop(1)
        dArgBase = M_SArg.Num
        M_s76Pop(1)
        iVigExata = CShort(M_SArg.Num)
        M_s76Pop(0)
        vData = M_SArg.Data
        M_s76Pop(2)
        sCodTabela = M_SArg.Str
        If Not IsDate(vData) Then
            M_fMsgErro(22, "", crEnumTipoErro.crErroUsuario, "Função: Enquadra(M)-" & vData)
            GoTo ErroValidacao
        End If
        If Len(sCodTabela) = 0 Then
            M_fMsgErro(120, "", crEnumTipoErro.crErroUsuario, "Função: Enquadra(M)-" & sCodTabela)
            GoTo ErroValidacao
        End If
        dBase = dArgBase
        dValor = dArgValor
        ' Both output slots are zeroed first, so validation or runtime errors, which skip
        ' RetornoFaixa, leave them at 0.
        BVR(iIdxDias).Num = 0
        BVR(CInt(dIdxValor)).Num = 0
        stkRetorno.Push(1)
        GoTo CalculaFaixa
RetornoFaixa:
        ' Reached only by the jump back from CalculaFaixa, with days and the capped, non-negative
        ' result.
        BVR(iIdxDias).Num = iDias
        BVR(CInt(dIdxValor)).Num = dResult
Sair:
        If Not rs Is Nothing Then
            rs.Close()
        End If
        rs = Nothing
        Exit Sub
TrataErro:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErroSistema, "Comando: EnquadraBenef(M)" & vData)
        Resume Sair
ErroValidacao:
        M_fMaqRTErro = True
        GoTo Sair
CalculaFaixa:
        sCodEmpresa = FPG.CodEmpresa
        Dim fLimiteSup, fFatorMult, fFatorDiv, fSoma, fDeduzir, fTeto, fDias As ADODB.Field
        Do
            sbSql.Clear()
            sbSql.Append("SELECT btfValorLimiteSup, btfFatorMultiplic, btfFatorDivisao, btfValorSoma, btfValorDeduzir, btfTeto, btfDias FROM BNF_TABELA_FAIXA  ")
            ' Quotes in the company and table codes are doubled before being embedded in the SQL
            ' text.
            sbSql.Append(" WHERE btfCodEmpresa='" & Replace(sCodEmpresa, "'", "''") & "' ")
            sbSql.Append(" AND btfCodTabela='" & Replace(sCodTabela, "'", "''") & "'")
            ' A zero flag takes the newest start date on or before the date. Any other value needs
            ' an exact start date.
            If Val(iVigExata) = 0 Then
                sbSql.Append(" AND btfDtInicVigencia=(SELECT MAX(btfDtInicVigencia) FROM BNF_TABELA_FAIXA WHERE btfCodEmpresa='" & Replace(sCodEmpresa, "'", "''") & "' AND btfCodTabela='" & Replace(sCodTabela, "'", "''") & "' AND btfDtInicVigencia<=" & oDll.CR_FormatData(CStr(vData), M_iClasseBD) & ")")
            Else
                sbSql.Append(" AND btfDtInicVigencia=" & oDll.CR_FormatData(CStr(vData), M_iClasseBD))
            End If
            ' Within the chosen start date, brackets are walked by ascending number, and the first
            ' whose upper limit is at least the base is used.
            sbSql.Append(" ORDER BY btfDtInicVigencia DESC, btfNroFaixa ASC")
            rs = goCnxA.Execute(sbSql.ToString(), , 0)
            fLimiteSup = rs.Fields(0)
            fFatorMult = rs.Fields(1)
            fFatorDiv = rs.Fields(2)
            fSoma = rs.Fields(3)
            fDeduzir = rs.Fields(4)
            fTeto = rs.Fields(5)
            fDias = rs.Fields(6)
            dResult = 0
            iDias = 0
            If Not rs.EOF Then
                Do While Not rs.EOF
                    dLimiteSup = CDbl(oDll.CR_fFormataValor(fLimiteSup.Value))
                    If dBase <= dLimiteSup Then
                        sFatorMult = CSng(oDll.CR_fFormataValor(fFatorMult.Value))
                        sFatorDiv = CSng(oDll.CR_fFormataValor(fFatorDiv.Value))
                        ' The result is value times multiplier over divisor, plus the add amount,
                        ' minus the deduction, capped at the ceiling. Example: value 200,
                        ' multiplier 1, divisor 2, add 10, deduct 5 gives 105, and a ceiling of 80
                        ' brings it to 80.
                        dResult = dValor * sFatorMult / sFatorDiv
                        dSoma = CDbl(oDll.CR_fFormataValor(fSoma.Value))
                        dDeduzir = CDbl(oDll.CR_fFormataValor(fDeduzir.Value))
                        dResult += dSoma - dDeduzir
                        If dResult > CDbl(oDll.CR_fFormataValor(fTeto.Value)) Then
                            dResult = CDbl(oDll.CR_fFormataValor(fTeto.Value))
                        End If
                        ' A null day count is taken as 0.
                        If Not IsDBNull(fDias.Value) Then
                            iDias = CInt(fDias.Value)
                        Else
                            iDias = 0
                        End If
                        Exit Do
                    End If
                    rs.MoveNext()
                Loop
                ' Any returned rows end the search, even when no bracket covers the base, in which
                ' case result and days stay 0.
                Exit Do
            End If
            ' With no rows for the company, the query repeats once with company code 000. If that
            ' also returns nothing, control jumps to the error handler, which sets the error flag.
            If sCodEmpresa = "000" Then
                GoTo TrataErro
            End If
            rs.Close()
            rs = Nothing
            sCodEmpresa = "000"
        Loop
        ' A negative result, for instance from a deduction larger than the computed amount, is
        ' floored at 0.
        If dResult < 0 Then
            dResult = 0
        End If
        ' An empty return stack raises error 3, which goes to the error handler.
        If stkRetorno.Count = 0 Then
            Err.Raise(3)
        End If
        Dim iRetorno As Integer = stkRetorno.Pop()
        If iRetorno = 1 Then
            GoTo RetornoFaixa
        End If
    End Sub

End Module
