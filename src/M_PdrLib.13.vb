' Module functions for payroll processing of fixed rubrics and base-incidence rubrics. They read
' and write through the shared ADODB connection goCnxA. They take their keys from module state set
' elsewhere: FPG, RFIX, PES, the validity and payment dates, and M_iClasseBD, which is passed to
' the date formatter. Results go into the shared arrays RBI, BRB and vRFix, so BRB must be sized
' for the rubric codes before M_fMapeiaBases or M_fMontaRFixa2 runs. Every function first calls
' M_fMsgErro with error number zero and empty texts. On any runtime error it calls M_fMsgErro
' again with Err's number and description, returns its failure value, and falls through the shared
' Fim label so open recordsets are closed.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VBLibrary
Imports CRLib80
Imports System.Text

Partial Module M_PdrLib

    ''' <summary>
    ''' With pModo = 1 this returns the stored lrfContDescAnt of the matching LOG_RUBFIXA row, or -1
    ''' when no row matches. With any other pModo it stores pCont, updating the row if one exists or
    ''' inserting one if not, and returns 0. Any error returns -2. The row key comes from
    ''' FPG.CodFolha, M_dDtIniVig and the RFIX fields, so RFIX must already describe the fixed
    ''' rubric being logged.
    ''' </summary>
    Public Function M_fLogRFixa(ByVal pModo As Short, ByVal pCont As Short) As Short
        On Error GoTo Erro_Gravacao
        M_fMsgErro(0, "", crEnumTipoErro.crError, "")

        Dim sSQL As New StringBuilder
        Dim rs As Recordset
        sSQL.Append("SELECT lrfContDescAnt FROM LOG_RUBFIXA ")
        sSQL.Append(" WHERE lrfCodEmpresa='000'")
        ' Text values have single quotes doubled so they stay inside the SQL literal. Sindic and
        ' Lotacao are trimmed in the SELECT, the UPDATE and the INSERT alike, so a row written
        ' here is found again by the same criteria.
        sSQL.Append(" AND lrfCodFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
        sSQL.Append(" AND lrfDtInicioVigencia=" & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        sSQL.Append(" AND lrfCodRubrica=" & RFIX.Rubrica)
        sSQL.Append(" AND lrfCriCodPessoa=" & RFIX.CodPess)
        sSQL.Append(" AND lrfCriCodEmpresa='" & Replace(RFIX.Empresa, "'", "''") & "'")
        sSQL.Append(" AND lrfCriNroFilial=" & RFIX.Filial)
        sSQL.Append(" AND lrfCriCodCargo='" & Replace(RFIX.Cargo, "'", "''") & "'")
        sSQL.Append(" AND lrfCriCodSindicato='" & Replace(Trim(RFIX.Sindic), "'", "''") & "'")
        sSQL.Append(" AND lrfCriCodLotacao='" & Replace(Trim(RFIX.Lotacao), "'", "''") & "'")
        ' The lookup runs in both modes, because in write mode its EOF decides between UPDATE and
        ' INSERT.
        rs = goCnxA.Execute(sSQL.ToString, , 0)

        If pModo = 1 Then
            If Not rs.EOF Then
                M_fLogRFixa = rs.Fields("lrfContDescAnt").Value
            Else
                M_fLogRFixa = -1
            End If
            ' Jumping to Fim skips the write but still closes the recordset.
            GoTo Fim
        End If

        ' Gravando os logs
        If Not rs.EOF Then ' Update
            sSQL.Clear()
            sSQL.Append("UPDATE LOG_RUBFIXA")
            sSQL.Append(" SET lrfContDescAnt = " & pCont)
            sSQL.Append(" WHERE lrfCodEmpresa='000'")
            sSQL.Append(" AND lrfCodFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
            sSQL.Append(" AND lrfDtInicioVigencia=" & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
            sSQL.Append(" AND lrfCodRubrica=" & RFIX.Rubrica)
            sSQL.Append(" AND lrfCriCodPessoa=" & RFIX.CodPess)
            sSQL.Append(" AND lrfCriCodEmpresa='" & Replace(RFIX.Empresa, "'", "''") & "'")
            sSQL.Append(" AND lrfCriNroFilial=" & RFIX.Filial)
            sSQL.Append(" AND lrfCriCodCargo='" & Replace(RFIX.Cargo, "'", "''") & "'")
            sSQL.Append(" AND lrfCriCodSindicato='" & Replace(Trim(RFIX.Sindic), "'", "''") & "'")
            sSQL.Append(" AND lrfCriCodLotacao='" & Replace(Trim(RFIX.Lotacao), "'", "''") & "'")
        Else ' Insert
            sSQL.Clear()
            sSQL.Append("INSERT INTO LOG_RUBFIXA")
            sSQL.Append("(lrfCodEmpresa,lrfCodRubrica,lrfCriCodPessoa,")
            sSQL.Append("lrfCodFolha,lrfDtInicioVigencia,lrfCriNroFilial,")
            sSQL.Append("lrfCriCodEmpresa,lrfCriCodCargo,lrfCriCodSindicato,")
            sSQL.Append("lrfCriCodLotacao,lrfContDescAnt) VALUES (")
            sSQL.Append("'000',")
            sSQL.Append(RFIX.Rubrica & ",")
            sSQL.Append(RFIX.CodPess & ",")
            sSQL.Append("'" & Replace(FPG.CodFolha, "'", "''") & "',")
            ' The insert formats the start date with CR_FormatDataEdit, while the WHERE clauses
            ' use CR_FormatData; both receive M_dDtIniVig and M_iClasseBD.
            sSQL.Append(oDll.CR_FormatDataEdit(M_dDtIniVig, M_iClasseBD, "") & ",")
            sSQL.Append(RFIX.Filial & ",")
            sSQL.Append("'" & Replace(RFIX.Empresa, "'", "''") & "',")
            sSQL.Append("'" & Replace(RFIX.Cargo, "'", "''") & "',")
            sSQL.Append("'" & Replace(Trim(RFIX.Sindic), "'", "''") & "',")
            sSQL.Append("'" & Replace(Trim(RFIX.Lotacao), "'", "''") & "',")
            sSQL.Append(pCont & ")")
        End If
        ' A single Execute runs whichever statement was built. rs is still open here and is closed
        ' at Fim.
        goCnxA.Execute(sSQL.ToString)
        M_fLogRFixa = 0
Fim:
        ' Fim is reached on success and through Resume from the handler. If Execute failed, rs is
        ' still Nothing, hence the check.
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function

Erro_Gravacao:
        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crError, "Gravação do Log de Rub. Fixa")
        ' Callers can tell the three outcomes apart: a read that finds nothing gives -1, a
        ' successful write gives 0, and a failure gives -2.
        M_fLogRFixa = -2
        Resume Fim
    End Function

    ''' <summary>
    ''' Builds RBI as a flat array holding one linked group per incidence rubric. A header node
    ''' carries the incidence code, and its base nodes follow it directly. Example for rows (A,b1),
    ''' (A,b2), (B,c1): header A at 0 with ApBase 1, b1 at 1 with ApBase 2, b2 at 2 with ApBase -1,
    ''' and header B at 3 with ApBase 4. RBI(0).ApIncid becomes 3, B's ApIncid stays -1, and
    ''' BRB(A).Ender = 0, BRB(B).Ender = 3. With no rows, RBI is left untouched and the function
    ''' still returns True.
    ''' </summary>
    Public Function M_fMapeiaBases(ByVal pCodFolha As String) As Boolean
        On Error GoTo Erro_Preencher
        M_fMsgErro(0, "", crEnumTipoErro.crError, "")

        Dim nRubrica As Short
        Dim nRubricaAnt As Short
        Dim nCont As Short
        Dim nNumAux As Short
        Dim nBuscaRubr As Short
        Dim nInc As Short

        Dim sSQL As New StringBuilder

        'Monta select que retornara as bases de incidencia
        sSQL.Append("SELECT BASE.basCodigoRubricaIncid, BASE.basCodigoRubricaBase, BASE.basReferValor, ")
        sSQL.Append(" BASE.basOperacao, BASE.basFatorMultipl, BASE.basFatorDivisao ")
        ' The comma join with TIPOFOLHA_RUBRICA keeps only bases whose base rubric is configured
        ' for the folha type pCodFolha.
        sSQL.Append(" FROM TIPOFOLHA_RUBRICA,BASE")
        sSQL.Append(" WHERE ttrCodEmpresa='000'")
        sSQL.Append(" AND ttrTipoFolha='" & Replace(pCodFolha, "'", "''") & "'")
        sSQL.Append(" AND ttrCodigoRubrica=basCodigoRubricaBase")
        ' Sorting by incidence code is what keeps each group contiguous. An incidence code seen
        ' again after another code would get a second header, and BRB(code).Ender would be
        ' overwritten.
        sSQL.Append(" ORDER BY basCodigoRubricaIncid, basCodigoRubricaBase ASC")
        Dim rs As Recordset = goCnxA.Execute(sSQL.ToString, , 0)
        ' The Field objects are bound once. ADO Field objects return the current row's values, so
        ' they follow each MoveNext without being fetched again.
        Dim CodRubPai As Field = rs.Fields(0)
        Dim CodRubFil As Field = rs.Fields(1)
        Dim RefValor As Field = rs.Fields(2)
        Dim Operacao As Field = rs.Fields(3)
        Dim FatorMult As Field = rs.Fields(4)
        Dim FatorDiv As Field = rs.Fields(5)

        If Not rs.EOF Then ' Se ha registros...
            ' nInc is the current header index, nBuscaRubr the last node written, and nCont the
            ' top bound of RBI. Starting nBuscaRubr at -1 places the first header at 0.
            nCont = -1
            nRubricaAnt = 0
            nInc = 0
            nBuscaRubr = -1

            Do While Not rs.EOF
                nCont = nCont + 1
                ReDim Preserve RBI(nCont)
                nRubrica = CodRubPai.Value
                If nRubricaAnt <> nRubrica Then
                    ' nNumAux keeps the previous header so its ApIncid can be chained to the new
                    ' one. For the first group both indexes are 0, and the next lines immediately
                    ' reset that self-link to -1.
                    nNumAux = nInc
                    nInc = nBuscaRubr + 1
                    RBI(nNumAux).ApIncid = nInc
                    ' Header nodes carry zero weights; only base nodes hold Campo, Oper, FMult and
                    ' FDiv.
                    RBI(nInc).ApIncid = -1
                    RBI(nInc).ApBase = -1
                    RBI(nInc).NroRub = nRubrica
                    RBI(nInc).Campo = 0
                    RBI(nInc).Oper = 0
                    RBI(nInc).FMult = 0
                    RBI(nInc).FDiv = 0
                    ' BRB is indexed directly by the incidence rubric code and gives the header
                    ' position in RBI.
                    BRB(nRubrica).Ender = nInc
                    ' Skipping two slots past the last node reserves one for the header at nInc
                    ' and one for its first base. nCont is bumped again so the array covers both.
                    nBuscaRubr = nBuscaRubr + 2
                    nCont = nCont + 1
                    ReDim Preserve RBI(nCont)
                    RBI(nInc).ApBase = nBuscaRubr
                    RBI(nBuscaRubr).NroRub = CodRubFil.Value
                    RBI(nBuscaRubr).Campo = oDll.CR_fFormataValor((RefValor.Value))
                    RBI(nBuscaRubr).Oper = Operacao.Value
                    RBI(nBuscaRubr).FMult = oDll.CR_fFormataValor(FatorMult.Value)
                    RBI(nBuscaRubr).FDiv = oDll.CR_fFormataValor(FatorDiv.Value)
                    RBI(nBuscaRubr).ApIncid = -1
                    RBI(nBuscaRubr).ApBase = -1
                    nRubricaAnt = nRubrica
                Else
                    ' A further base of the same incidence rubric is appended after the previous
                    ' base, which is then linked to it through ApBase.
                    RBI(nBuscaRubr).ApBase = nBuscaRubr + 1
                    RBI(nBuscaRubr).ApIncid = -1
                    nBuscaRubr = nBuscaRubr + 1
                    RBI(nBuscaRubr).NroRub = CodRubFil.Value
                    RBI(nBuscaRubr).Campo = oDll.CR_fFormataValor(RefValor.Value)
                    RBI(nBuscaRubr).Oper = Operacao.Value
                    RBI(nBuscaRubr).FMult = oDll.CR_fFormataValor(FatorMult.Value)
                    RBI(nBuscaRubr).FDiv = oDll.CR_fFormataValor(FatorDiv.Value)
                    RBI(nBuscaRubr).ApIncid = -1
                    RBI(nBuscaRubr).ApBase = -1
                End If
                rs.MoveNext()
            Loop

        End If

        M_fMapeiaBases = True

Fim:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function

Erro_Preencher:
        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crError, "Mapeamento das Bases")
        M_fMapeiaBases = False
        Resume Fim

    End Function

    ''' <summary>
    ''' Returns True only when a TIPOFOLHA row exists for pCodFolha and its tflFolhaConsolidadora is
    ''' not null and equals 1. A missing row, a null flag, any other value or an error all give
    ''' False.
    ''' </summary>
    Public Function M_f77VerifFolhaConsolidadora(ByVal pCodFolha As String) As Boolean
        On Error GoTo Erro_Select
        M_fMsgErro(0, "", crEnumTipoErro.crError, "")

        M_f77VerifFolhaConsolidadora = False

        Dim rs As Recordset
        Dim sSQL As New StringBuilder

        sSQL.Append("SELECT tflFolhaConsolidadora FROM TIPOFOLHA")
        sSQL.Append(" WHERE tflCodEmpresa='000'")
        sSQL.Append(" AND tflCodFolha='" & Replace(pCodFolha, "'", "''") & "'")
        rs = goCnxA.Execute(sSQL.ToString, , 0)

        ' Verifica se é uma Folha Consolidadora...
        If Not rs.EOF Then
            ' The null test comes first, so a null flag leaves the result False without the
            ' comparison being evaluated.
            If Not IsDBNull(rs.Fields("tflFolhaConsolidadora").Value) Then
                If rs.Fields("tflFolhaConsolidadora").Value = 1 Then
                    M_f77VerifFolhaConsolidadora = True
                End If
            End If
        End If


Fim:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function

Erro_Select:
        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crError, "VerificaFolhaConsolidadora")
        M_f77VerifFolhaConsolidadora = False
        Resume Fim

    End Function

    ''' <summary>
    ''' For each rubric whose rubComposicao is 'F', this runs one query for RUBRICA_FIXA rows that
    ''' are enabled and configured for the current folha type. Each criterion must be either a
    ''' wildcard or a match for the current person in PES. Only the first returned row for each
    ''' rubric code is stored: it is appended to vRFix, BRB(code).EndRfx points to it, and its
    ''' reference and value go into BRB(code).Campo. Returns True once all rubrics are processed.
    ''' </summary>
    Public Function M_fMontaRFixa2() As Boolean
        On Error GoTo Erro_Montagem
        M_fMsgErro(0, "", crEnumTipoErro.crError, "")

        Dim nCod As Short
        Dim nCodAnt As Short
        Dim nVINDE As Short
        Dim nNroResv As Short = 0

        Dim rs As Recordset
        Dim rs2 As Recordset

        Dim RubCod As Field
        Dim RubNum As Field

        Dim RubFixCod As Field
        Dim RubFixNumVez As Field
        Dim RubFixContDesc As Field
        Dim RubFixDtFimVig As Field
        Dim RubFixCriEmp As Field
        Dim RubFixCriFilial As Field
        Dim RubFixCriPess As Field
        Dim RubFixCriCargo As Field
        Dim RubFixCriSind As Field
        Dim RubFixCriLot As Field
        Dim RubFixNumRubSeq As Field
        Dim RubFixDtIniVig As Field
        Dim RubFixDtDesconto As Field
        Dim RubFixDtPagto As Field
        Dim RubFixReferencia As Field
        Dim RubFixValor As Field

        Dim sSQL As New StringBuilder

        M_fMontaRFixa2 = False

        ' Carrega as Rubricas Fixas
        rs = goCnxA.Execute("SELECT RUB.rubCodigoRubrica, RUB.rubCompHorNormal FROM RUBRICA RUB WHERE RUB.rubComposicao ='F' ORDER BY RUB.rubCodigoRubrica ", , 0)

        RubCod = rs.Fields(0)
        RubNum = rs.Fields(1)

        Do While Not rs.EOF

            ' Monta o Select
            sSQL.Clear()
            sSQL.Append("SELECT rfxCodigoRubrica, rfxNroVezes, rfxContDesc, rfxDtFimVigencia, rfxCriCodEmpresa, rfxCriNroFilial,")
            sSQL.Append("rfxCriCodPessoa, rfxCriCodCargo, rfxCriCodSindicato, rfxCriCodLotacao, rfxNroRubSequencial,")
            sSQL.Append("rfxDtInicioVigencia, rfxDataDesconto, rfxDataPagamento, rfxReferencia, rfxValor ")
            sSQL.Append(" FROM RUBRICA_FIXA R,TIPOFOLHA_RUBRICA T ")
            sSQL.Append(" WHERE R.rfxCodEmpresa='000'")
            sSQL.Append(" AND R.rfxCodigoRubrica=" & RubCod.Value)
            sSQL.Append(" AND T.ttrTipoFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")

            ' The start-of-validity cutoff depends on rubCompHorNormal: null or 0 uses
            ' M_dDtFimVig, 1 uses M_dDtFimVigOrig, and any other value uses M_dDtPagto.
            If IsDBNull(RubNum.Value) Then
                ' Rubrica de Periodo Fechado
                sSQL.Append(" AND R.rfxDtInicioVigencia<=" & oDll.CR_FormatData(M_dDtFimVig, M_iClasseBD))
            Else
                If rs.Fields("rubCompHorNormal").Value = 0 Then
                    ' Rubrica de Periodo Aberto / Fechado
                    sSQL.Append(" AND R.rfxDtInicioVigencia<=" & oDll.CR_FormatData(M_dDtFimVig, M_iClasseBD))
                ElseIf rs.Fields("rubCompHorNormal").Value = 1 Then
                    ' Rubrica de Mes de Competencia
                    sSQL.Append(" AND R.rfxDtInicioVigencia<=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD))
                Else
                    ' Rubrica de Data de Pagamento
                    sSQL.Append(" AND R.rfxDtInicioVigencia<=" & oDll.CR_FormatData(M_dDtPagto, M_iClasseBD))
                End If
            End If
            sSQL.Append(" AND R.rfxHabilitado='1'")
            sSQL.Append(" AND T.ttrCodigoRubrica=R.rfxCodigoRubrica")
            ' Each criterion accepts either its wildcard value (company '000', person or branch 0,
            ' text codes '0') or the current person's own value. A row can therefore be general or
            ' specific on each axis.
            sSQL.Append(" AND (R.rfxCriCodEmpresa='000' OR R.rfxCriCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "')")
            sSQL.Append(" AND (R.rfxCriCodPessoa=0 OR R.rfxCriCodPessoa=" & PES.lCodPess & ")")
            sSQL.Append(" AND (R.rfxCriNroFilial=0 OR R.rfxCriNroFilial=" & PES.iNroFilial & ")")
            sSQL.Append(" AND (R.rfxCriCodCargo='0' OR R.rfxCriCodCargo='" & Replace(PES.sCodCargo, "'", "''") & "')")
            sSQL.Append(" AND (R.rfxCriCodLotacao='0' OR R.rfxCriCodLotacao='" & Replace(Trim(PES.sCodLotacao), "'", "''") & "')")
            sSQL.Append(" AND (R.rfxCriCodSindicato='0' OR R.rfxCriCodSindicato='" & Replace(Trim(PES.sCodSindicato), "'", "''") & "')")
            ' This ordering chooses the winning row: latest start date first, then lowest
            ' rfxPrioridade, then highest sequential number. The inner loop stores only the first
            ' row per code.
            sSQL.Append(" ORDER BY R.rfxCodigoRubrica,rfxDtInicioVigencia DESC, R.rfxPrioridade, R.rfxNroRubSequencial DESC")
            rs2 = goCnxA.Execute(sSQL.ToString, , 0)

            ' Pega as Rubricas Fixas
            If nNroResv = 0 Then
                ReDim vRFix(0)
                nVINDE = -1
                nNroResv = 1
            End If

            RubFixCod = rs2.Fields(0)
            RubFixNumVez = rs2.Fields(1)
            RubFixContDesc = rs2.Fields(2)
            RubFixDtFimVig = rs2.Fields(3)
            RubFixCriEmp = rs2.Fields(4)
            RubFixCriFilial = rs2.Fields(5)
            RubFixCriPess = rs2.Fields(6)
            RubFixCriCargo = rs2.Fields(7)
            RubFixCriSind = rs2.Fields(8)
            RubFixCriLot = rs2.Fields(9)
            RubFixNumRubSeq = rs2.Fields(10)
            RubFixDtIniVig = rs2.Fields(11)
            RubFixDtDesconto = rs2.Fields(12)
            RubFixDtPagto = rs2.Fields(13)
            RubFixReferencia = rs2.Fields(14)
            RubFixValor = rs2.Fields(15)

            If Not rs2.EOF Then
                nCodAnt = 0
                Do While Not rs2.EOF
                    ' Every row of rs2 has the same code, because the WHERE clause filters on
                    ' RubCod. Resetting nCodAnt to 0 therefore lets only the first row through;
                    ' the rest are just skipped by MoveNext.
                    If RubFixCod.Value <> nCodAnt Then
                        nCod = RubFixCod.Value
                        nCodAnt = nCod
                        nVINDE = nVINDE + 1
                        ' The first entry reuses element 0 created by ReDim vRFix(0). Each later
                        ' entry grows the array by one, keeping earlier entries.
                        If nVINDE > 0 Then
                            ReDim Preserve vRFix(nVINDE)
                        End If
                        ' When rfxNroVezes is positive, the count and the discount counter are
                        ' copied. Otherwise both start at 0, and rfR77 becomes -1 when the row's
                        ' end date is on or before a reference date chosen the same way as the
                        ' cutoff. That reference is M_dDtIniVig for null or 0, M_dDtIniVigOrig for
                        ' 1, and M_dDtPagto otherwise.
                        If RubFixNumVez.Value > 0 Then
                            vRFix(nVINDE).rfR76 = RubFixNumVez.Value
                            vRFix(nVINDE).rfR77 = RubFixContDesc.Value
                        Else
                            vRFix(nVINDE).rfR76 = 0
                            vRFix(nVINDE).rfR77 = 0
                            ' Verifica se é para contar o Desconto
                            If Not IsDBNull(RubFixDtFimVig.Value) Then
                                ' DateDiff6 with "d" counts days from the end date to the
                                ' reference date. An end date two days before the reference gives
                                ' 2, so rfR77 becomes -1; an end date one day after gives -1, so
                                ' rfR77 stays 0.
                                If IsDBNull(RubNum.Value) Then
                                    ' Verifica se esta dentro do periodo aberto
                                    If VB6VariantMethods.DateDiff6("d", RubFixDtFimVig.Value, M_dDtIniVig, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 Then
                                        vRFix(nVINDE).rfR77 = -1
                                    End If
                                ElseIf RubNum.Value = 0 Then
                                    ' Verifica se esta dentro do periodo aberto / fechado
                                    If VB6VariantMethods.DateDiff6("d", RubFixDtFimVig.Value, M_dDtIniVig, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 Then
                                        vRFix(nVINDE).rfR77 = -1
                                    End If
                                ElseIf RubNum.Value = 1 Then
                                    ' Verifica se esta dentro do Medio de Competencia
                                    If VB6VariantMethods.DateDiff6("d", RubFixDtFimVig.Value, M_dDtIniVigOrig, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 Then
                                        vRFix(nVINDE).rfR77 = -1
                                    End If
                                Else
                                    ' Verifica pela data de pagamento
                                    If VB6VariantMethods.DateDiff6("d", RubFixDtFimVig.Value, M_dDtPagto, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 Then
                                        vRFix(nVINDE).rfR77 = -1
                                    End If
                                End If
                            End If
                        End If
                        vRFix(nVINDE).rfEmp = RubFixCriEmp.Value
                        vRFix(nVINDE).rfFil = RubFixCriFilial.Value
                        vRFix(nVINDE).rfPes = RubFixCriPess.Value
                        vRFix(nVINDE).rfCrg = RubFixCriCargo.Value
                        vRFix(nVINDE).rfSnd = RubFixCriSind.Value
                        vRFix(nVINDE).rfLot = RubFixCriLot.Value
                        vRFix(nVINDE).rfOrd = RubFixNumRubSeq.Value
                        vRFix(nVINDE).rfDtI = RubFixDtIniVig.Value
                        vRFix(nVINDE).rfDtDesc = RubFixDtDesconto.Value
                        vRFix(nVINDE).rfDtPagto = RubFixDtPagto.Value
                        '***********
                        '  Houve mudanca de calculo da referencia da rubrica fixa,
                        '  para que sempre que seja atribuida uma referencia fixa,
                        '  preserve um valor fixo independente da referencia da
                        '  tabela de cargos.
                        '
                        '  Caso exista ocorrencia de verba fixa sobre verba fixa a
                        '  referencia da hora sera somada
                        '***********
                        BRB(nCod).EndRfx = nVINDE
                        ' When BRB(nCod).Proc is already 2, its Campo values are kept. In any
                        ' other case they are overwritten from this row and Proc is set to 1.
                        If BRB(nCod).Proc <> 2 Then
                            BRB(nCod).Campo(0) = oDll.CR_fFormataValor(RubFixReferencia.Value)
                            BRB(nCod).Campo(1) = oDll.CR_fFormataValor(RubFixValor.Value)
                            BRB(nCod).Proc = 1
                        End If
                    End If
                    rs2.MoveNext()
                Loop
            End If
            ' rs2 is closed and cleared on each pass, so the cleanup at Fim only closes it if an
            ' error left one open mid-loop.
            rs2.Close()
            rs2 = Nothing
            rs.MoveNext()
        Loop

        M_fMontaRFixa2 = True

Fim:
        If Not rs2 Is Nothing Then rs2.Close()
        rs2 = Nothing
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function

Erro_Montagem:
        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crError, "Carga das Rubricas Fixas")
        M_fMontaRFixa2 = False
        Resume Fim
    End Function

End Module
