' Sums payroll rubric values from the financial-record tables through ADO queries on goCnxA, using
' the current person (PES) and payroll (FPG) shared by the module. f0020 totals one rubric over a
' window running from a reference date to the end of its month, either for the current person or
' for persons linked to a multi-contract code. f0021 pops its three arguments from the argument
' stack and looks back up to three competence months for an earlier payroll header of the same
' kind. It passes the first acceptable header to f0014 for the total. Both report problems through
' M_fMsgErro and set M_fMaqRTErro, so callers must check that flag because a result of 0 can also
' mean failure.
Imports System.Text
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports VBLibrary.VB6Methods
Imports CRLib80
Imports CRLibFAD80
Partial Module M_PdrLib
    ''' <summary>
    ''' iCompMes picks the summed column, iTpRefTotaliz picks whether the window applies to validity
    ''' start or payment date, and lCodContrato with fTpValor picks whose rows count.
    ''' </summary>
    Public Function f0020(ByVal fTpValor As Short, ByVal lCodContrato As Integer, ByVal iCompMes As Short, ByVal iTpRefTotaliz As Short, ByVal sDataRef As Object, ByVal iCodFolhaRubrica As Short) As Double
        'Objetivo: Totalizar uma rubrica de Calculo na qual esta inserida a FP Atual
        On Error GoTo L_TrataErro
        Dim sSQL As New StringBuilder
        Dim rc As Recordset
        Dim dValor As Double
        Dim sData As Object, sCodantes As Object
        Dim dDataFim As Object
        M_fMsgErro()
        ' An invalid date jumps to L_0007 before any query, so rc is still Nothing and the cleanup
        ' skips Close.
        If Not IsDate(sDataRef) Then
            M_fMsgErro(22, , crDanger, "Função: Totaliza")
            GoTo L_0007
        End If

        'Aqui determinara o ultimo dia do mes
        dDataFim = oDll.CR_fUltimoDiaMes(Month((sDataRef)), Year((sDataRef))) & "/" & Month((sDataRef)) & "/" & Year((sDataRef))
        ' When the month and year match, the end is cut to the original end of validity (type 0) or to
        ' the payment date.
        If Val(iTpRefTotaliz) = 0 Then
            ' Only month and year are compared, so any reference date in that month narrows the
            ' end to this date; other months keep the month-end default.
            If Month((sDataRef)) = Month((FPG.DtFimVigOrig)) And Year((sDataRef)) = Year((FPG.DtFimVigOrig)) Then
                dDataFim = FPG.DtFimVigOrig
            End If
        Else
            If Month((sDataRef)) = Month((M_dDtPagto)) And Year((sDataRef)) = Year((M_dDtPagto)) Then
                dDataFim = M_dDtPagto
            End If
        End If

        'Esse SQL obtem o total Calculado
        If Val(iCompMes) = 0 Then
            sSQL.Append("SELECT sum(finValorReferencia) AS S ") 'Soma os valores mensais
        Else
            '  Esse SQL obtem o total efetivamente pago
            sSQL.Append("SELECT sum(finValorMonetario) AS S ") 'Valor Total Mensal Monetizado
        End If
        If Val(lCodContrato) = 0 Then
            sSQL.Append(" FROM FICHAFINANC_HEADER,FICHAFINANC_DETALHE ")
            sSQL.Append(" WHERE fihCodPessoa=" & CStr(PES.lCodPess))
            sSQL.Append(" AND fihCodPessoa=finCodPessoa")
            sSQL.Append(" AND fihDataCompet=finDataCompet")
            sSQL.Append(" AND fihTipoFolha=finTipoFolha")
            sSQL.Append(" AND fihTipoFolhaSecund=finTipoFolhaSecund")
            sSQL.Append(" AND fihDtInicVigencia=finDtInicVigencia")
            sSQL.Append(" AND fihCaracFolha=finCaracFolha")
        Else
            'Com MultiContrato
            sSQL.Append(" FROM FICHAFINANC_HEADER,FICHAFINANC_DETALHE,MULTI_CONTRATO ")
            ' fTpValor = 1 counts only the contract's other persons; any other value counts every
            ' person of the contract, the current one included.
            If Val(fTpValor) = 1 Then
                sSQL.Append(" WHERE fihCodPessoa <> " & CStr(PES.lCodPess))
                sSQL.Append(" AND fihCodPessoa=finCodPessoa")
            Else
                sSQL.Append(" WHERE fihCodPessoa=finCodPessoa")
            End If
            sSQL.Append(" AND fihDataCompet=finDataCompet")
            sSQL.Append(" AND fihTipoFolha=finTipoFolha")
            sSQL.Append(" AND fihTipoFolhaSecund=finTipoFolhaSecund")
            sSQL.Append(" AND fihDtInicVigencia=finDtInicVigencia")
            sSQL.Append(" AND fihCaracFolha=finCaracFolha")
            sSQL.Append(" AND mltCodPessoaInterno=fihCodPessoa")
            sSQL.Append(" AND mltCodPessoaInterno=finCodPessoa")
            sSQL.Append(" AND mltCodMltContrato=" & lCodContrato)
        End If
        sSQL.Append(" AND finCodigoRubrica=" & iCodFolhaRubrica)
        ' Both bounds are inclusive and formatted for M_iClasseBD; this filter column matches the
        ' end-date choice made above.
        If Val(iTpRefTotaliz) = 0 Then
            sSQL.Append(" AND fihDtInicVigencia >= " & oDll.CR_FormatData(sDataRef, M_iClasseBD))
            sSQL.Append(" AND fihDtInicVigencia <= " & oDll.CR_FormatData(dDataFim, M_iClasseBD))
        Else
            sSQL.Append(" AND fihDataPagto >= " & oDll.CR_FormatData(sDataRef, M_iClasseBD))
            sSQL.Append(" AND fihDataPagto <= " & oDll.CR_FormatData(dDataFim, M_iClasseBD))
        End If
        dValor = 0
        rc = goCnxA.Execute(sSQL.ToString)
        If Not rc.EOF Then
            ' SUM over no rows still returns one row with a null value; concatenation treats the
            ' null as empty, so the formatter receives "0".
            dValor = oDll.CR_fFormataValor(0 & rc.Fields("S").Value)
        End If
        f0020 = dValor
L_Erro:
        ' Reached on success, after the handler's Resume and from L_0007, so an opened recordset
        ' is closed on every path.
        If Not rc Is Nothing Then rc.Close()
        rc = Nothing
        Exit Function
L_TrataErro:
        'Tratamento de Erro Basico
        M_fMsgErro(Err.Number, Err.Description, , "Função: Totaliza")
        M_fMaqRTErro = True
        Resume L_Erro

L_0007:
        f0020 = 0
        M_fMaqRTErro = True
        GoTo L_Erro
        'FIM-0007

    End Function
    Public Function f0021() As Double
        'Objetivo: Busca do Ultima Ocorrência de um valor com Info (valores acumulados com Data) anterior a DataComp e Pos
        'Parametros
        '   Recebe:
        '   Retorna: Nada
        On Error GoTo L_TrataErro
        M_fMsgErro()        'Inicializa a mensagem de erro
        '
        Dim sSQL As New StringBuilder
        Dim iDataComp As Integer
        Dim iDataIniJ As Integer
        Dim sDataVig As String = ""
        Dim iMes As Short
        Dim iAno As Short
        Dim sCodFolhaFinan As String = ""
        Dim sDtInicVig As String = ""
        Dim iTpFolhaRef As Short
        Dim iiAnoFin As Short
        Dim iSituacao As Short
        Dim rc As Recordset
        Dim sDataPag As String = ""
        Dim sFPRef As String = ""
        '
        M_s76Pop(0) 'Processa a ordem dos args:Primeiro sai o ultimo
        sDataPag = M_SArg.Data
        M_s76Pop(1) 'Processa a ordem dos args:Primeiro sai o ultimo
        Dim iFP_Desc As Short = M_SArg.Num
        M_s76Pop(1) 'Processa a ordem dos args:Primeiro sai o ultimo
        Dim iCampoFin As Short = M_SArg.Num
        f0021 = 0
        If Not M_vSituacao(PES.iSituacao) Then
            Exit Function       'Funcionário Inativo. Saída Imediatamente
        End If
        ' An empty date uses the current payroll; otherwise competence is the year followed by a
        ' two-digit month, so month 7 ends in 07.
        If sDataPag = "" Then
            sDataVig = FPG.DtIniVig
            iDataComp = FPG.Competencia
        Else
            If Not IsDate(sDataPag) Then
                M_fMsgErro(22, , crDanger, "Função: BuscaUlt")
                Return 0
            End If
            sDataVig = sDataPag
            iDataComp = Year((sDataPag)) & Format6((Month((sDataPag))), "0#", 0, 0)
        End If
        iiAnoFin = Year((sDataVig))
        ' Both statements after Then run only when the month wraps: month 5 gives month 2, month 3
        ' gives 0 and becomes month 12 of the previous year, month 1 gives -2 and becomes month
        ' 10.
        iMes = Month((sDataVig)) - 3 : If iMes <= 0 Then iiAnoFin = iiAnoFin - 1 : iMes = 12 - Math.Abs(iMes)
        iDataIniJ = iiAnoFin & Format6((iMes), "0#", 0, 0) 'Junta o mes com 2 digitos
        '
        sSQL.Append("SELECT fihDataCompet,fihTipoFolhaSecund,fihDtInicVigencia, fihCaracFolha")
        sSQL.Append(" FROM FICHAFINANC_HEADER,")
        sSQL.Append(" TIPOFOLHA_TIPOPESSOA,")
        sSQL.Append(" TIPOFOLHA_TIPOSALARIO,")
        sSQL.Append(" TIPOFOLHA_CODRECEB")
        ' The header's payroll type must be allowed for the values in BRD entries 10, 25 and 26;
        ' quotes are doubled before the values enter the SQL text.
        sSQL.Append(" WHERE fihTipoFolhaSecund=ttpTipoFolha AND ttpTipoPessoa='" & Replace(BRD(10).Str, "'", "''") & "'")
        sSQL.Append(" AND ttsTipofolha=ttpTipoFolha AND ttsTipoSalario='" & Replace(BRD(25).Str, "'", "''") & "'")
        sSQL.Append(" AND ttcTipofolha=ttpTipoFolha AND ttcCodRecebimento='" & Replace(BRD(26).Str, "'", "''") & "'")
        sSQL.Append(" AND ttpCodEmpresa='000'")
        sSQL.Append(" AND ttsCodEmpresa=ttpCodEmpresa")
        sSQL.Append(" AND ttcCodEmpresa=ttpCodEmpresa")
        sSQL.Append(" AND fihCodPessoa=" & PES.lCodPess)
        sSQL.Append(" AND fihDtinicVigencia<=" & CStr(oDll.CR_FormatData(sDataVig, M_iClasseBD)))
        sSQL.Append(" AND fihDataCompet<=" & iDataComp)
        sSQL.Append(" AND fihDataCompet>=" & iDataIniJ)
        'Excluir a Folha Principal q está sendo examinada
        sSQL.Append(" AND (fihTipoFolhaSecund<>'" & Replace(FPG.CodFolha, "'", "''") & "'")
        sSQL.Append(" OR fihDtInicVigencia<>" & CStr(oDll.CR_FormatData(sDataVig, M_iClasseBD)))
        sSQL.Append(" OR fihCaracFolha<>" & FPG.FolhaComplem & ")")
        sSQL.Append(" ORDER BY fihDataCompet DESC, fihDtInicVigencia DESC, fihDataPagto DESC")
        Dim oCampo As Field
        Dim oCampo1 As Field
        Dim oCampo2 As Field
        Dim oCampo3 As Field
        f0021 = 0
        rc = goCnxA.Execute(sSQL.ToString())
        ' The Field objects follow the current row, so each MoveNext refreshes the values read
        ' through them.
        oCampo = rc.Fields(0)
        oCampo1 = rc.Fields(1)
        oCampo2 = rc.Fields(2)
        oCampo3 = rc.Fields(3)
        If rc.EOF Then GoTo L_Erro
        Do While Not rc.EOF()
            sCodFolhaFinan = oCampo1.Value
            sDtInicVig = oCampo2.Value
            iTpFolhaRef = oCampo3.Value
            sDataVig = oDll.CR_fExtendCompetencia((oCampo.Value))
            ' A row is used only when sFPRef equals the row's own payroll code; otherwise the next
            ' older row is tried. A failing call ends the search.
            If oFAD.CR_fGetFolhaRubDef(iCampoFin, sCodFolhaFinan, sFPRef) Then
                If sFPRef <> sCodFolhaFinan Then
                    GoTo L_0000
                End If
            Else : M_fMsgErro(oFAD.CR_CodErro, oFAD.CR_MsgErro, oFAD.CR_TipoErro, oFAD.CR_OndeOcorreu)
                M_fMaqRTErro = True
                GoTo L_Erro
            End If
            '  Totalizar o movimento do mês com rubricas
            f0021 = f0014(iFP_Desc, iCampoFin, sDtInicVig, iTpFolhaRef, sCodFolhaFinan, sDataVig)
            If M_fMaqRTErro Then GoTo L_Erro
            GoTo L_Erro
L_0000:
            rc.MoveNext()
        Loop

L_Erro:
        If Not rc Is Nothing Then rc.Close()
        rc = Nothing
        Exit Function
L_TrataErro:
        M_fMsgErro(Err.Number, Err.Description, , "Função: Busca Última Ocorrência")
        f0021 = 0
        M_fMaqRTErro = True
        Resume L_Erro
    End Function
End Module
