' Loads an employee's summed payroll movements into the per-rubrica table BRB and answers yes/no
' questions about that employee from the database: stability, whether an appropriating payroll or
' vacation pay was already calculated, and contract suspension. Each function builds SQL by
' concatenating its parameters with the global FPG payroll context, runs it on goCnxA and reads
' only the first row or loops over the rows. Behaviour is steered by shared state: BRD(48).Num,
' M_DesprezaMovOriginal and the F_IgnoraHorasFolhaCompl / F_IgnoraValorFolhaCompl flags. The
' Short-returning checks report 1 for found, 0 for not found and -1 after an error has been passed
' to M_fMsgErro.
Option Strict Off
Option Explicit On

Imports ADODB
Imports ZENLERIO.M_Global
Imports CRLib80
Imports VBLibrary

Partial Module M_PdrLib

    ''' <summary>
    ''' Fills BRB for one person by summing reference and value per rubrica. At most two queries
    ''' run: one whose period depends on pTpFol and the BRD(48)/M_DesprezaMovOriginal pair, and,
    ''' only when BRD(48).Num is 1 and M_DesprezaMovOriginal is set, a second one over the original
    ''' competence that fills rubricas the first pass left untouched. Returns True on success and
    ''' False after an error.
    ''' </summary>
    Public Function M_fCarregaMovimento(ByVal pCodPessoa As Integer, ByVal pTpFol As Short) As Boolean

        Dim L_SqlStr As New Text.StringBuilder
        Dim RdoAux As ADODB.Recordset
        Dim iRtr As Short


        On Error GoTo LC_Erro

        iRtr = M_fMsgErro(0, "", , "")
        M_fCarregaMovimento = False

        ' RUBRICA is joined only when an ignore flag is set, because only then is
        ' rubTipoReferencia needed to skip hour ("HS") or value ("VL") rubricas.
        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            L_SqlStr.append("SELECT movCodRubrica, rubTipoReferencia, " &
                            "sum(movReferencia) As R, sum(movValor) As V ")
        Else
            ' The NULL placeholder keeps the result at four columns, so Fields(1) exists whichever
            ' branch built the query.
            L_SqlStr.append("SELECT movCodRubrica, NULL as t , " &
                            "sum(movReferencia) As R, sum(movValor) As V ")
        End If
        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            L_SqlStr.append(" FROM TIPOFOLHA_RUBRICA,MOVIMENTO, " &
                            "RUBRICA WHERE movCodPessoa=" & pCodPessoa)
        Else
            L_SqlStr.append(" FROM TIPOFOLHA_RUBRICA,MOVIMENTO WHERE movCodPessoa=" & pCodPessoa)
        End If
        ' This join keeps only rubricas configured in TIPOFOLHA_RUBRICA for the current payroll
        ' type under company '000'.
        L_SqlStr.append(" AND ttrCodigoRubrica=movCodRubrica")
        L_SqlStr.append(" AND ttrCodEmpresa='000'")
        L_SqlStr.append(" AND ttrTipoFolha='" & FPG.CodFolha & "'")
        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            L_SqlStr.append(" AND movCodRubrica=rubCodigoRubrica")
            L_SqlStr.append(" AND rubCodEmpresa='000'")
        End If

        ' For pTpFol 3 with movements not discarded, both FPG.CodFolha and FPG.CodFolhaApr are
        ' accepted, and the competence and validity dates are lower bounds rather than exact
        ' matches.
        If pTpFol = 3 Then
            ' BRD(48).Num 1 with M_DesprezaMovOriginal set restricts this pass to the working
            ' competence and validity start (FPG.Competencia, FPG.DtIniVig), not the original
            ' ones.
            If BRD(48).Num = 1 And M_DesprezaMovOriginal Then
                L_SqlStr.Append(" AND movTipoFolhaSecund='" & FPG.CodFolha & "'")
                L_SqlStr.Append(" AND movDataCompetencia =" & FPG.Competencia)
                L_SqlStr.Append(" AND movDtInicVigencial =" & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
            Else
                L_SqlStr.Append(" AND (movTipoFolhaSecund='" & FPG.CodFolha & "'")
                L_SqlStr.Append(" OR  movTipoFolhaSecund='" & FPG.CodFolhaApr & "')")
                L_SqlStr.Append(" AND movDataCompetencia >=" & FPG.CompetOriginal)
                L_SqlStr.Append(" AND movDtInicVigencial >=" & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD))
            End If
        Else
            If BRD(48).Num = 1 And M_DesprezaMovOriginal Then
                L_SqlStr.Append(" AND movTipoFolhaSecund='" & FPG.CodFolha & "'")
                L_SqlStr.Append(" AND movDataCompetencia=" & FPG.Competencia)
                L_SqlStr.Append(" AND movDtInicVigencial=" & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
            Else
                ' In every other case the movements must match the original competence and
                ' validity start exactly.
                L_SqlStr.Append(" AND movTipoFolhaSecund='" & FPG.CodFolha & "'")
                L_SqlStr.Append(" AND movDataCompetencia=" & FPG.CompetOriginal)
                L_SqlStr.Append(" AND movDtInicVigencial=" & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD))
            End If
        End If

        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            ' rubTipoReferencia must appear in GROUP BY because it is selected without an
            ' aggregate.
            L_SqlStr.append(" GROUP BY movCodRubrica, rubTipoReferencia")
        Else
            L_SqlStr.append(" GROUP BY movCodRubrica")
        End If

        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        ' The Field objects are taken once; they show the current record's values as MoveNext
        ' advances.
        Dim Campo1 As ADODB.Field = RdoAux.Fields(0)
        Dim Campo2 As ADODB.Field = RdoAux.Fields(1)
        Dim Campo3 As ADODB.Field = RdoAux.Fields(2)
        Dim Campo4 As ADODB.Field = RdoAux.Fields(3)

        While RdoAux.EOF = False
            'conteudo parametrizado para 
            'totalizador de folha principal 

            ' se a base de calculo nao estiver desprezando os movimentos da folha de trabalho (original)
            ' e parametro de base de cálculo VALOR folha complementar estiver parametrizado e for igual 
            ' a VALOR na TABTIPDAD entam  pula para a próxima rubrica atentendo o fator que 
            ' foi informado na parametrizacao...fazer para hora folha complementar
            ' os totalizadores da folha complementar são zerados para não interferir nos valores 
            ' originais da folha e posteriormente calculados originais mais complementar

            If BRD(48).Num = 1 And Not M_DesprezaMovOriginal Then
                ' UCase is only reached when an ignore flag is 1, which is exactly when column 1
                ' holds the real rubTipoReferencia and not the NULL placeholder.
                If F_IgnoraHorasFolhaCompl = 1 Then
                    If UCase(Campo2.Value) = "HS" Then
                        GoTo LC_Loop1
                    End If
                End If
            End If

            If BRD(48).Num = 1 And Not M_DesprezaMovOriginal Then
                If F_IgnoraValorFolhaCompl = 1 Then
                    If UCase(Campo2.Value) = "VL" Then
                        GoTo LC_Loop1
                    End If
                End If
            End If

            ' The rubrica code indexes BRB directly. Proc 2 marks it as loaded, Campo(0) receives
            ' the summed reference and Campo(1) the summed value, both passed through
            ' CR_fFormataValor.
            BRB(Campo1.Value).Proc = 2
            BRB(Campo1.Value).Campo(0) = oDll.CR_fFormataValor(Campo3.Value)
            BRB(Campo1.Value).Campo(1) = oDll.CR_fFormataValor(Campo4.Value)

            If BRD(48).Num = 1 And M_DesprezaMovOriginal Then  'conteudo do masterMov
                ' InfCompl 1 tags rubricas whose totals came from the working competence.
                BRB(Campo1.Value).InfCompl = 1
            End If

LC_Loop1:
            RdoAux.MoveNext()
        End While

        'pega movimentos de toda a competencia de trabalho
        If BRD(48).Num = 0 Or Not M_DesprezaMovOriginal Then
            ' When BRD(48).Num is 0 or movements are not discarded, the first pass already covered
            ' the needed period and the function ends here with success.
            M_fCarregaMovimento = True
            GoTo LC_Sair
        End If

        'conteudo da competencia de trabalho masterMov
        L_SqlStr.Clear()
        ' The second query repeats the first with the original-competence filters, so rubricas
        ' that only have movements in the original period can still be loaded.
        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            L_SqlStr.append("SELECT movCodRubrica, rubTipoReferencia, " &
                            "sum(movReferencia) As R, sum(movValor) As V ")
        Else
            L_SqlStr.append("SELECT movCodRubrica, NULL as t , " &
                            "sum(movReferencia) As R, sum(movValor) As V ")
        End If
        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            L_SqlStr.append(" FROM TIPOFOLHA_RUBRICA,MOVIMENTO, " &
                            "RUBRICA WHERE movCodPessoa=" & pCodPessoa)
        Else
            L_SqlStr.append(" FROM TIPOFOLHA_RUBRICA,MOVIMENTO WHERE movCodPessoa=" & pCodPessoa)
        End If
        L_SqlStr.Append(" AND ttrCodigoRubrica=movCodRubrica")
        L_SqlStr.Append(" AND ttrCodEmpresa='000'")
        L_SqlStr.Append(" AND ttrTipoFolha='" & FPG.CodFolha & "'")
        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            L_SqlStr.append(" AND movCodRubrica=rubCodigoRubrica")
            L_SqlStr.append(" AND rubCodEmpresa='000'")
        End If

        If pTpFol = 3 Then
            L_SqlStr.Append(" AND (movTipoFolhaSecund='" & FPG.CodFolha & "'")
            L_SqlStr.Append(" OR  movTipoFolhaSecund='" & FPG.CodFolhaApr & "')")
            L_SqlStr.Append(" AND movDataCompetencia >=" & FPG.CompetOriginal)
            L_SqlStr.Append(" AND movDtInicVigencial >=" & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD))
        Else
            L_SqlStr.Append(" AND movTipoFolhaSecund='" & FPG.CodFolha & "'")
            L_SqlStr.Append(" AND movDataCompetencia=" & FPG.CompetOriginal)
            L_SqlStr.Append(" AND movDtInicVigencial=" & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD))
        End If

        If F_IgnoraHorasFolhaCompl = 1 Or
           F_IgnoraValorFolhaCompl = 1 Then
            L_SqlStr.append(" GROUP BY movCodRubrica, rubTipoReferencia")
        Else
            L_SqlStr.append(" GROUP BY movCodRubrica")
        End If

        ' The first recordset is closed before the variable is reused, because LC_Sair closes only
        ' whatever RdoAux holds at the end.
        RdoAux.Close()
        RdoAux = Nothing
        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        Dim Campo2_1 As ADODB.Field = RdoAux.Fields(0)
        Dim Campo2_2 As ADODB.Field = RdoAux.Fields(1)
        Dim Campo2_3 As ADODB.Field = RdoAux.Fields(2)
        Dim Campo2_4 As ADODB.Field = RdoAux.Fields(3)

        While RdoAux.EOF = False
            'conteudo parametrizado para  totalizador de folha principal 

            ' se a base de calculo nao estiver desprezando os movimentos da folha competencia de trabalho masterMov
            ' e parametro de base de cálculo VALOR folha complementar estiver parametrizado e for igual 
            ' a VALOR na TABTIPDAD entam  pula para a próxima rubrica atentendo o fator que 
            ' foi informado na parametrizacao...fazer para hora folha complementar
            ' os totalizadores da folha complementar são zerados para não interferir nos valores 
            ' originais da folha e posteriormente calculados originais mais complementar

            If BRD(48).Num = 1 Then
                ' The skip conditions test BRD(48).Num alone here, since reaching this loop
                ' already requires M_DesprezaMovOriginal to be set.
                If F_IgnoraHorasFolhaCompl = 1 Then
                    If UCase(Campo2_2.Value) = "HS" Then
                        GoTo LC_Loop2
                    End If
                End If
            End If

            If BRD(48).Num = 1 Then
                If F_IgnoraValorFolhaCompl = 1 Then
                    If UCase(Campo2_2.Value) = "VL" Then
                        GoTo LC_Loop2
                    End If
                End If
            End If

            ' Only rubricas with Proc still 0 are filled, so working-competence totals from the
            ' first pass take precedence. For example, if rubrica 10 got a value of 500 in pass
            ' one and 300 here, it keeps 500 and InfCompl 1.
            If BRB(Campo2_1.Value).Proc = 0 Then
                BRB(Campo2_1.Value).Proc = 2
                BRB(Campo2_1.Value).Campo(0) = oDll.CR_fFormataValor(Campo2_3.Value)
                BRB(Campo2_1.Value).Campo(1) = oDll.CR_fFormataValor(Campo2_4.Value)
            End If

LC_Loop2:
            RdoAux.MoveNext()
        End While

        M_fCarregaMovimento = True

LC_Sair:
        ' This block is shared by the normal and error exits; the Nothing test covers a failure
        ' before any recordset was assigned.
        If Not RdoAux Is Nothing Then
            RdoAux.Close()
        End If

        RdoAux = Nothing
        Exit Function

LC_Erro:
        ' Errors are reported with the "Carga dos Movimentos" context, and control resumes at
        ' LC_Sair so the recordset is still closed.
        iRtr = M_fMsgErro(Err.Number, Err.Description, , "Carga dos Movimentos")
        M_fCarregaMovimento = False

        Resume LC_Sair
        Resume

    End Function

    ''' <summary>
    ''' Returns 1 if any of four sources shows stability at pData, 0 if none does, and -1 on error.
    ''' All four queries always run even after one has already set 1, so a later success never
    ''' resets the result to 0.
    ''' </summary>
    Function M_fSePessTemEstab(ByVal pCodPessoa As Integer,
                               ByVal pData As Object) As Short

        Dim iRtr As Short
        Dim RdoAux As ADODB.Recordset
        Dim L_SqlStr As New Text.StringBuilder

        On Error GoTo LC_Erro

        'se o funcionário for dir.sindical 
        ' nao faz fica estabilidade em diss coletivo
        M_fSePessTemEstab = 0

        ' The first source is the union-director flag on the employee record; any matching row is
        ' enough, with no date check.
        L_SqlStr.Append("Select pffIdDirigSindic " &
                        "FROM PESSOA_FIS_FUNC ")
        L_SqlStr.Append(" WHERE pffCodPessoa = " & pCodPessoa)
        L_SqlStr.Append(" And pffIdDirigSindic =1 ")

        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        If Not RdoAux.EOF Then
            'Testa 650 (foi eleito dirigente sindical)
            M_fSePessTemEstab = 1
        End If

        'se o funcionario, teve mandato de dir. sindical termina-mos
        'de se estabilizar
        L_SqlStr.Clear()
        L_SqlStr.Append("Select disDtFimEstabilidade " &
                        "FROM DIR_SINDICAL WHERE disCodPessoa = " & pCodPessoa)
        ' Sorting by end date descending puts the latest mandate first, and only that first row is
        ' examined. If its date is null, this source adds nothing.
        L_SqlStr.Append(" ORDER BY disDtFimEstabilidade DESC ")

        RdoAux.Close()
        RdoAux = Nothing
        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        ' DateDiff6 in days from the end date to pData is negative when pData falls before the end
        ' of stability. For example, an end date 10 days after pData gives -10 and sets 1, while
        ' the same day gives 0 and does not.
        If Not RdoAux.EOF AndAlso Not IsDBNull(RdoAux.Fields("disDtFimEstabilidade").Value) Then
            'Testa 666 (se o funcionario, teve mandato de dir. sindical termina-mos
            'de se estabilizar)
            If VB6VariantMethods.DateDiff6("d", RdoAux.Fields("disDtFimEstabilidade").Value, pData, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                M_fSePessTemEstab = 1
            End If
        End If

        'se o funcionário, teve mandato de dir. em cipa terminamos de 
        'se estabilizar
        L_SqlStr.Clear()
        L_SqlStr.append("Select cipCodPessoa, cipDataFimEstabilidade ")
        L_SqlStr.append(" FROM SAU_CIPA_MEMBRO WHERE cipCodPessoa = " & pCodPessoa)
        L_SqlStr.Append(" ORDER BY cipDataFimEstabilidade DESC ")

        RdoAux.Close()
        RdoAux = Nothing
        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        ' Same latest-row rule for CIPA membership: the newest cipDataFimEstabilidade is compared
        ' against pData.
        If Not RdoAux.EOF AndAlso Not IsDBNull(RdoAux.Fields("cipDataFimEstabilidade").Value) Then
            'Testa 667 (se o funcionário, teve mandato de dir. em cipa terminamos de 
            'se estabilizar)
            If VB6VariantMethods.DateDiff6("d", RdoAux.Fields("cipDataFimEstabilidade").Value, pData, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                M_fSePessTemEstab = 1
            End If
        End If

        'se a data de fim de estabilidade é maior ou igual à data 
        'estabelecida
        L_SqlStr.Clear()
        L_SqlStr.append("Select hafCodPessoa, hafDataFimEstabil ")
        L_SqlStr.append(" FROM HIST_AFASTAMENTO ")
        L_SqlStr.append(" WHERE hafCodPessoa = " & pCodPessoa)
        ' Here the query itself drops null end dates, so the first row is the latest real
        ' stability end from the absence history.
        L_SqlStr.Append(" And hafDataFimEstabil Is Not null")
        L_SqlStr.Append(" ORDER BY hafDataFimEstabil DESC ")

        RdoAux.Close()
        RdoAux = Nothing
        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        If Not RdoAux.EOF AndAlso Not IsDBNull(RdoAux.Fields("hafDataFimEstabil").Value) Then
            If VB6VariantMethods.DateDiff6("d", RdoAux.Fields("hafDataFimEstabil").Value, pData, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                M_fSePessTemEstab = 1
            End If
        End If

LC_Sair:
        If Not RdoAux Is Nothing Then
            RdoAux.Close()
        End If

        RdoAux = Nothing
        Exit Function

LC_Erro:
        iRtr = M_fMsgErro(Err.Number, Err.Description, , "Verifica Estabilidade")
        ' -1 lets callers tell a failed check apart from "no stability".
        M_fSePessTemEstab = -1

        Resume LC_Sair
    End Function

    ''' <summary>
    ''' Returns 1 when FICHAFINANC_DETALHE already holds lines for this person with the
    ''' appropriating payroll type as both primary and secondary type, characteristic 0, the current
    ''' competence and M_dDtIniVig as validity start; 0 when none exist, -1 on error.
    ''' </summary>
    Function M_fApropJaCalculada(ByVal pCodPessoa As Integer) As Short

        Dim iRtn As Short
        Dim RdoAux As ADODB.Recordset
        Dim L_SqlStr As New Text.StringBuilder

        On Error GoTo LC_Erro

        M_fApropJaCalculada = 0
        iRtn = M_fMsgErro(0, "", , "")

        L_SqlStr.Append("SELECT finCodPessoa FROM FICHAFINANC_DETALHE " &
                        "WHERE finCodPessoa=" & pCodPessoa)
        L_SqlStr.Append(" And finDataCompet=" & FPG.Competencia)
        L_SqlStr.Append(" And finTipoFolha='" & FPG.CodFolhaApr & "'")
        L_SqlStr.Append(" AND finTipoFolhaSecund='" & FPG.CodFolhaApr & "'")
        L_SqlStr.Append(" AND finCaracFolha=0")
        L_SqlStr.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        ' Only the existence of a first row is tested, so the ordering has no effect on the
        ' result.
        L_SqlStr.Append(" ORDER BY finCodigoRubrica")

        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        If Not RdoAux.EOF Then
            M_fApropJaCalculada = 1
        End If

LC_Sair:
        If Not RdoAux Is Nothing Then
            RdoAux.Close()
        End If

        RdoAux = Nothing
        Exit Function

LC_Erro:
        iRtn = M_fMsgErro(Err.Number, Err.Description, , "Verif. Apropriadora")
        M_fApropJaCalculada = -1

        Resume LC_Sair

    End Function

    ''' <summary>
    ''' Returns 1 if the person has any financial-record line in FPG.Competencia whose secondary
    ''' payroll type is classified in TIPOFOLHA with tflTipoFolha 1; 0 if not, -1 on error.
    ''' </summary>
    Function M_fFeriasJaCalculadas(ByVal pCodPessoa As Integer) As Short

        Dim iRtn As Short
        Dim RdoAux As ADODB.Recordset
        Dim L_SqlStr As New Text.StringBuilder

        On Error GoTo LC_Erro

        M_fFeriasJaCalculadas = 0
        iRtn = M_fMsgErro(0, "", , "")

        L_SqlStr.Append("SELECT finCodPessoa FROM FICHAFINANC_DETALHE, " &
                        "TIPOFOLHA WHERE finCodPessoa=" & pCodPessoa)
        L_SqlStr.Append(" AND finDataCompet=" & FPG.Competencia)
        L_SqlStr.Append(" AND finTipoFolhaSecund= tflCodFolha")
        L_SqlStr.Append(" AND tflTipoFolha = 1")

        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        If Not RdoAux.EOF Then
            M_fFeriasJaCalculadas = 1
        End If

LC_Sair:
        If Not RdoAux Is Nothing Then
            RdoAux.Close()
        End If

        RdoAux = Nothing
        Exit Function

LC_Erro:
        iRtn = M_fMsgErro(Err.Number, Err.Description, , "Verif. Férias na Competência")
        M_fFeriasJaCalculadas = -1

        Resume LC_Sair

    End Function

    ''' <summary>
    ''' Returns 1 when an absence of a type with tafIndEstabilidade 9 overlaps the period pDataI to
    ''' pDataF, 0 otherwise, and -1 on error.
    ''' </summary>
    Function M_f77VerifSuspContr(ByVal pCodPessoa As Integer,
                                 ByVal pDataI As String,
                                 ByVal pDataF As String) As Short
        Dim L_SqlStr As New Text.StringBuilder
        Dim RdoAux As ADODB.Recordset
        Dim iRtn As Short

        On Error GoTo RD_Erro

        L_SqlStr.Append("SELECT hafCodPessoa FROM HIST_AFASTAMENTO, " &
                        "TIPO_AFASTAMENTO WHERE")
        L_SqlStr.Append(" hafCodPessoa=" & pCodPessoa)
        ' The two comparisons form an interval-overlap test. For example, an absence from day 5 to
        ' day 12 overlaps a period from day 10 to day 20 because 5 <= 20 and 12 >= 10. A row with
        ' a null return date fails the >= comparison under SQL null rules and is not counted.
        L_SqlStr.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(pDataF, M_iClasseBD))
        L_SqlStr.Append(" AND hafDataRetorno >=" & oDll.CR_FormatData(pDataI, M_iClasseBD))
        L_SqlStr.Append(" AND hafTipoAfastamento = tafTipoAfastamento")
        L_SqlStr.Append(" AND tafIndEstabilidade = 9")

        RdoAux = goCnxA.Execute(L_SqlStr.ToString)

        If Not RdoAux.EOF Then
            M_f77VerifSuspContr = 1
        Else
            M_f77VerifSuspContr = 0
        End If

RD_Sair:
        If Not RdoAux Is Nothing Then
            RdoAux.Close()
        End If

        RdoAux = Nothing
        Exit Function

' The error path reports with the "Verifica Suspensão de Contrato" context and resumes at RD_Sair
' to release the recordset.
RD_Erro:
        iRtn = M_fMsgErro(Err.Number, Err.Description, , "Verifica Suspensão de Contrato")
        M_f77VerifSuspContr = -1

        Resume RD_Sair

    End Function

End Module
