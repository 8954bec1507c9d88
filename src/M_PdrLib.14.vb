' Loads payroll entry data for the current person and payroll type into shared module arrays,
' mainly BRB, which is indexed by entry code and holds a status in Proc and working figures in
' Campo(0) and Campo(1). Fixed entries from RUBRICA_FIXA fill both vRFix and BRB, linked through
' BRB(code).EndRfx, and M_f76SetDescRFixa later writes a repetition counter back for the RFIX
' record through M_f76SetContRFixa. Schedule distributions and bonuses are loaded into BRB as
' well, and M_fAcumulaBase spreads a posted amount into other entries along an RBI chain. Each
' function first calls M_fMsgErro() with no arguments, and on a runtime error it reports through
' M_fMsgErro and returns False. The loaders expect FPG, PES, goCnxA and oDll to be ready before
' they are called, and bonus loading adds onto Campo(1), so call order changes the totals.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports VB6 = VBLibrary.VB6Methods
Imports System.Data
Imports System.Text
Imports CRLib80

Partial Module M_PdrLib

#Region "Manipulacao de Rubricas Fixas"

    ''' <summary>
    ''' Builds vRFix with one slot per fixed entry code that applies to the current person and
    ''' payroll type, and seeds BRB with that entry's reference and value. Returns False and leaves
    ''' vRFix partly filled if the query or any row fails.
    ''' </summary>
    Public Function M_fMontaRFixa() As Boolean
        Dim iCodRub As Short
        Dim sSql As New StringBuilder
        Dim oRs As ADODB.Recordset
        Dim iCodAnt, iCont As Short
        Dim iIdxRubFix As Short

        On Error GoTo Trata_Erro

        M_fMsgErro()

        iCont = 0
        M_fMontaRFixa = False

        ' The 17 columns are read back by position in Fields(0) to Fields(16), so any change to
        ' this column list must also change those indexes.
        sSql.Append(" SELECT rfxCodigoRubrica, rfxNroVezes, rfxContDesc, rfxDtFimVigencia, rubCompHorNormal, rfxCriCodEmpresa, rfxCriNroFilial, ")
        sSql.Append(" rfxCriCodPessoa, rfxCriCodCargo, rfxCriCodSindicato, rfxCriCodLotacao, rfxNroRubSequencial, rfxDtInicioVigencia, ")
        sSql.Append(" rfxDataDesconto, rfxDataPagamento, rfxReferencia, rfxValor ")
        '+--------------------------------------------------------------------------+
        '|*PARA VERIFICAR SE O REGISTRO TEM VIGENCIA PRA ESSA FOLHA ACESSAR A TABELA|
        '|*TIPOFOLHA_RUBRICA QUE CONTEM OS TIPOS DE RUBRICAS POSSIVEIS PARA CADA   |
        '|TIPO DE FOLHA (A COMENTAR)                                                |
        '+--------------------------------------------------------------------------+
        sSql.Append("  FROM ((")
        ' The join to TIPOFOLHA_RUBRICA keeps only codes that are allowed for the current payroll
        ' type, FPG.CodFolha.
        sSql.Append(" RUBRICA RUB INNER JOIN RUBRICA_FIXA R ON (")
        sSql.Append(" R.rfxCodEmpresa = RUB.rubCodEmpresa")
        sSql.Append(" AND RUB.rubCodigoRubrica = R.rfxCodigoRubrica)")
        sSql.Append(" INNER JOIN TIPOFOLHA_RUBRICA T ON ")
        sSql.Append(" T.ttrCodigoRubrica=R.rfxCodigoRubrica")
        sSql.Append(" ))")
        sSql.Append(" WHERE ")
        sSql.Append(" RUB.rubComposicao ='F'")
        sSql.Append(" AND RUB.rubCodEmpresa ='000'")
        sSql.Append(" AND R.rfxHabilitado='1'")
        ' Apostrophes are doubled so the value stays a single SQL string literal. The same is done
        ' for every text criterion below.
        sSql.Append(" AND T.ttrTipoFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
        ' The start-date cutoff depends on rubCompHorNormal: null or 0 uses M_dDtFimVig, 1 uses
        ' M_dDtFimVigOrig, and above 1 uses M_dDtPagto. A negative value matches no branch, so
        ' such rows are never loaded.
        sSql.Append(" AND ((rubCompHorNormal IS NULL ")
        sSql.Append(" AND R.rfxDtInicioVigencia <=" & oDll.CR_FormatData(M_dDtFimVig, M_iClasseBD) & ") ")
        sSql.Append(" OR ((NOT rubCompHorNormal IS NULL AND rubCompHorNormal = 0) ")
        sSql.Append(" AND R.rfxDtInicioVigencia <=" & oDll.CR_FormatData(M_dDtFimVig, M_iClasseBD) & ") ")
        sSql.Append(" OR ((NOT rubCompHorNormal IS NULL AND rubCompHorNormal = 1) ")
        sSql.Append(" AND R.rfxDtInicioVigencia <=" & oDll.CR_FormatData(M_dDtFimVigOrig, M_iClasseBD) & ") ")
        sSql.Append(" OR ((NOT rubCompHorNormal IS NULL AND rubCompHorNormal > 1) ")
        sSql.Append(" AND R.rfxDtInicioVigencia <=" & oDll.CR_FormatData(M_dDtPagto, M_iClasseBD) & ") ")
        sSql.Append(") ")
        ' Each criterion column treats '000', 0 or '0' as a wildcard. A row matches when every
        ' criterion is either the wildcard or equals the person's or company's value. Lotação and
        ' sindicato are trimmed before the comparison.
        sSql.Append(" AND (R.rfxCriCodEmpresa='000' OR R.rfxCriCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "')")
        sSql.Append(" AND (R.rfxCriCodPessoa=0 OR R.rfxCriCodPessoa=" & PES.lCodPess & ")")
        sSql.Append(" AND (R.rfxCriNroFilial=0 OR R.rfxCriNroFilial=" & PES.iNroFilial & ")")
        sSql.Append(" AND (R.rfxCriCodCargo='0' OR R.rfxCriCodCargo='" & Replace(PES.sCodCargo, "'", "''") & "')")
        sSql.Append(" AND (R.rfxCriCodLotacao='0' OR R.rfxCriCodLotacao='" & Replace(Trim(PES.sCodLotacao), "'", "''") & "')")
        sSql.Append(" AND (R.rfxCriCodSindicato='0' OR R.rfxCriCodSindicato='" & Replace(Trim(PES.sCodSindicato), "'", "''") & "')")
        ' The loop below keeps only the first row of each code. Because of this ordering, that row
        ' is the one with the latest start date, then the lowest rfxPrioridade, then the highest
        ' rfxNroRubSequencial.
        sSql.Append(" ORDER BY RUB.rubCodigoRubrica ASC, R.rfxCodigoRubrica, rfxDtInicioVigencia DESC, R.rfxPrioridade, R.rfxNroRubSequencial DESC")
        oRs = goCnxA.Execute(sSql.ToString, , 0)

        With oRs
            Dim iFHCodigoRubrica As ADODB.Field     '00 INTEGER
            Dim iFHNroVezes As ADODB.Field          '01 TINYINT
            Dim iFHContDesc As ADODB.Field          '02 TINYINT
            Dim iFHDtFimVigencia As ADODB.Field     '03 DATETIME
            Dim iFHCompHorNormal As ADODB.Field     '04
            Dim iFHCriCodEmpresa As ADODB.Field     '05 CHAR(03)
            Dim iFHCriNroFilial As ADODB.Field      '06 SMALLINT
            Dim iFHCriCodPessoa As ADODB.Field      '07 INTEGER
            Dim iFHCriCodCargo As ADODB.Field       '08 CHAR(06)
            Dim iFHCriCodSindicato As ADODB.Field   '009 CHAR(03)
            Dim iFHCriCodLotacao As ADODB.Field     '010 CHAR(03)
            Dim iFHNroRubSequencial As ADODB.Field  '011 TINYINT
            Dim iFHDtInicioVigencia As ADODB.Field  '012 DATETIME
            Dim iFHDtFimDesconto As ADODB.Field     '013
            Dim iFHDtPagamento As ADODB.Field       '014
            Dim iFHReferencia As ADODB.Field        '015 FLOAT
            Dim iFHValor As ADODB.Field             '016 FLOAT

            ' The Field objects are bound once. After each MoveNext their Value reflects the
            ' current row.
            iFHCodigoRubrica = .Fields(0)
            iFHNroVezes = .Fields(1)
            iFHContDesc = .Fields(2)
            iFHDtFimVigencia = .Fields(3)
            iFHCompHorNormal = .Fields(4)
            iFHCriCodEmpresa = .Fields(5)
            iFHCriNroFilial = .Fields(6)
            iFHCriCodPessoa = .Fields(7)
            iFHCriCodCargo = .Fields(8)
            iFHCriCodSindicato = .Fields(9)
            iFHCriCodLotacao = .Fields(10)
            iFHNroRubSequencial = .Fields(11)
            iFHDtInicioVigencia = .Fields(12)
            iFHDtFimDesconto = .Fields(13)
            iFHDtPagamento = .Fields(14)
            iFHReferencia = .Fields(15)
            iFHValor = .Fields(16)

            ' iCont was just set to 0, so this always runs. vRFix restarts with one slot and the
            ' index starts at -1, so the first code lands at index 0. With no rows, that single
            ' slot stays unfilled.
            If iCont = 0 Then
                ReDim vRFix(0)
                iIdxRubFix = -1
                iCont = 1
            End If

            If Not .EOF Then
                ' 0 serves as the "no previous code" marker, so a row whose code is 0 never starts
                ' a new entry.
                iCodAnt = 0
                Do Until .EOF
                    ' Rows that repeat the previous code are ignored, because only the first,
                    ' best-ranked row of each code counts.
                    If iFHCodigoRubrica.Value = iCodAnt Then
                    Else
                        iCodRub = iFHCodigoRubrica.Value
                        iCodAnt = iCodRub

                        iIdxRubFix = iIdxRubFix + 1

                        ' Slot 0 already exists from the initial ReDim, so the array only grows
                        ' from the second code onward. Preserve keeps the earlier entries.
                        If iIdxRubFix > 0 Then
                            ReDim Preserve vRFix(0 To iIdxRubFix)
                        End If

                        ' A positive rfxNroVezes copies the allowed count and the current counter.
                        ' Otherwise both are zero, and rfR77 becomes -1 when the end date has
                        ' already passed.
                        If iFHNroVezes.Value > 0 Then
                            vRFix(iIdxRubFix).rfR76 = iFHNroVezes.Value
                            vRFix(iIdxRubFix).rfR77 = iFHContDesc.Value
                        Else
                            vRFix(iIdxRubFix).rfR76 = 0
                            vRFix(iIdxRubFix).rfR77 = 0
                            ' DateDiff("d", end, ref) >= 0 means the end date is on or before the
                            ' reference day. For example, an end date of the 10th with a reference
                            ' of the 10th gives 0, which marks -1. The reference is chosen like
                            ' the SQL cutoff, but uses the start-of-period dates instead.
                            If Not IsDBNull(iFHDtFimVigencia.Value) Then
                                If IsDBNull(iFHCompHorNormal.Value) Then
                                    If DateDiff("d", iFHDtFimVigencia.Value, M_dDtIniVig) >= 0 Then
                                        vRFix(iIdxRubFix).rfR77 = -1
                                    End If
                                Else
                                    If iFHCompHorNormal.Value = 0 Then
                                        If DateDiff("d", iFHDtFimVigencia.Value, M_dDtIniVig) >= 0 Then
                                            vRFix(iIdxRubFix).rfR77 = -1
                                        End If
                                    Else
                                        If iFHCompHorNormal.Value = 1 Then
                                            If DateDiff("d", iFHDtFimVigencia.Value, M_dDtIniVigOrig) >= 0 Then
                                                vRFix(iIdxRubFix).rfR77 = -1
                                            End If
                                        Else
                                            'iFHCompHorNormal.Value>1
                                            If DateDiff("d", iFHDtFimVigencia.Value, M_dDtPagto) >= 0 Then
                                                vRFix(iIdxRubFix).rfR77 = -1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' These are the same criterion columns that M_f76SetContRFixa matches in
                        ' its WHERE clause when it updates the counter.
                        vRFix(iIdxRubFix).rfEmp = iFHCriCodEmpresa.Value
                        vRFix(iIdxRubFix).rfFil = iFHCriNroFilial.Value
                        vRFix(iIdxRubFix).rfPes = iFHCriCodPessoa.Value
                        vRFix(iIdxRubFix).rfCrg = iFHCriCodCargo.Value
                        vRFix(iIdxRubFix).rfSnd = iFHCriCodSindicato.Value
                        vRFix(iIdxRubFix).rfLot = iFHCriCodLotacao.Value
                        vRFix(iIdxRubFix).rfOrd = iFHNroRubSequencial.Value
                        vRFix(iIdxRubFix).rfDtI = iFHDtInicioVigencia.Value
                        vRFix(iIdxRubFix).rfDtDesc = iFHDtFimDesconto.Value
                        vRFix(iIdxRubFix).rfDtPagto = iFHDtPagamento.Value

                        ' Links the code to its vRFix slot so later steps can find the fixed-entry
                        ' details.
                        BRB(iCodRub).EndRfx = iIdxRubFix

                        ' Proc 2 marks a value already changed in processing, so its reference and
                        ' value are kept. Otherwise Campo(0) gets the reference, Campo(1) gets the
                        ' value, and Proc is set to 1.
                        If BRB(iCodRub).Proc <> 2 Then
                            BRB(iCodRub).Campo(0) = oDll.CR_fFormataValor(iFHReferencia.Value)
                            BRB(iCodRub).Campo(1) = oDll.CR_fFormataValor(iFHValor.Value)
                            BRB(iCodRub).Proc = 1
                        End If
                    End If

                    .MoveNext()
                Loop
            End If
        End With

        M_fMontaRFixa = True

' Both the success path and the error path pass through here. The recordset is closed only if
' Execute managed to return one.
L0:
        If Not oRs Is Nothing Then
            oRs.Close()
        End If
        oRs = Nothing
        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, Err.Description, CRMSG_Erro, "Carga das Rubricas Fixas")
        M_fMontaRFixa = False
        ' Resume clears the error and continues at the common exit, so the function returns the
        ' False just set.
        Resume L0
        Resume

    End Function

    ''' <summary>
    ''' Writes pCont into rfxContDesc for the RUBRICA_FIXA row identified by RFIX's key and
    ''' criterion values. Lotação and sindicato are trimmed the same way as in the load query.
    ''' Returns True once the statement runs, even if no row matched.
    ''' </summary>
    Public Function M_f76SetContRFixa(ByVal pCont As Short) As Boolean
        Dim sSql As New StringBuilder

        On Error GoTo Trata_Erro

        M_fMsgErro()

        sSql.Append("UPDATE RUBRICA_FIXA")
        sSql.Append(" SET rfxContDesc=" & CStr(pCont))
        sSql.Append(" WHERE rfxCodEmpresa='000'")
        sSql.Append(" AND rfxDtInicioVigencia=" & oDll.CR_FormatData(RFIX.DataIni, M_iClasseBD))
        sSql.Append(" AND rfxNroRubSequencial=" & CStr(RFIX.Ordem))
        sSql.Append(" AND rfxCodigoRubrica=" & CStr(RFIX.Rubrica))
        sSql.Append(" AND rfxCriCodPessoa=" & RFIX.CodPess)
        sSql.Append(" AND rfxCriCodEmpresa='" & Replace(RFIX.Empresa, "'", "''") & "'")
        sSql.Append(" AND rfxCriNroFilial=" & RFIX.Filial)
        sSql.Append(" AND rfxCriCodCargo='" & Replace(RFIX.Cargo, "'", "''") & "'")
        sSql.Append(" AND rfxCriCodSindicato='" & Replace(Trim(RFIX.Sindic), "'", "''") & "'")
        sSql.Append(" AND rfxCriCodLotacao='" & Replace(Trim(RFIX.Lotacao), "'", "''") & "'")
        goCnxA.Execute(sSql.ToString)

        M_f76SetContRFixa = True

L0:
        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, Err.Description, CRMSG_Erro, "Contador de Rub. Fixa")
        M_f76SetContRFixa = False
        Resume L0

    End Function

    ''' <summary>
    ''' Only acts when RFIX.NroVezes &gt; 0, and otherwise returns True without touching the
    ''' database. With pModo 0 the new counter is BRD(77).Num + pIncr, or 0 when pIncr is 0. Any
    ''' other pModo stores pIncr as given. For example, Num 2 with pIncr 1 in mode 0 writes 3.
    ''' </summary>
    Public Function M_f76SetDescRFixa(ByVal pIncr As Short _
                                      , ByVal pModo As Short _
                                      ) As Boolean
        Dim iContDesc As Short


        On Error GoTo Trata_Erro

        M_fMsgErro()

        'CASO O USUARIO SOLICITE QUE SÓ QUER UM PAGAMENTO
        'ZERO NÃO SERÁ ATRIBUIDO AO CONTADOR, DEVE SER FETO NA
        'TELA PELO USUARIO QUE ESCOLHER A DATA DE PAGAMENTO NOVA

        With RFIX
            If .NroVezes > 0 Then

                'SE INACESSIVEL INCREMENTA CONTADOR
                If pModo = 0 Then
                    'ATUALIZA CONTADOR DE REGISTRO EM ARRAY, ATENCAO CONTADOR
                    'INICIA COM ZERO

                    If pIncr = 0 Then
                        iContDesc = 0
                    Else
                        iContDesc = BRD(77).Num + pIncr
                    End If

                    ' The log receives the counter value from before the update. A result of -2
                    ' stops the function before anything is written.
                    If M_fLogRFixa(0, BRD(77).Num) = -2 Then
                        GoTo Erro_Param
                    End If
                Else
                    iContDesc = pIncr
                End If

                ' A failed update is reported as the parameter warning instead of the runtime
                ' error, although M_f76SetContRFixa has already shown its own message.
                If Not M_f76SetContRFixa(iContDesc) Then
                    GoTo Erro_Param
                End If
            End If
        End With

        M_f76SetDescRFixa = True

L0:
        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, Err.Description, CRMSG_Erro, "Proces. Desc. Rub. Fixa")
        M_f76SetDescRFixa = False
        Resume L0

' Reached by GoTo and not from the error handler, so the function just reports warning 254 and
' returns False.
Erro_Param:
        M_fMsgErro(254, "", CRMSG_Aviso, "Processa Desconto Rub. Fixa")
        M_f76SetDescRFixa = False
    End Function

#End Region


    ''' <summary>
    ''' Walks the RBI chain that starts at RBI(BRB(pRubrica).Ender).ApBase and follows ApBase until
    ''' -1; the Ender node itself is never applied. Each node adds or subtracts an amount, scaled by
    ''' FDiv and FMult, into one Campo of the entry named in NroRub.
    ''' </summary>
    Public Function M_fAcumulaBase(ByVal pRubrica As Short _
                                       , ByVal pValor As Double _
                                       , ByVal pRef As Double _
                                       , ByVal pModo As Short _
                                       ) As Boolean
        Dim iCodBase, iNroRub, iCont, iFld As Short
        Dim fDiv, fMult As Single
        Dim dAcumV As Double
        Dim dValPar As Double

        On Error GoTo Trata_Erro

        M_fMsgErro()

        ' Stays True unless a runtime error occurs, including when the entry has no chain (Ender =
        ' -1).
        M_fAcumulaBase = True 'ASSUME QUE TUDO FICARÁ OK

        'PROC-STATUS => 0=NAO USADO
        '				1=USADO NO CALC E NO PROC (CARGA INICIAL)
        '				2=USADO NO PROC VALOR ALTERADO: OK
        '				3=USADO NO CALC		   	        SIMBOLO     SETAS
        '				4=NAO USADO					    ./	        AB/FE
        '				5=USADO POR EXTENSO

        With BRB(pRubrica)

            iCodBase = .Ender
            If iCodBase <> -1 Then  'SE TEM ACUMULACAO NESTA RUBRICA

                iCont = RBI(iCodBase).ApBase

                Do Until iCont = -1    'ACUMULARA EM TODAS OUTRAS RUBRICAS QUE TIVER ACUMULACAO

                    iNroRub = RBI(iCont).NroRub

                    ' Targets with Proc 2 keep their changed value and are left out of
                    ' accumulation.
                    If BRB(iNroRub).Proc <> 2 Then 'SO ACUMULA SE AINDA NAO TIVER SIDO ALTERADA A RUBRICA

                        iFld = RBI(iCont).Campo
                        fDiv = RBI(iCont).FDiv
                        fMult = RBI(iCont).FMult

                        Dim iOper As Short = RBI(iCont).Oper

                        dAcumV = BRB(iNroRub).Campo(iFld)

                        'OBS. NA GRAVACAO DA BASE DO IR ESTA SENDO USADAO O BRB(340),
                        ' DO JEITO ORIGINAL, ARMAZENA AS BASES NO CAMPOVALOR QUANDO POSTAR A RUBRICA
                        If pModo = 0 Then
                            ' pModo picks what feeds each target field. Mode 0 sends pValor to
                            ' Campo(0) only. Mode 1 sends pValor to Campo(1) only. Mode 2 sends
                            ' pRef to Campo(0) and pValor to any other field. Any other mode adds
                            ' 0.
                            If iFld = 0 Then
                                dValPar = pValor
                            Else
                                dValPar = 0
                            End If
                        ElseIf pModo = 1 Then
                            If iFld = 1 Then
                                dValPar = pValor
                            Else
                                dValPar = 0
                            End If
                        ElseIf pModo = 2 Then
                            If iFld = 0 Then
                                dValPar = pRef
                            Else
                                dValPar = pValor
                            End If
                        Else
                            dValPar = 0
                        End If

                        ' Oper 0 adds and any other value subtracts, with the result rounded
                        ' through Format6 to six decimals. For example, 100 + 50 / 2 * 1 gives
                        ' 125.000000.
                        If iOper = 0 Then
                            dAcumV = VB6.Format6((dAcumV + (dValPar / fDiv * fMult)), "#,##0.000000", 0, 0)
                        Else
                            dAcumV = VB6.Format6((dAcumV - (dValPar / fDiv * fMult)), "#,##0.000000", 0, 0)
                        End If

                        BRB(iNroRub).Campo(iFld) = dAcumV
                        ' Proc becomes 3 even when the amount added was 0.
                        BRB(iNroRub).Proc = 3
                    End If

                    ' Moves to the next link. The chain order fixes the order in which targets are
                    ' updated.
                    iCont = RBI(iCont).ApBase

                Loop

            End If
        End With

L0:
        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, Err.Description, CRMSG_Erro, "Acumulação de Bases")
        M_fAcumulaBase = False
        Resume L0
    End Function

#Region "Carga Horária / Gratificacoes"

    ''' <summary>
    ''' Loads the reference and value for each code listed for schedule pCodHor under the current
    ''' payroll type. It overwrites Campo(0) and Campo(1) and sets Proc to 1 without checking for
    ''' Proc 2, unlike M_fMontaRFixa.
    ''' </summary>
    Public Function M_f76CarregaDistrQH(ByVal pCodHor As String) As Boolean
        Dim sSql As StringBuilder
        Dim oRs As ADODB.Recordset

        On Error GoTo Trata_Erro

        M_fMsgErro()
        M_f76CarregaDistrQH = False

        sSql = New StringBuilder
        sSql.Append("SELECT CodRubrica, Referencia, Valor FROM RGL_HORARIO_RUBRICA")
        sSql.Append(" WHERE CodEmpresa='000'")
        sSql.Append(" AND CodFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
        sSql.Append(" AND CodHorario='" & Replace(pCodHor, "'", "''") & "'")
        sSql.Append(" ORDER BY CodHorario ASC, CodRubrica ASC")

        oRs = goCnxA.Execute(sSql.ToString, , 0)

        With oRs

            Dim iFCodigoRubrica As ADODB.Field '00 CHAR(4)
            Dim iFReferencia As ADODB.Field    '01 FLOAT
            Dim iFValor As ADODB.Field         '02 FLOAT

            iFCodigoRubrica = .Fields(0)
            iFReferencia = .Fields(1)
            iFValor = .Fields(2)

            Do Until .EOF

                ' The code column is used directly as the BRB index.
                BRB(iFCodigoRubrica.Value).Proc = 1

                BRB(iFCodigoRubrica.Value).Campo(0) = oDll.CR_fFormataValor(iFReferencia.Value)
                BRB(iFCodigoRubrica.Value).Campo(1) = oDll.CR_fFormataValor(iFValor.Value)

                .MoveNext()

                ' Lets the UI process pending messages between rows.
                System.Windows.Forms.Application.DoEvents()
            Loop

        End With

        M_f76CarregaDistrQH = True

L0:
        If Not oRs Is Nothing Then
            oRs.Close()
        End If
        oRs = Nothing
        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, Err.Description, CRMSG_Erro, "Distrib. da Carga Horária")
        ' The function stays False from its initialization, so errors return False.
        Resume L0

    End Function

    ''' <summary>
    ''' Adds the person's bonus values into Campo(1) for each code allowed for the current payroll
    ''' type. The company is matched through EMPRESA_DESCRITOR, whose dcrCodEmpCargo must equal
    ''' gvlCodEmpresa.
    ''' </summary>
    Public Function M_fCarregaGratif() As Boolean
        Dim sSql As StringBuilder
        Dim oRs As ADODB.Recordset
        Dim iFLRubrica As ADODB.Field   '00 DECIMAL(11)
        Dim iFLValor As ADODB.Field     '01 FLOAT(38)

        On Error GoTo Trata_Erro

        M_fMsgErro()
        M_fCarregaGratif = False

        sSql = New StringBuilder
        With sSql
            .Append("SELECT gpsCodRubrica,gvlValorGratificacao ")
            .Append(" FROM GRATIF_PESSOA,GRATIF_VALOR,EMPRESA_DESCRITOR,TIPOFOLHA_RUBRICA")
            .Append(" WHERE gvlCodEmpresa=dcrCodEmpCargo")
            .Append(" AND   gpsCodtabela=gvlCodTabela")
            .Append(" AND   gpsDataVigencia=gvlDataVigencia")
            .Append(" AND   gpsCodGratificacao=gvlCodGratificacao")
            .Append(" AND   gpsCodPessoa=" & PES.lCodPess)
            .Append(" AND   dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
            .Append(" AND   gpsCodRubrica=ttrCodigoRubrica")
            .Append(" AND   ttrTipoFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
        End With

        oRs = goCnxA.Execute(sSql.ToString, , 0)

        With oRs

            iFLRubrica = .Fields(0)
            iFLValor = .Fields(1)

            Do Until .EOF

                ' += adds onto whatever Campo(1) already holds. For example, 100 loaded earlier
                ' plus a 50 bonus gives 150, and two bonus rows for one code are summed. Campo(0)
                ' is not changed.
                BRB(iFLRubrica.Value).Campo(1) += oDll.CR_fFormataValor(iFLValor.Value)
                BRB(iFLRubrica.Value).Proc = 1
                .MoveNext()

            Loop

        End With

        M_fCarregaGratif = True

L0:
        If Not oRs Is Nothing Then
            Call oRs.Close()
        End If
        oRs = Nothing
        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, Err.Description, CRMSG_Erro, "Carga de Gratificações")
        Resume L0

    End Function

#End Region

End Module
