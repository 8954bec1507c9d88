' Checks whether a financial-record header already exists for a person, resets and restores the
' 32-slot BVR variable table, and assembles the SELECT text used by the payroll calculation.
' M_s76MontaSQLCalc and M_s76MontaSQLNR build the same joins and filters from the shared FPG and
' SEL settings and the module-level vigency dates. The first selects the full field list into
' M_SqlG and M_SubSqlA, and the second selects a record count into M_SqlNR and M_SubSqlB. Those
' settings must be filled before either builder runs. M_s76PopEx restores the context and BVR
' slots from the M_CSTK entry at index M_iCP and then lowers M_iCP, while M_s76LimpaBVR blanks the
' same 32 slots.
Imports System.Text
Imports VBLibrary
Imports ADODB
Imports CRLib80
Imports CRLibFAD80

Partial Module M_PdrLib

#Region "Pré-existência de férias"
    ''' <summary>
    ''' Returns 1 when at least one FICHAFINANC_HEADER row matches the person, folha code
    ''' FPG.CodFolha, pCaracFolha and the date rule, 0 when none match, and -1 when any step raises
    ''' an error. With an empty pDataInicio it matches the current competence FPG.Competencia and
    ''' the exact start date M_dDtIniVig. Otherwise it matches any vigency start from pDataInicio to
    ''' pDataFinal, and the competence is not checked.
    ''' </summary>
    Function M_fVerifFerias(ByVal pCodPessoa As Integer, _
                            ByVal pCaracFolha As Short, _
                            ByVal pDataInicio As Object, _
                            ByVal pDataFinal As Object) As Short
        ' Every runtime error jumps to TrataErro, so the function never raises to its caller and
        ' signals failure only through the -1 result.
        On Error GoTo TrataErro

        Dim RSTemp As ADODB.Recordset
        Dim sSQL As New StringBuilder


        sSQL.Append("SELECT fihCodPessoa FROM FICHAFINANC_HEADER WHERE ")

        sSQL.Append(" fihCodPessoa=" & pCodPessoa)
        ' Single quotes are doubled so the folha code stays inside the SQL string literal even
        ' when it contains an apostrophe.
        sSQL.Append(" AND fihTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")

        If pDataInicio = "" Then
            sSQL.Append(" AND fihDataCompet=" & FPG.Competencia)
            sSQL.Append(" AND fihDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        Else
            ' BETWEEN includes both bounds, so a header that starts exactly on pDataInicio or
            ' pDataFinal counts as existing.
            sSQL.Append(" AND fihDtInicVigencia BETWEEN " & oDll.CR_FormatData(pDataInicio, M_iClasseBD))
            sSQL.Append(" AND " & oDll.CR_FormatData(pDataFinal, M_iClasseBD))
        End If

        sSQL.Append(" AND fihCaracFolha=" & pCaracFolha)

        RSTemp = goCnxA.Execute(sSQL.ToString)

        ' Only existence matters, so no field of the first row is read and extra matching rows
        ' change nothing.
        If Not RSTemp.EOF Then
            M_fVerifFerias = 1
        Else
            M_fVerifFerias = 0
        End If
Saida:
        ' Saida runs on both the normal and the error path, and RSTemp can still be Nothing if the
        ' failure happened before Execute returned.
        If RSTemp IsNot Nothing Then
            RSTemp.Close()
        End If
        RSTemp = Nothing
        Exit Function

TrataErro:
        ' The value returned by M_fMsgErro is overwritten on the next line, so callers always see
        ' -1 after an error whatever the message routine returned.
        M_fVerifFerias = M_fMsgErro(Err.Number, Err.Description, 0, "Pré-existência de férias")
        M_fVerifFerias = -1
        Resume Saida
    End Function
#End Region

#Region "Limpa as variáveis de memória"
    ''' <summary>
    ''' Returns all 32 BVR slots (indexes 0 to 31) to an unused state with type -1 and empty name,
    ''' date, number and string. On Error Resume Next lets a failure on one field continue with the
    ''' remaining fields and slots.
    ''' </summary>
    Sub M_s76LimpaBVR()
        On Error Resume Next
        Dim iCont1 As Short

        'Limpa as variaveis de memoria
        For iCont1 = 0 To 31
            With BVR(iCont1)
                .EmUso = False
                .Tipo = -1
                .Data = ""
                .Nome = ""
                .Num = 0
                .Str = ""
            End With
            ' Pumps pending window messages once per slot, so the UI keeps processing events
            ' during the loop.
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub
#End Region

#Region "Montagem de SELECTs do PSS"

    ''' <summary>
    ''' Builds the full-row query for one folha type and stores it in M_SqlG. For eSocial folha
    ''' types 5 and 6, a separate person subquery goes into M_SubSqlA instead of extra WHERE
    ''' filters. Nothing is executed here, and the $[...], %, and @ markers are kept literally in
    ''' the text.
    ''' </summary>
    Sub M_s76MontaSQLCalc(ByVal pTpFolha As Short)

        Dim iMes1, iAno1, iUltDia As Short
        Dim vData1, vData2 As Object
        Dim sSQLG As New StringBuilder, sSQLSubQuery As New StringBuilder, sCampos As New StringBuilder

        ' This column list is shared by all three folha types. The flag-dependent columns below
        ' always add exactly one column each, either the real field or a DBNULL alias named t1, t2
        ' or t3, so the column count never depends on the flags.
        sCampos.Append("mteNroMatrExterno,mteNroFilial,mteNomeExtenso, mteCodAgrupMatr,")
        sCampos.Append("pfuCodPessoa,pfuCodRecebimento,pfuTipoSalario,pfuCodLotacao,pfuDtInicioContrato,")
        sCampos.Append("pfuCodBancoPgto,pfuCodGRPS,pfuCodMaoObra,pfuTipoContrato,")
        sCampos.Append("pfuOcorrencia,pfuDtTerminoContrato, pfuDtTermProrrogContr,")
        sCampos.Append("pfuMotivoContrato,pfuCategTrab, pfuIdRecMesAtu,")
        sCampos.Append("pfuESIndMV,pfuESIndSimples,pfuESCodCateg,pfuESGrauExp,")
        sCampos.Append("pffPerAquisitivo,pffCodHorario,pffCodCargo,pffCodSindicato,pffNivelSalarial,")
        sCampos.Append("pffVlrSalDissidio,pffDataInicioATS,pffDtRescisao,pffMultiContrato,pffNroMltContr,")
        sCampos.Append("pffNroRegistro,pffTipoBeneficiario,pffCodTabSalarial,pffDtVigTabSal,")
        sCampos.Append("pffCodClasse,pffValorSalario,pffDiasVlTransp, pffFGTSDtOpcao")

        If M_IdMatrESocial Then
            sCampos.Append(",pffESMatrESocial ")
        Else
            sCampos.Append(", DBNULL as t1 ")
        End If

        If M_IdMatrESocialTx Then
            sCampos.Append(", pffESMatrESocialTx ")
        Else
            sCampos.Append(", DBNULL as t2 ")
        End If

        If F_TipoRateioProjeto = 1 Then
            sCampos.Append(",pfuCodTime ")
        Else
            sCampos.Append(", DBNULL as t3 ")
        End If

        sCampos.Append(",pesTipoPessoa,pesNroFilial,pesMatrExterna,pfiSexo,pfiGrauInstrucao,pfiEstadoCivil,")
        sCampos.Append("pfiDataNascim, pfiCPFNumeroDigito,pfiCodSindCategProf,")
        sCampos.Append("tppTipoFisJur,tppPesFisCadastro")

        'SELECT
        If pTpFolha = TPFLH_FER Then
            sSQLG.Append("SELECT " & sCampos.ToString & ", ")
            sSQLG.Append(" PF.prfInicUsofruicao, PF.prfFimUsofruicao, PF.prfDataPagamento, PF.prfInicPerAquisitivo, PF.prfFimPerAquisitivo, PF.prfDataFimEstabilidade, ")
            sSQLG.Append(" PF.prfDataRetorno, PF.prfDiasGozados, PF.prfDiasAbono, prfAbonoPecuniario, PF.prfAdto13Salario, PF.prfNroPeriodoGozo, PF.prfDiasSaldo, ")
            sSQLG.Append(" PF.prfDiasAntecipacao, PF.prfTrataPAQIncompleto, PF.prfCalculoCfProgramacao, PF.prfDireitoApurado ")
            sSQLG.Append(" FROM ((((((((((MATRICULA_EXTERNA MTE")
            sSQLG.Append(" INNER JOIN PROGRAMACAO_FERIAS PF  ON")
            sSQLG.Append("   MTE.mteCodPessoa=PF.prfCodPessoa)")
        ElseIf pTpFolha = TPFLH_RES Then
            sSQLG.Append("SELECT " & sCampos.ToString & ", ")
            sSQLG.Append(" SR.rscDataRescisao, SR.rscAvisoIndenizado, SR.rscDataPagamento, SR.rscInicAvisoPrevio, SR.rscFimAvisoPrevio, SR.rscAvosFeriasProp, ")
            sSQLG.Append(" SR.rscAvos13Salario, SR.rscAvosFeriasVenc, SR.rscTempoServico, SR.rscCausaRescisao, SR.rscDiasAteFimContrato, SR.rscNroDiasAviso, ")
            sSQLG.Append(" SR.rscCausaRscRAIS, SR.rscCausaRscFGTS, SR.rscCausaRscCAGED, SR.rscCodMotivoSaida, SR.rscDtInicPerAquisitivo, SR.rscIdRecMesAtu ")
            sSQLG.Append(" FROM ((((((((((MATRICULA_EXTERNA MTE")
            sSQLG.Append(" INNER JOIN SELECAO_RESCISAO SR ON")
            sSQLG.Append("   MTE.mteCodPessoa=SR.rscCodPessoa)")
        Else
            sSQLG.Append("SELECT " & sCampos.ToString & " FROM (((((((((MATRICULA_EXTERNA MTE")
        End If

        'FROM
        sSQLG.Append(" INNER JOIN FILIAL FIL ON")
        sSQLG.Append("    MTE.mteCodEmpresa=FIL.filCodEmpresa AND MTE.mteNroFilial=FIL.filNroFilial)")
        sSQLG.Append(" INNER JOIN PESSOA_FUNC PFU ON")
        sSQLG.Append("    MTE.mteCodPessoa=PFU.pfuCodPessoa)")
        sSQLG.Append(" LEFT JOIN PESSOA_FIS_FUNC PFF ON")
        sSQLG.Append("    MTE.mteCodPessoa=PFF.pffCodPessoa NULL)")
        sSQLG.Append(" INNER JOIN PESSOA_PESS PES ON")
        sSQLG.Append("    MTE.mteCodPessoa=PES.pesCodPessoa)")
        sSQLG.Append(" LEFT JOIN PESSOA_FISICA PFI ON")
        sSQLG.Append("    MTE.mteCodPessoa=PFI.pfiCodPessoa NULL)")
        sSQLG.Append(" LEFT JOIN TIPOFOLHA_TIPOSALARIO TTS ON")
        sSQLG.Append("    PFU.pfuTipoSalario=TTS.ttsTipoSalario NULL)")
        sSQLG.Append(" LEFT JOIN TIPOFOLHA_CODRECEB TTC ON")
        sSQLG.Append("    PFU.pfuCodRecebimento=TTC.ttcCodRecebimento NULL)")
        sSQLG.Append(" LEFT JOIN TIPOFOLHA_TIPOPESSOA TTP ON")
        sSQLG.Append("    PES.pesTipoPessoa=TTP.ttpTipoPessoa NULL)")
        sSQLG.Append(" INNER JOIN TIPO_PESSOA TP ON")
        sSQLG.Append("    PES.pesTipoPessoa=TP.tppCodTipoPessoa)")

        'WHERE
        sSQLG.Append(" WHERE MTE.mteCodEmpresa=$[" & FPG.CodEmpresa & "] AND MTE.mteCandidato=%0 ")

        'Férias
        If pTpFolha = TPFLH_FER Then
            ' Vacation rows exclude matrículas whose last situation is code 3, and they keep
            ' programming rows with status %1 or no status for the original competence.
            sSQLG.Append(" AND MTE.mteUltSituacao<>$[3]")
            sSQLG.Append(" AND (PF.prfStatus=%1 OR PF.prfStatus IS NULL)")
            sSQLG.Append(" AND PF.prfCompetFerias=%" & FPG.CompetOriginal)
            ' The enjoyment-start window from SEL applies only when the calculation type is
            ' cr1TipoFerias. Otherwise, every programming row for the competence qualifies.
            If SEL.TipoCalculo = crEnumTipoCalculo.cr1TipoFerias Then
                sSQLG.Append(" AND PF.prfInicUsoFruicao BETWEEN @" & SEL.DtInicioIntervalo)
                sSQLG.Append(" AND @" & SEL.DtFinalIntervalo)
            End If

            ' A non-empty mass-vacation id narrows the rows to that single selection.
            If SEL.IDFeriasMassa <> "" Then
                sSQLG.Append(" AND PF.prfIdSelecao = $[" & SEL.IDFeriasMassa & "]")
            End If

            'Rescisão
        ElseIf pTpFolha = TPFLH_RES Then
            ' A rescission calculation uses the SEL interval. Every other calculation type uses
            ' the original vigency dates M_dDtIniVigOrig to M_dDtFimVigOrig as the rescission-date
            ' window.
            If SEL.TipoCalculo = crEnumTipoCalculo.cr2TipoRescisao Then
                sSQLG.Append(" AND SR.rscDataRescisao BETWEEN @" & SEL.DtInicioIntervalo)
                sSQLG.Append(" AND @" & SEL.DtFinalIntervalo)
            Else
                sSQLG.Append(" AND SR.rscDataRescisao BETWEEN @" & M_dDtIniVigOrig)
                sSQLG.Append(" AND @" & M_dDtFimVigOrig)
            End If

            If SEL.IDRescColetiva <> "" Then
                sSQLG.Append(" AND SR.rscIdSelecao=$[" & SEL.IDRescColetiva & "]")
            End If

            ' For a complementary rescission folha, only complementary rescission rows are kept.
            ' Method 2 adds a payment-date window.
            If FPG.FolhaComplem = 1 Then
                sSQLG.Append(" AND SR.rscComplementar=%" & FPG.FolhaComplem)

                ' Example: with Competencia 202403, Left 4 gives year 2024 and Right 2 gives month
                ' 3. vData1 becomes 01/03/2024 and vData2 becomes the CR_fUltimoDiaMes day, for
                ' example 31/03/2024. Adding 10 days then gives 10/04/2024. Competencia must
                ' therefore carry the year in its first four characters and the month in its last
                ' two.
                If F_MetodoRescComplem = 2 Then
                    iAno1 = Left(FPG.Competencia, 4)
                    iMes1 = Right(FPG.Competencia, 2)

                    vData1 = Format6("01/" & Format6(iMes1, "0#", 0, 0) & "/" & iAno1, "dd/mm/yyyy", 0, 0)

                    iUltDia = oDll.CR_fUltimoDiaMes(iMes1, iAno1)

                    vData2 = Format6(iUltDia & "/" & Format6(iMes1, "0#", 0, 0) & "/" & iAno1, "dd/mm/yyyy", 0, 0)
                    vData2 = DateAdd6("d", 10, vData2)

                    sSQLG.Append(" AND SR.rscDataPagamento BETWEEN @" & vData1)
                    sSQLG.Append(" AND @" & vData2)
                End If
            End If
            'Outros
        Else
            ' For eSocial folha types 5 and 6, no situation or contract filter is added to sSQLG.
            ' Persons are restricted by the subquery instead, which is returned separately in
            ' M_SubSqlA for the caller to combine.
            If FPG.TpFolhaESocial = 5 Or FPG.TpFolhaESocial = 6 Then 'Folha de Pagamento ou Saneamento do eSocial
                'Busca as pessoas com ficha presente na folha original, em caso de estes exisitir
                sSQLSubQuery.Append(" AND pfuCodPessoa IN ")
                ' A person qualifies when a header exists for a PARAMCALC entry with pclCaracFolha
                ' 1. At least one of that entry's three consolidation slots (Cons, Cons1, Cons2)
                ' must point to this folha code, competence, vigency start and FolhaComplem value.
                sSQLSubQuery.Append(" (SELECT DISTINCT fihCodPessoa FROM FICHAFINANC_HEADER, PARAMCALC ")
                sSQLSubQuery.Append(" WHERE fihCodEmpresa= '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
                sSQLSubQuery.Append(" AND fihCodEmpresa= pclCodEmpresa")
                sSQLSubQuery.Append(" AND fihDataCompet= pclDataCompetencia")
                sSQLSubQuery.Append(" AND fihTipoFolhaSecund=pclCodFolha")
                sSQLSubQuery.Append(" AND fihDtInicVigencia=pclDtInicVigencia")
                sSQLSubQuery.Append(" AND fihCaracFolha=pclCaracFolha")
                sSQLSubQuery.Append(" AND ((pclESCodFolhaCons = '" & Replace(FPG.CodFolha, "'", "''") & "'")
                sSQLSubQuery.Append(" AND pclESDataCompetenciaCons = " & FPG.Competencia)
                sSQLSubQuery.Append(" AND pclESInicVigenciaCons = " & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
                sSQLSubQuery.Append(" AND pclESCaracFolhaCons = " & FPG.FolhaComplem & ") OR ")
                sSQLSubQuery.Append(" (pclESCodFolhaCons1 = '" & Replace(FPG.CodFolha, "'", "''") & "'")
                sSQLSubQuery.Append(" AND pclESDataCompetenciaCons1 = " & FPG.Competencia)
                sSQLSubQuery.Append(" AND pclESInicVigenciaCons1 = " & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
                sSQLSubQuery.Append(" AND pclESCaracFolhaCons1 = " & FPG.FolhaComplem & ") OR ")
                sSQLSubQuery.Append(" (pclESCodFolhaCons2 = '" & Replace(FPG.CodFolha, "'", "''") & "'")
                sSQLSubQuery.Append(" AND pclESDataCompetenciaCons2 = " & FPG.Competencia)
                sSQLSubQuery.Append(" AND pclESInicVigenciaCons2 = " & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
                sSQLSubQuery.Append(" AND pclESCaracFolhaCons2 = " & FPG.FolhaComplem & "))")
                sSQLSubQuery.Append(" AND pclCaracFolha = 1")
                sSQLSubQuery.Append(")")
            ElseIf FPG.FolhaComplem = 0 Or F_AbrangFolhaComplem = 1 Then
                If FPG.CalculaDesligados = 0 Then
                    sSQLG.Append(" AND MTE.mteUltSituacao<>$[3]")
                    sSQLG.Append(" AND PFU.pfuDtInicioContrato <= @" & FPG.DtFimVigOrig)
                Else
                    sSQLG.Append(" AND (MTE.mteUltSituacao<>$[3]")
                    sSQLG.Append(" OR (PFU.pfuIdRecMesAtu = %1")
                    sSQLG.Append(" AND PFU.pfuDtIniCalcDesligado <= @" & FPG.DtIniVig)
                    sSQLG.Append(" AND PFU.pfuDtFimCalcDesligado >= @" & FPG.DtIniVig & "))")
                    sSQLG.Append(" AND PFU.pfuDtInicioContrato <= @" & FPG.DtFimVigOrig)
                End If
            Else
                ' A complementary folha without F_AbrangFolhaComplem ignores the situation code.
                ' It keeps persons with no rescission date or with a rescission date on or after
                ' FPG.DtIniVigOrig.
                sSQLG.Append(" AND PFU.pfuDtInicioContrato <= @" & FPG.DtFimVigOrig)
                sSQLG.Append(" AND (PFF.pffDtRescisao is Null or PFF.pffDtRescisao >= @" & FPG.DtIniVigOrig & ")")
            End If
        End If

        ' These conditions sit in WHERE rather than in the LEFT JOIN clauses. A NULL comparison is
        ' never true, so only persons with matching TTS, TTP and TTC rows for company 000 and
        ' folha FPG.CodFolhaApr reach the result.
        sSQLG.Append(" AND TTS.ttsCodEmpresa=$[000]")
        sSQLG.Append(" AND TTS.ttsTipoFolha=$[" & FPG.CodFolhaApr & "]")
        sSQLG.Append(" AND TTS.ttsCodEmpresa=TTP.ttpCodEmpresa")
        sSQLG.Append(" AND TTS.ttsCodEmpresa=TTC.ttcCodEmpresa")
        sSQLG.Append(" AND TTS.ttsTipoFolha=TTP.ttpTipoFolha")
        sSQLG.Append(" AND TTS.ttsTipoFolha=TTC.ttcTipoFolha")

        ' M_SubSqlA is an empty string unless the eSocial branch ran, so the caller receives
        ' either the extra filters inside M_SqlG or the subquery, never both.
        M_SqlG = sSQLG.ToString
        M_SubSqlA = sSQLSubQuery.ToString

    End Sub

    ''' <summary>
    ''' Counterpart of M_s76MontaSQLCalc that counts matrículas into M_SqlNR and M_SubSqlB. Its
    ''' joins and filters must be kept identical to that method, or the count will disagree with the
    ''' rows the calculation query returns.
    ''' </summary>
    Sub M_s76MontaSQLNR(ByVal pTpFolha As Short)

        Dim iMes1, iAno1, iUltDia As Short
        Dim vData1, vData2 As Object
        Dim sSQLG As New StringBuilder, sCampos As New StringBuilder, sSubSQLB As New StringBuilder

        ' The only column is an aggregate with no GROUP BY, so the query yields one row, and NRec
        ' is zero when nothing matches.
        sCampos.Append(" Count(MTE.mteNroMatrExterno) As NRec ")

        'SELECT
        If pTpFolha = TPFLH_FER Then
            ' The parentheses follow the same rule as the full query: ten with the vacation or
            ' rescission join, nine otherwise.
            sSQLG.Append("SELECT " & sCampos.ToString)
            sSQLG.Append(" FROM ((((((((((MATRICULA_EXTERNA MTE")
            sSQLG.Append(" INNER JOIN PROGRAMACAO_FERIAS PF  ON")
            sSQLG.Append("   MTE.mteCodPessoa=PF.prfCodPessoa)")
        ElseIf pTpFolha = TPFLH_RES Then
            sSQLG.Append("SELECT " & sCampos.ToString)
            sSQLG.Append(" FROM ((((((((((MATRICULA_EXTERNA MTE")
            sSQLG.Append(" INNER JOIN SELECAO_RESCISAO SR ON")
            sSQLG.Append("   MTE.mteCodPessoa=SR.rscCodPessoa)")
        Else
            sSQLG.Append("SELECT " & sCampos.ToString & " FROM (((((((((MATRICULA_EXTERNA MTE")
        End If

        'FROM
        sSQLG.Append(" INNER JOIN FILIAL FIL ON")
        sSQLG.Append("    MTE.mteCodEmpresa=FIL.filCodEmpresa AND MTE.mteNroFilial=FIL.filNroFilial)")
        sSQLG.Append(" INNER JOIN PESSOA_FUNC PFU ON")
        sSQLG.Append("    MTE.mteCodPessoa=PFU.pfuCodPessoa)")
        sSQLG.Append(" LEFT JOIN PESSOA_FIS_FUNC PFF ON")
        sSQLG.Append("    MTE.mteCodPessoa=PFF.pffCodPessoa NULL)")
        sSQLG.Append(" INNER JOIN PESSOA_PESS PES ON")
        sSQLG.Append("    MTE.mteCodPessoa=PES.pesCodPessoa)")
        sSQLG.Append(" LEFT JOIN PESSOA_FISICA PFI ON")
        sSQLG.Append("    MTE.mteCodPessoa=PFI.pfiCodPessoa NULL)")
        sSQLG.Append(" LEFT JOIN TIPOFOLHA_TIPOSALARIO TTS ON")
        sSQLG.Append("    PFU.pfuTipoSalario=TTS.ttsTipoSalario NULL)")
        sSQLG.Append(" LEFT JOIN TIPOFOLHA_CODRECEB TTC ON")
        sSQLG.Append("    PFU.pfuCodRecebimento=TTC.ttcCodRecebimento NULL)")
        sSQLG.Append(" LEFT JOIN TIPOFOLHA_TIPOPESSOA TTP ON")
        sSQLG.Append("    PES.pesTipoPessoa=TTP.ttpTipoPessoa NULL)")
        sSQLG.Append(" INNER JOIN TIPO_PESSOA TP ON")
        sSQLG.Append("    PES.pesTipoPessoa=TP.tppCodTipoPessoa)")

        'WHERE
        sSQLG.Append(" WHERE MTE.mteCodEmpresa=$[" & FPG.CodEmpresa & "] AND MTE.mteCandidato=%0 ")

        'Férias
        If pTpFolha = TPFLH_FER Then
            sSQLG.Append(" AND MTE.mteUltSituacao<>$[3]")
            sSQLG.Append(" AND (PF.prfStatus=%1 OR PF.prfStatus IS NULL)")
            sSQLG.Append(" AND PF.prfCompetFerias=%" & FPG.CompetOriginal)
            If SEL.TipoCalculo = crEnumTipoCalculo.cr1TipoFerias Then
                sSQLG.Append(" AND PF.prfInicUsoFruicao BETWEEN @" & SEL.DtInicioIntervalo)
                sSQLG.Append(" AND @" & SEL.DtFinalIntervalo)
            End If

            If SEL.IDFeriasMassa <> "" Then
                sSQLG.Append(" AND PF.prfIdSelecao = $[" & SEL.IDFeriasMassa & "]")
            End If

            'Rescisão
        ElseIf pTpFolha = TPFLH_RES Then
            If SEL.TipoCalculo = crEnumTipoCalculo.cr2TipoRescisao Then
                sSQLG.Append(" AND SR.rscDataRescisao BETWEEN @" & SEL.DtInicioIntervalo)
                sSQLG.Append(" AND @" & SEL.DtFinalIntervalo)
            Else
                sSQLG.Append(" AND SR.rscDataRescisao BETWEEN @" & M_dDtIniVigOrig)
                sSQLG.Append(" AND @" & M_dDtFimVigOrig)
            End If

            If SEL.IDRescColetiva <> "" Then
                sSQLG.Append(" AND SR.rscIdSelecao=$[" & SEL.IDRescColetiva & "]")
            End If

            If FPG.FolhaComplem = 1 Then
                sSQLG.Append(" AND SR.rscComplementar=%" & FPG.FolhaComplem)

                ' Uses the same payment window as the full query: from the first day of the
                ' competence month to ten days after the CR_fUltimoDiaMes day.
                If F_MetodoRescComplem = 2 Then
                    iAno1 = Left(FPG.Competencia, 4)
                    iMes1 = Right(FPG.Competencia, 2)

                    vData1 = Format6("01/" & Format6(iMes1, "0#", 0, 0) & "/" & iAno1, "dd/mm/yyyy", 0, 0)

                    iUltDia = oDll.CR_fUltimoDiaMes(iMes1, iAno1)

                    vData2 = Format6(iUltDia & "/" & Format6(iMes1, "0#", 0, 0) & "/" & iAno1, "dd/mm/yyyy", 0, 0)
                    vData2 = DateAdd6("d", 10, vData2)

                    sSQLG.Append(" AND SR.rscDataPagamento BETWEEN @" & vData1)
                    sSQLG.Append(" AND @" & vData2)
                End If
            End If
            'Outros
        Else
            ' Builds the same eSocial person subquery as the full query, here kept in sSubSQLB for
            ' M_SubSqlB.
            If FPG.TpFolhaESocial = 5 Or FPG.TpFolhaESocial = 6 Then 'Folha de Pagamento, Saneamento do eSocial
                'Busca as pessoas com ficha presente na folha original, em caso de estes exisitir
                sSubSQLB.Append(" AND pfuCodPessoa IN ")
                sSubSQLB.Append(" (SELECT DISTINCT fihCodPessoa FROM FICHAFINANC_HEADER, PARAMCALC ")
                sSubSQLB.Append(" WHERE fihCodEmpresa= '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
                sSubSQLB.Append(" AND fihCodEmpresa= pclCodEmpresa")
                sSubSQLB.Append(" AND fihDataCompet= pclDataCompetencia")
                sSubSQLB.Append(" AND fihTipoFolhaSecund=pclCodFolha")
                sSubSQLB.Append(" AND fihDtInicVigencia=pclDtInicVigencia")
                sSubSQLB.Append(" AND fihCaracFolha=pclCaracFolha")
                sSubSQLB.Append(" AND ((pclESCodFolhaCons = '" & Replace(FPG.CodFolha, "'", "''") & "'")
                sSubSQLB.Append(" AND pclESDataCompetenciaCons = " & FPG.Competencia)
                sSubSQLB.Append(" AND pclESInicVigenciaCons = " & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
                sSubSQLB.Append(" AND pclESCaracFolhaCons = " & FPG.FolhaComplem & ") OR ")
                sSubSQLB.Append(" (pclESCodFolhaCons1 = '" & Replace(FPG.CodFolha, "'", "''") & "'")
                sSubSQLB.Append(" AND pclESDataCompetenciaCons1 = " & FPG.Competencia)
                sSubSQLB.Append(" AND pclESInicVigenciaCons1 = " & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
                sSubSQLB.Append(" AND pclESCaracFolhaCons1 = " & FPG.FolhaComplem & ") OR ")
                sSubSQLB.Append(" (pclESCodFolhaCons2 = '" & Replace(FPG.CodFolha, "'", "''") & "'")
                sSubSQLB.Append(" AND pclESDataCompetenciaCons2 = " & FPG.Competencia)
                sSubSQLB.Append(" AND pclESInicVigenciaCons2 = " & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
                sSubSQLB.Append(" AND pclESCaracFolhaCons2 = " & FPG.FolhaComplem & "))")
                sSubSQLB.Append(" AND pclCaracFolha = 1")
                sSubSQLB.Append(")")
            ElseIf FPG.FolhaComplem = 0 Or F_AbrangFolhaComplem = 1 Then
                If FPG.CalculaDesligados = 0 Then
                    sSQLG.Append(" AND MTE.mteUltSituacao<>$[3]")
                    sSQLG.Append(" AND PFU.pfuDtInicioContrato<=@" & FPG.DtFimVigOrig)
                Else
                    sSQLG.Append(" AND (MTE.mteUltSituacao<>$[3]")
                    sSQLG.Append(" OR (PFU.pfuIdRecMesAtu = %1")
                    sSQLG.Append(" AND PFU.pfuDtIniCalcDesligado <= @" & FPG.DtIniVig)
                    sSQLG.Append(" AND PFU.pfuDtFimCalcDesligado >= @" & FPG.DtIniVig & "))")
                    sSQLG.Append(" AND PFU.pfuDtInicioContrato <= @" & FPG.DtFimVigOrig)
                End If
            Else
                sSQLG.Append(" AND PFU.pfuDtInicioContrato <= @" & FPG.DtFimVigOrig)
                sSQLG.Append(" AND (PFF.pffDtRescisao is Null or PFF.pffDtRescisao >= @" & FPG.DtIniVigOrig & ")")
            End If
        End If

        sSQLG.Append(" AND TTS.ttsCodEmpresa=$[000]")
        sSQLG.Append(" AND TTS.ttsTipoFolha=$[" & FPG.CodFolhaApr & "]")
        sSQLG.Append(" AND TTS.ttsCodEmpresa=TTP.ttpCodEmpresa")
        sSQLG.Append(" AND TTS.ttsCodEmpresa=TTC.ttcCodEmpresa")
        sSQLG.Append(" AND TTS.ttsTipoFolha=TTP.ttpTipoFolha")
        sSQLG.Append(" AND TTS.ttsTipoFolha=TTC.ttcTipoFolha")

        ' M_SubSqlB stays empty outside eSocial types 5 and 6, in step with M_SubSqlA.
        M_SqlNR = sSQLG.ToString
        M_SubSqlB = sSubSQLB.ToString

    End Sub

#End Region

#Region "Desempilha contexto"

    ''' <summary>
    ''' Restores the context and all BVR slots from the stack entry at M_iCP, then drops that entry.
    ''' </summary>
    Sub M_s76PopEx()
        Dim iCont As Short

        ' With an empty stack (M_iCP below zero), it sets M_iCodErro to 54 and raises error 17.
        ' Because this Sub has no handler, the error reaches the caller and nothing is restored.
        If M_iCP < 0 Then
            M_iCodErro = 54
            Err.Raise(17)
        End If
        ' Copies the IP, line and rule of the saved context, so execution resumes where the
        ' matching push left it.
        M_CXT.IP = M_CSTK(M_iCP).Cxt.IP
        M_CXT.Linha = M_CSTK(M_iCP).Cxt.Linha
        M_CXT.Regra = M_CSTK(M_iCP).Cxt.Regra

        ' Copies every field of all 32 slots, so values written to BVR since the push are
        ' replaced, including slots not used before.
        For iCont = 0 To 31
            BVR(iCont).Tipo = M_CSTK(M_iCP).BVRX(iCont).Tipo
            BVR(iCont).Nome = M_CSTK(M_iCP).BVRX(iCont).Nome
            BVR(iCont).EmUso = M_CSTK(M_iCP).BVRX(iCont).EmUso

            BVR(iCont).Data = M_CSTK(M_iCP).BVRX(iCont).Data
            BVR(iCont).Num = M_CSTK(M_iCP).BVRX(iCont).Num
            BVR(iCont).Str = M_CSTK(M_iCP).BVRX(iCont).Str
        Next
        ' The index is lowered only after copying, and the popped entry's contents stay in M_CSTK
        ' until a later push overwrites them.
        M_iCP = M_iCP - 1
    End Sub

#End Region

End Module
