' Returns pAvosOriginal reduced according to the absence hours found in a period, and loads the
' text of a stored rule into the monitor form's list. The absence routine reads all its settings
' through one oParamFerias object. It changes NroParametro before each MontaSet and walks
' multi-row tables with LeProximo. It takes absence hours from accumulated rubric values returned
' by BuscaAcm, oFAD.CR_fBuscaRubAcum or M_fBuscaRubAcumMov, reads the shared PES and FPG
' structures, and leaves the absence count in FER.Faltas. The rule routine joins the
' REM_REGRA_FONTE segments in segment order, drops the text up to the first closing brace, and
' splits the rest at carriage returns into List2.
Option Strict Off
Option Explicit On

Imports ADODB
Imports CRLib80
Imports CRLibFAD80
Imports System.Text
Imports VBLibrary
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib


	'Verifica se no período considerado, houve alterações nas faltas do servidor
    Public Function M_f77VerifFaltas(ByVal pAvosOriginal As Short, ByVal pDtFinPer As String, ByVal pDtIniPer As String) As Double

        ' Any runtime error jumps to L_EWS, which reports it and leaves through crit535. The
        ' function then returns 0, since its result is only assigned at the very end.
        On Error GoTo L_EWS

        Dim wsSql As New System.Text.StringBuilder
        Dim wReturn As Short

        Dim wDescontoFaltas As Double

        Dim wP765vlr As Double

        Dim wQHMes As Double
        Dim wPercentual As Double

        Dim wQHSem As Double

        Dim wRub530 As Short
        Dim wRub531 As Short
        Dim wMovimentaRubrica As Short

        Dim wParamJornadaFixo As Short
        Dim wDtFinalZero As String

        Dim wCompet141 As Integer

        Dim wDPerdidos As Double
        Dim oParamFerias As oParamFerias

        Dim wVLR530 As Double
        Dim wVLR531 As Double
        Dim wVLR530Mov As Double
        Dim wSuspensao As Short
        Dim wParamSuspensao As Short
        Dim wOcorRescisao As Boolean

        wReturn = M_fMsgErro(0, "", crEnumTipoErro.crCritico, "")
        wDescontoFaltas = 0

        'Inicia variáveis
        oParamFerias = New oParamFerias
        oParamFerias.Cnx = CType(goCnxA, Connection)
        M_f77VerifFaltas = 0

        ' wDtFinalZero is one calendar month before pDtFinPer. The no-movement lookups and the
        ' competence check use it instead of the period end.
        wDtFinalZero = VB6VariantMethods.DateAdd6("m", -1, pDtFinPer)

        ' When this is 1, the accumulator lookups below pass "@" plus the period start as their
        ' text argument, and the current-payroll lookup in the ElseIf branch is not made.
        wSuspensao = M_f77VerifSuspContr(PES.lCodPess, pDtIniPer, pDtFinPer)

        ' Parameter 18 selects between the proportional table (parameter 1) and the fixed-schedule
        ' rule at the end; a missing row counts as 0.
        oParamFerias.NroParametro = 18
        oParamFerias.NroOcorPar = 1
        oParamFerias.TotalSet = False
        oParamFerias.MontaSet()
        If oParamFerias.Retorno <> 0 Then
            wParamSuspensao = 0
        Else
            wParamSuspensao = CType(oParamFerias.Valor, Short)
        End If

        ' Only fixed schedules without the suspension flag load the threshold (parameter 11,
        ' default 7) and the percentage (parameter 12, default one half) used by the fixed rule.
        If (PES.Horario.TpJornada = 1) And (wParamSuspensao = 0) Then
            oParamFerias.NroParametro = 11
            oParamFerias.NroOcorPar = 1
            oParamFerias.TotalSet = False
            oParamFerias.MontaSet()
            If oParamFerias.Retorno <> 0 Then
                wParamJornadaFixo = 7
            Else
                wParamJornadaFixo = CType(oParamFerias.Valor, Short)
            End If
            'quantidade de faltas minina para haver reducao de avos - fixo
            oParamFerias.NroParametro = 12
            oParamFerias.NroOcorPar = 1
            oParamFerias.TotalSet = False
            oParamFerias.MontaSet()
            If oParamFerias.Retorno <> 0 Then
                wPercentual = 1 / 2
            Else
                wPercentual = CDbl(oParamFerias.Valor)
                ' Values above 1 are read as percentages, so 30 becomes 0.30; zero becomes 1.
                If wPercentual > 1 Then
                    wPercentual = wPercentual / 100
                End If
                If wPercentual = 0 Then
                    wPercentual = 1
                End If
            End If
            oParamFerias.NroParametro = 10
            oParamFerias.NroOcorPar = 0
            oParamFerias.TotalSet = False
            oParamFerias.MontaSet()
            ' Walks the parameter 10 rows in order and keeps the Limite of the first row whose
            ' Valor is at least the weekly hours, defaulting to 18. The loop also stops when
            ' LeProximo fails or moves past parameter 10.
            wQHSem = 18
            Do While (oParamFerias.Retorno = 0) And (oParamFerias.NroParametro = 10)
                If PES.Horario.QHSem <= CDbl(oParamFerias.Valor) Then
                    wQHSem = oParamFerias.Limite
                    Exit Do
                End If
                oParamFerias.LeProximo()
            Loop
        Else
            oParamFerias.NroParametro = 3
            oParamFerias.NroOcorPar = 1
            oParamFerias.TotalSet = False
            oParamFerias.MontaSet()
            ' Without parameter 3 the routine shows warning 154 and returns 0.
            If oParamFerias.Retorno <> 0 Then
                wReturn = M_fMsgErro(154, "", crEnumTipoErro.crAviso, "Crítica")
                Exit Function
            End If

            wQHSem = oParamFerias.Valor
        End If

        ' From here wQHSem holds pAvosOriginal, so FER.DPerdidos and wDPerdidos both carry the
        ' incoming avos count.
        wQHSem = pAvosOriginal

        FER.DPerdidos = CType(wQHSem, Short)
        wDPerdidos = CType(pAvosOriginal, Double)
        oParamFerias.NroParametro = 5
        oParamFerias.NroOcorPar = 1
        oParamFerias.TotalSet = False
        oParamFerias.MontaSet()
        ' Parameter 5 switches absence handling on; when it is missing or zero, FER.Faltas is
        ' cleared and the result stays 0.
        If oParamFerias.Retorno <> 0 Then
            FER.Faltas = 0
        Else
            If oParamFerias.Valor = 0 Then
                FER.Faltas = 0
            Else
                oParamFerias.NroParametro = 4
                oParamFerias.NroOcorPar = 1
                oParamFerias.MontaSet()
                ' Parameter 4 supplies the main absence rubric, and without it the function exits
                ' returning 0. A missing parameter 13 leaves wRub531 at 0, and a missing parameter
                ' 8 selects the no-movement branch.
                If oParamFerias.Retorno <> 0 Then
                    wRub530 = 0
                    Exit Function
                Else
                    wRub530 = CType(oParamFerias.Valor, Short)
                End If
                oParamFerias.NroParametro = 13
                oParamFerias.NroOcorPar = 1
                oParamFerias.MontaSet()
                If oParamFerias.Retorno <> 0 Then
                    wRub531 = 0
                Else
                    wRub531 = CType(oParamFerias.Valor, Short)
                End If
                oParamFerias.NroParametro = 8
                oParamFerias.NroOcorPar = 1
                oParamFerias.MontaSet()
                If oParamFerias.Retorno <> 0 Then
                    wMovimentaRubrica = 0
                Else
                    wMovimentaRubrica = CType(oParamFerias.Valor, Short)
                End If
                'Verifica se foi desconto de faltas pode ter sido na competencia menos um...
                'deve ser verificado no financeiro tambem (quando movimentado mais de um mes)
                If wRub530 <> 0 Then
                    If wMovimentaRubrica = 0 Then ' Nao houve movimentacao
                        ' The type code given to M_s76Push follows the M_SArg field just filled: 0
                        ' for Data, 2 for Str and 1 for Num.
                        M_SArg.Data = wDtFinalZero
                        ' Six values are pushed in this order immediately before
                        ' BuscaAcm (BUSCAACM) is called: the date, the suspension marker, an
                        ' empty string, the rubric, zero and the lost days.
                        Call M_s76Push(CShort(0))
                        If wSuspensao = 1 Then
                            M_SArg.Str = "@" & pDtIniPer
                            Call M_s76Push(2)
                        Else
                            M_SArg.Str = ""
                            Call M_s76Push(2)
                        End If
                        M_SArg.Str = ""
                        Call M_s76Push(2)
                        M_SArg.Num = wRub530
                        Call M_s76Push(1)
                        M_SArg.Num = 0
                        Call M_s76Push(1)
                        M_SArg.Num = wDPerdidos
                        Call M_s76Push(1)
                        wVLR530 = BuscaAcm()

                        ' The same push sequence is repeated for rubric wRub531, whose amount is
                        ' netted off the wRub530 amount.
                        M_SArg.Data = wDtFinalZero
                        Call M_s76Push(CShort(0))
                        If wSuspensao = 1 Then
                            M_SArg.Str = "@" & pDtIniPer
                            Call M_s76Push(2)
                        Else
                            M_SArg.Str = ""
                            Call M_s76Push(2)
                        End If
                        M_SArg.Str = ""
                        Call M_s76Push(2)
                        M_SArg.Num = wRub531
                        Call M_s76Push(1)
                        M_SArg.Num = 0
                        Call M_s76Push(1)
                        M_SArg.Num = wDPerdidos
                        Call M_s76Push(1)
                        wVLR531 = BuscaAcm()

                        ' Net hours are clamped at zero, so a larger offset rubric cannot produce
                        ' negative absences.
                        wVLR530 = wVLR530 - wVLR531
                        If wVLR530 < 0 Then
                            wVLR530 = 0
                        End If
                        'Caso rescisao, tentar pegar faltas por trás do mês de rescisao
                        If FPG.FolhaComplem = 0 Then
                            ' Builds the prior month as a YYYYMM integer. When the original
                            ' competence is that month, the current Campo(0) value of BRB for
                            ' wRub530 is added.
                            wCompet141 = CType(Year(CType(wDtFinalZero, Date)) & Format6(Month(CType(wDtFinalZero, Date)), "0#"), Integer)
                            If CType(FPG.CompetOriginal, Integer) = wCompet141 Then
                                wVLR530 = wVLR530 + BRB(Val(wRub530)).Campo(Val(0))
                            End If
                        End If
                        '---------------------------------------------------------
                        If wVLR530 > 0 Then
                            ' Converts hours to days on a 30-day month: 16 hours with QHMes 240
                            ' gives 16 / 8 = 2.0000. Under CST0016 a 220-hour month counts as 240,
                            ' so the same 16 hours give 2.0000 instead of 2.1818. A non-positive
                            ' QHMes leaves the value in hours.
                            wQHMes = PES.Horario.QHMes
                            If wQHMes > 0 Then
                                If M_CSTGLB = "CST0016" Then
                                    If wQHMes = 220 Then
                                        wQHMes = 240
                                    End If
                                End If

                                wVLR530 = CType(Format6((wVLR530 / (wQHMes / 30)), "##0.0000"), Double)
                            End If
                        End If

                    ElseIf wOcorRescisao Then 'Rescisao movimenta direto no mes em cálculo
                        If wSuspensao = 0 Then
                            ' Both rubrics are fetched through oFAD.CR_fBuscaRubAcum up to
                            ' wDtFinalZero. When suspended, the call instead gets the "@" period
                            ' start and uses pDtFinPer as the date.
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub530, 1, "", wDtFinalZero, wVLR530), Short)
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub531, 1, "", wDtFinalZero, wVLR531), Short)
                        Else
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub530, 1, "@" & pDtIniPer, pDtFinPer, wVLR530), Short)
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub531, 1, "@" & pDtIniPer, pDtFinPer, wVLR531), Short)
                        End If

                        wVLR530 = wVLR530 - wVLR531
                        If wVLR530 < 0 Then
                            wVLR530 = 0
                        End If
                        'Caso rescisao, tentar pegar faltas por trás do mês de rescisao
                        If FPG.FolhaComplem = 0 Then
                            If wSuspensao = 0 Then
                                ' Amounts moved in the current payroll (FPG competence, start date
                                ' and folha code) are netted the same way, converted with the
                                ' 30-day rule and then added.
                                wVLR530Mov = M_fBuscaRubAcumMov(PES.lCodPess, 0, wRub530, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, pDtIniPer, pDtFinPer) 'usar 2 datas zero
                                wVLR531 = M_fBuscaRubAcumMov(PES.lCodPess, 0, wRub531, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, pDtIniPer, pDtFinPer)
                            End If


                            wVLR530Mov = wVLR530Mov - wVLR531
                            If wVLR530Mov < 0 Then
                                wVLR530Mov = 0
                            End If

                            If wVLR530Mov > 0 Then
                                wQHMes = PES.Horario.QHMes
                                If wQHMes > 0 Then
                                    wVLR530Mov = CType(Format6((wVLR530Mov / (wQHMes / 30)), "##0.0000"), Double)
                                End If
                                wVLR530 = wVLR530 + wVLR530Mov
                            End If
                        End If

                    Else  ' Movimentação mês ATUAL para registro em REM_MOVIMENTA_FINANC para pagamento posterior
                        If wSuspensao = 0 Then
                            ' Each output value is seeded with PES.Horario.QHMes before
                            ' CR_fBuscaRubAcum is called with pDtFinPer as the date. The two
                            ' values are then netted as above.
                            wVLR530 = PES.Horario.QHMes
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub530, 1, "", pDtFinPer, wVLR530), Short)
                            wVLR531 = PES.Horario.QHMes
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub531, 1, "", pDtFinPer, wVLR531), Short)
                        Else
                            wVLR530 = PES.Horario.QHMes
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub530, 1, "@" & pDtIniPer, pDtFinPer, wVLR530), Short)
                            wVLR531 = PES.Horario.QHMes
                            wReturn = CType(oFAD.CR_fBuscaRubAcum(PES.lCodPess, wDPerdidos, 0, wRub531, 1, "@" & pDtIniPer, pDtFinPer, wVLR531), Short)
                        End If

                        wVLR530 = wVLR530 - wVLR531
                        If wVLR530 < 0 Then
                            wVLR530 = 0
                        End If
                        'Caso rescisao, tentar pegar faltas por trás do mês de rescisao
                        If FPG.FolhaComplem = 0 Then
                            ' In this branch the current-payroll amounts are fetched whether or
                            ' not there is a suspension, then converted from hours to days and
                            ' added.
                            wVLR530Mov = M_fBuscaRubAcumMov(PES.lCodPess, 0, wRub530, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, pDtIniPer, pDtFinPer)
                            wVLR531 = M_fBuscaRubAcumMov(PES.lCodPess, 0, wRub531, 0, FPG.Competencia, FPG.DtIniVig, FPG.CodFolha, pDtIniPer, pDtFinPer)

                            wVLR530Mov = wVLR530Mov - wVLR531
                            If wVLR530Mov < 0 Then
                                wVLR530Mov = 0
                            End If

                            If wVLR530Mov > 0 Then
                                wQHMes = PES.Horario.QHMes
                                If wQHMes > 0 Then
                                    wVLR530Mov = CType(Format6((wVLR530Mov / (wQHMes / 30)), "##0.0000"), Double)
                                End If
                                wVLR530 = wVLR530 + wVLR530Mov
                            End If
                        End If
                    End If
                    '-------------------------
                    wVLR530 = oDll.CR_fTrunca(wVLR530, 2)
                    FER.Faltas = CType(wVLR530, Short)

                    ' Proportional rule: the parameter 1 table is scanned for the first row whose
                    ' Limite is at or above the absence count, and its Valor is taken. No match,
                    ' or no absences, leaves 0.
                    If PES.Horario.TpJornada = 0 Or wParamSuspensao = 1 Then
                        oParamFerias.NroParametro = 1
                        oParamFerias.NroOcorPar = 0
                        oParamFerias.MontaSet()
                        wP765vlr = 0
                        If wVLR530 > 0 Then
                            Do While (oParamFerias.Retorno = 0) And (oParamFerias.NroParametro = 1)
                                If wVLR530 <= oParamFerias.Limite Then
                                    wP765vlr = CType(oParamFerias.Valor, Double)
                                    Exit Do
                                End If
                                oParamFerias.LeProximo()
                            Loop
                        End If
                        ' The table value is prorated in twelfths by wDPerdidos: Valor 24 with 6
                        ' avos gives 12.00. With 12 or more avos the value is used whole.
                        If wDPerdidos >= 12 Then
                            wP765vlr = CType(Format6((wP765vlr), "##0.00"), Double)
                        Else
                            wP765vlr = CType(Format6((wP765vlr / 12 * wDPerdidos), "##0.00"), Double)
                        End If
                        'paragrafo 765 com letra a
                        wDescontoFaltas = CType(Format6((pAvosOriginal) - CType(Format6((wP765vlr / 2.5), "#,##0.00"), Double), "#,##0.00"), Double)
                    Else
                        ' Fixed rule: only absences above the threshold yield a result, namely
                        ' pAvosOriginal minus its percentage share, so 12 avos at 0.5 gives 6.00.
                        ' At or below the threshold the result stays 0.
                        If wVLR530 > wParamJornadaFixo Then
                            wDescontoFaltas = CType(Format6(((pAvosOriginal) - CType(Format6(pAvosOriginal * wPercentual, "#,##0.00"), Double)), "#,##0.00"), Double)
                        End If
                    End If

                    ' Negative results are floored at zero before being returned.
                    If wDescontoFaltas < 0 Then
                        wDescontoFaltas = 0
                    End If
                End If
            End If
        End If
        M_f77VerifFaltas = wDescontoFaltas
crit535:
        Exit Function

L_EWS:
        ' Reports the error under the VerificaçãoFaltas context and resumes at crit535, so the
        ' function exits normally.
        wReturn = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crCritico, "VerificaçãoFaltas")
        Resume crit535
    End Function

	'===============================================================================
	' Descrição..: Carrega a imagem da regra
	'
	' Parâmetros.: pCodRegra Código da Regra
	'
	' Obs........:
	'===============================================================================
    Public Function M_fCarregaImagemRegra(ByVal pCodRegra As String) As Boolean

        ' Errors go to L_EWS, which reports them, forces False and still runs the recordset
        ' cleanup at L999.
        On Error GoTo L_EWS

        Dim wsSql As System.Text.StringBuilder
        Dim wCmdRegra As ADODB.Command
        Dim wrsRegra As Recordset
        Dim wFldSegmento As VB6FixedString
        Dim wsSegmentoCompleto As String
        Dim wsSegmento As String
        Dim wiPosicao As Integer
        Dim wiTamSegm As Integer
        Dim wsLetraAux As String
        Dim wsLetra As String

        Dim wReturn As Short


        ' Junta todos os trechos de cada segmento da regra em uma única string

        wReturn = M_fMsgErro(0, "", crEnumTipoErro.crCritico, "")

        ' Each segment's text passes through this buffer, created with length 250, before it is
        ' appended.
        wFldSegmento = New VB6FixedString(250)

        wsSegmentoCompleto = ""
        M_fCarregaImagemRegra = False

        ' The list is cleared first, so it shows only the rule now being loaded.
        My.Forms.fMonitor.List2.Clear()

        wsSql = New System.Text.StringBuilder()
        wsSql.Append("SELECT regNroSegmento, regTextoSegmento ")
        wsSql.Append(" FROM REM_REGRA_FONTE")
        wsSql.Append(" WHERE regCodRegra=?")
        wsSql.Append(" ORDER BY regNroSegmento")

        wCmdRegra = New ADODB.Command
        wCmdRegra.ActiveConnection = goCnxA
        wCmdRegra.CommandText = wsSql.ToString
        ' The parameter size is at least 1, so an empty code still builds a varchar parameter.
        ' Concatenating with "" turns Nothing into an empty string.
        wCmdRegra.Parameters.Append(wCmdRegra.CreateParameter("regCodRegra", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pCodRegra)), "" & pCodRegra))
        wrsRegra = wCmdRegra.Execute()

        ' The field references are taken once and reread after each MoveNext, which joins the
        ' segments in regNroSegmento order.
        Dim wiNumSegmento As Field = wrsRegra.Fields(0)
        Dim wsSegmentoBuff As Field = wrsRegra.Fields(1)

        wFldSegmento.Value = ""
        Do While Not wrsRegra.EOF
            wFldSegmento.Value = "" & wsSegmentoBuff.Value
            wsSegmentoCompleto = wsSegmentoCompleto & wFldSegmento.Value
            wrsRegra.MoveNext()
        Loop

        wiTamSegm = Len6(wsSegmentoCompleto)
        wiPosicao = 1
        wsLetra = ""
        wsLetraAux = ""

        ' Scans up to and including the first "}", and the next two characters are then skipped as
        ' well. For example, "{X}" followed by CR LF and "A" starts the body at "A". Without any
        ' "}", the start lands past the end and the body is empty.
        Do While wsLetra <> "}" And wiPosicao <= wiTamSegm
            wsLetra = UCase(Mid(wsSegmentoCompleto, wiPosicao, 1))
            wsLetraAux = wsLetraAux & wsLetra
            wiPosicao = wiPosicao + 1
        Loop

        ' wsLetraAux is empty only when the joined text is empty, and the start then stays at 1.
        If wsLetraAux = "" Then
            wiPosicao = 1
        Else
            wiPosicao = wiPosicao + 2
        End If

        wsSegmento = Mid(wsSegmentoCompleto, wiPosicao, wiTamSegm)

        wiTamSegm = Len6(wsSegmento)
        wiPosicao = 0
        wsLetraAux = ""
        wsLetra = ""

        ' Splits at each carriage return, adding the line built so far to List2 and skipping one
        ' more character, the line feed of a CR LF pair. The last pass reads past the end and
        ' appends nothing.
        Do While wiPosicao <= wiTamSegm
            wiPosicao = wiPosicao + 1
            wsLetra = Mid(wsSegmento, wiPosicao, 1)
            If wsLetra = Chr(13) Then
                My.Forms.fMonitor.List2.AddItem(wsLetraAux)
                wiPosicao = wiPosicao + 1
                wsLetraAux = ""
            Else
                wsLetraAux = wsLetraAux & wsLetra
            End If
        Loop

        ' The final partial line and an empty line close the listing.
        My.Forms.fMonitor.List2.AddItem(wsLetraAux)
        My.Forms.fMonitor.List2.AddItem("")

        ' True is returned only when the whole listing was built without an error.
        M_fCarregaImagemRegra = True

L999:
        ' Reached both on success and after an error; the Nothing check covers failures that
        ' happen before the query returns.
        If (wrsRegra IsNot Nothing) Then
            wrsRegra.Close()
        End If
        wrsRegra = Nothing
        Exit Function

L_EWS:
        wReturn = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crCritico, "Carga da Imagem da Regra")
        M_fCarregaImagemRegra = False
        Resume L999

    End Function

End Module
