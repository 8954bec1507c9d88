' Payroll lookup routines read the current person's gratified-function, incorporation,
' holiday-advance and licence data through the ADO connection goCnxA and write numeric results
' into BVR slots. Each routine first takes its slot indices with M_s76Pop(1) and M_SArg.Num,
' zeroes those slots, and then queries using PES.lCodPess and the company or competence held in
' FPG. Callers must supply those indices before the call, because they are consumed before any
' query runs. Every routine shares one error path: it sets M_fMaqRTErro, reports through
' M_fMsgErro with its own name, and resumes at a label that closes the recordset.
Imports System.Text

Imports ADODB
Imports CRLib80
Imports CRLibFAD80

Partial Module M_PdrLib

    '=========================================================================
    '==== Verifica se o empregado usufrui função de confiança na competência
    '=========================================================================
    Sub BuscaFuncaoConfianca()
        On Error GoTo TratarErro
        Dim Rst As Recordset, Sql As StringBuilder
        Dim iDiasSalario As Short
        Dim dDataIniVigencia As Date, dDataFimVigencia As Date
        Dim vInicFerias As Object, vFimFerias As Object
        Dim oInicioIncorp As Field
        Dim oTitular As Field, oDataDesig As Field, oDataDispens As Field, oValor As Field
        Dim oInicFerias As Field, oFimFerias As Field
        Dim iElem As Double, iElemIncorp As Double, iElemFunc As Double
        Dim fPesAtivaConfianca As Boolean

        ' M_fMsgErro is called with code 0 at the start of every routine in this module, before
        ' any slot or query work.
        M_fMsgErro(0, "")

        ' The three pops yield, in this order, the slot for incorporated value, the slot for
        ' substitute pay and the slot for active gratification.
        M_s76Pop(1)
        iElemIncorp = M_SArg.Num
        M_s76Pop(1)
        iElemFunc = M_SArg.Num
        M_s76Pop(1)
        iElem = M_SArg.Num

        ' All three slots are zeroed first, so a caller sees 0 in any slot that no query row adds
        ' to.
        BVR(iElem).Num = 0
        BVR(iElemFunc).Num = 0
        BVR(iElemIncorp).Num = 0
        '-----------------------------------------------------------------------------------------
        '---- Dadas da competência
        '-----------------------------------------------------------------------------------------
        dDataIniVigencia = FPG.DtIniVigOrig
        dDataFimVigencia = FPG.DtFimVigOrig
        '-----------------------------------------------------------------------------------------
        '---- Pesquisa
        '-----------------------------------------------------------------------------------------
        Sql = New StringBuilder
        Sql.Append("SELECT gvlValorGratificacao FROM GRATIF_PESSOA, GRATIF_VALOR, GRATIFICACAO, EMPRESA_DESCRITOR")
        Sql.Append(" WHERE gpsCodPessoa=" & PES.lCodPess)
        ' Doubling single quotes keeps the company code a single SQL literal even if it contains
        ' an apostrophe.
        Sql.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        Sql.Append(" AND gvlCodEmpresa=dcrCodEmpHorar")
        Sql.Append(" AND gpsCodTabela=gvlCodTabela")
        Sql.Append(" AND gpsDataVigencia=gvlDataVigencia")
        Sql.Append(" AND gvlCodEmpresa=gtfCodEmpresa")
        Sql.Append(" AND gpsCodTabela=gtfCodTabela")
        Sql.Append(" AND gpsDataVigencia=gtfDataVigencia")
        Sql.Append(" AND gpsCodGratificacao=gvlCodGratificacao")
        Sql.Append(" AND gpsIncorporaFuncao = 0") '---- Busca apenas função gratificada
        ' These two appends form an overlap test: the function starts on or before the period end,
        ' and either has no end or ends on or after the period start.
        Sql.Append(" AND (" & "gpsDataIniFuncConf <= " & oDll.CR_FormatData(dDataFimVigencia, M_iClasseBD))
        Sql.Append(" AND (" & "gpsDataFimFuncConf is null OR " & "gpsDataFimFuncConf >= " & oDll.CR_FormatData(dDataIniVigencia, M_iClasseBD) & "))")
        Rst = goCnxA.Execute(Sql.ToString)
        oValor = Rst.Fields(0)

        ' Every matching row is summed into the gratification slot, and the flag is set as soon as
        ' at least one row exists, even if the values sum to zero.
        If Not Rst.EOF Then
            While Not Rst.EOF
                ' VALOR
                BVR(iElem).Num += oValor.Value
                Rst.MoveNext()

            End While
            fPesAtivaConfianca = True

        End If

        '-----------------------------------------------------------------------------------------------------------
        '   Pesquisa incorporação da função de confiança
        '-----------------------------------------------------------------------------------------------------------
        Sql.Clear()
        Sql.Append("SELECT gpsValorIncorporacao FROM GRATIF_PESSOA")
        Sql.Append(" WHERE gpsCodPessoa=" & PES.lCodPess)
        Sql.Append(" AND gpsIncorporaFuncao = 1") '---- Função incorporada
        ' Only incorporations dated on or before the period end are read. Null values are
        ' skipped.
        Sql.Append(" AND gpsDataIncorporacao <= " & oDll.CR_FormatData(dDataFimVigencia, M_iClasseBD))
        ' The previous recordset is closed before Rst is reassigned, so no cursor is left open.
        Rst.Close()
        Rst = goCnxA.Execute(Sql.ToString)
        oInicioIncorp = Rst.Fields(0)

        '------------------------------------------------------------------------------
        '---- Pesquisa o valor da incorporação
        '------------------------------------------------------------------------------
        If Not Rst.EOF Then
            While Not Rst.EOF
                If Not IsDBNull(oInicioIncorp.Value) Then BVR(iElemIncorp).Num += oInicioIncorp.Value
                Rst.MoveNext()

            End While

        End If

        ' Substitute pay is looked up only when the first query found no active gratification. A
        ' person holding a gratified function therefore gets nothing added to the substitute slot.
        If fPesAtivaConfianca = False Then '---- Só busca histórico se não estiver na função
            '=========================================================================
            '==== Pesquisa no histórico
            '=========================================================================
            Sql.Clear()
            ' Rows are matched on CodPessoaSubstituto, and their overlap with the period is tested
            ' the same way as in the gratification query.
            Sql.Append("SELECT CodPessoaTitular, DataDesignacao, DataDispensa, Valor FROM HIST_FUNCAO_CONFIANCA")
            Sql.Append(" WHERE CodPessoaSubstituto=" & PES.lCodPess)
            Sql.Append(" AND (" & "DataDesignacao <= " & oDll.CR_FormatData(dDataFimVigencia, M_iClasseBD))
            Sql.Append(" AND (" & "DataDispensa is null OR " & "DataDispensa >= " & oDll.CR_FormatData(dDataIniVigencia, M_iClasseBD) & "))")

            Rst.Close()
            Rst = goCnxA.Execute(Sql.ToString)
            oTitular = Rst.Fields(0)
            oDataDesig = Rst.Fields(1)
            oDataDispens = Rst.Fields(2)
            oValor = Rst.Fields(3)

            If Not Rst.EOF Then
                While Not Rst.EOF
                    '--------------------------------------------------------------------------
                    '   Calcula a quantidade de dias que o empregado cumpriu a função
                    '--------------------------------------------------------------------------
                    iDiasSalario = 0

                    ' A row with no designation date keeps 0 days and falls straight into the
                    ' holiday check.
                    If Not IsDBNull(oDataDesig.Value) Then
                        '--------------------------------------------------------------------------
                        '   Início da função
                        '--------------------------------------------------------------------------
                        If Not IsDBNull(oDataDispens.Value) Then
                            ' M_f760047 receives the holder's code and the designation interval,
                            ' and its result is taken as the day count. An open-ended designation
                            ' uses the period end in its place.
                            iDiasSalario = M_f760047(oTitular.Value, oDataDesig.Value, oDataDispens.Value, 0)
                        Else
                            iDiasSalario = M_f760047(oTitular.Value, oDataDesig.Value, dDataFimVigencia, 0)
                        End If
                    End If

                    ' Days are capped at 30, which is the full-month basis used in the proration
                    ' below.
                    iDiasSalario = If(iDiasSalario <= 30, iDiasSalario, 30)

                    '--------------------------------------------------------------------------
                    '   Verifica se há férias na competência
                    '--------------------------------------------------------------------------
                    If iDiasSalario < 30 Then
                        Sql.Clear()
                        Sql.Append("SELECT prfInicUsofruicao, prfFimUsofruicao FROM PROGRAMACAO_FERIAS WHERE ")
                        ' The vacation query is filtered on the holder's code (oTitular), not on
                        ' the substitute.
                        Sql.Append(" prfCodPessoa=" & oTitular.Value)

                        Sql.Append(" AND prfInicUsofruicao <=" & oDll.CR_FormatData(dDataFimVigencia, M_iClasseBD))
                        Sql.Append(" AND prfFimUsofruicao >=" & oDll.CR_FormatData(dDataIniVigencia, M_iClasseBD))
                        Dim oRstF As Recordset = goCnxA.Execute(Sql.ToString)
                        oInicFerias = oRstF.Fields(0)
                        oFimFerias = oRstF.Fields(1)

                        ' Only the first vacation row returned is used, and it is read without a
                        ' loop.
                        If Not oRstF.EOF Then
                            If Not IsDBNull(oInicFerias.Value) Then
                                '---- Início das férias pode ser a data inicial da competência
                                If DateDiff("d", dDataIniVigencia, oInicFerias.Value) < 0 Then
                                    vInicFerias = dDataIniVigencia
                                Else
                                    vInicFerias = oInicFerias.Value
                                End If
                            End If

                            If Not IsDBNull(oFimFerias.Value) Then
                                '---- Fim das férias pode ser a data final da competência
                                If DateDiff("d", oFimFerias.Value, dDataFimVigencia) < 0 Then
                                    vFimFerias = dDataFimVigencia
                                Else
                                    vFimFerias = oFimFerias.Value
                                End If
                            End If

                            ' The count is inclusive of both ends: a vacation from day 10 to day
                            ' 19 gives DateDiff 9 plus 1, so 10 days. The total is then capped at
                            ' 30 again.
                            iDiasSalario = iDiasSalario + (DateDiff("d", vInicFerias, vFimFerias) + 1)
                            iDiasSalario = If(iDiasSalario <= 30, iDiasSalario, 30)

                        End If
                        ' The inner recordset is closed for each history row, so one is not left
                        ' open per iteration.
                        oRstF.Close()

                    End If

                    If Not IsDBNull(oValor.Value) Then
                        ' A full month pays the whole value. Otherwise the value is prorated per
                        ' day, for example 900 with 10 days gives 900 / 30 * 10 = 300.
                        If iDiasSalario >= 30 Then
                            BVR(iElemFunc).Num += (oValor.Value)
                        Else
                            BVR(iElemFunc).Num += (oValor.Value / 30 * iDiasSalario)
                        End If

                    End If

                    Rst.MoveNext()

                End While
            End If
        End If

EndRtn:
        ' The recordset is closed only when it exists and is open, because an error can jump here
        ' before Execute assigned it or after it was closed.
        If Not Rst Is Nothing AndAlso Rst.State = ADODB.ObjectStateEnum.adStateOpen Then Rst.Close()
        Rst = Nothing
        Exit Sub

TratarErro:
        ' The error flag is set and the error is reported under this routine's name. Resume EndRtn
        ' then routes the error through the same cleanup as a normal exit.
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, , "BuscaFuncaoConfianca")
        Resume EndRtn
    End Sub
    '=========================================================================
    '==== Verifica se o empregado tem parcela quitada de adiantamento na comp
    '=========================================================================
    Sub BuscaDescontoAdtoFerias()
        On Error GoTo TratarErro
        Dim Rst As Recordset
        Dim iCompetBasePesq As Integer
        Dim oInicioPA As Field, oInicioUso As Field, oCompetIni As Field, oNroParc As Field
        Dim iElem As Double
        Dim Sql As StringBuilder

        M_fMsgErro(0, "")

        M_s76Pop(1)
        iElem = M_SArg.Num

        BVR(iElem).Num = 0

        ' The search competence is FPG.CompetOriginal, compared below as a year-month integer.
        iCompetBasePesq = FPG.CompetOriginal

        '******************************************************************
        '**** Verifica se a competência quita o adiantamento
        '******************************************************************
        '---- Busca a competência de inicio do adiantamento da parcela do período aquisitivo
        Sql = New StringBuilder
        Sql.Append("SELECT prfInicPerAquisitivo, prfInicUsofruicao, prfAdtoCompetIniDesc, prfAdtoNroParcelasDesc ")
        Sql.Append(" FROM PROGRAMACAO_FERIAS")
        Sql.Append(" WHERE prfCodPessoa = " & PES.lCodPess)
        Sql.Append(" AND prfAdtoSalario = 1") '---- Com adiantamento
        ' Rows come newest acquisition period first, and the loop stops at the first match, so the
        ' most recent advance in range wins.
        Sql.Append(" ORDER BY prfInicPerAquisitivo DESC")  '--- Busca o período aquisitivo mais recente

        Rst = goCnxA.Execute(Sql.ToString)
        oInicioPA = Rst.Fields(0)
        oInicioUso = Rst.Fields(1)
        oCompetIni = Rst.Fields(2)
        oNroParc = Rst.Fields(3)

        Dim iCompetIni As Integer

        While Not Rst.EOF
            iCompetIni = 0
            '---- Determina a primeira parcela do adiantamento
            If Not IsDBNull(oCompetIni.Value) Then
                ' Prefixing "0" before CInt turns a stored value such as 202403 into "0202403",
                ' which converts to the same integer 202403.
                iCompetIni = CInt(0 & oCompetIni.Value)
            End If

            ' With no first-installment competence stored, the month of the vacation start is used
            ' instead. A start in month 3 of year Y gives Y followed by "03", that is Y*100+3.
            If iCompetIni = 0 Then
                iCompetIni = CInt(0 & CStr(Year(CDate(oInicioUso.Value))) & Right("0" & CStr(Month(CDate(oInicioUso.Value))), 2))
            End If

            Dim dDataIniPer As Date

            ' The YYYYMM text is turned into a date by CR_fExtendCompetencia, so DateAdd can step
            ' across year boundaries.
            dDataIniPer = oDll.CR_fExtendCompetencia(CStr(iCompetIni))
            ' The end is the first installment's date moved forward by the installment count, so
            ' 6 installments from month 01 gives month 07.
            dDataIniPer = DateAdd("M", CDbl(oNroParc.Value), dDataIniPer)

            Dim iCompetFim As Integer

            ' The end date is turned back into a YYYYMM integer, which keeps it comparable to
            ' iCompetIni and the search competence.
            iCompetFim = CInt(CStr(Year(dDataIniPer)) & Right("0" & CStr(Month(dDataIniPer)), 2))

            '---- Verifica se a competência atual está dentro do intervalo da quitação das parcelas
            If (iCompetBasePesq >= iCompetIni And iCompetBasePesq < iCompetFim) Then
                ' The slot receives the installment count, not a money value. If no row matches,
                ' it stays 0.
                BVR(iElem).Num = CDbl(oNroParc.Value)
                Exit While
            End If

            Rst.MoveNext()

        End While

EndRtn:
        If Not Rst Is Nothing Then Rst.Close()
        Rst = Nothing
        Exit Sub

TratarErro:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, , "BuscaDescontoAdtoFerias")
        Resume EndRtn
    End Sub
    '=========================================================================
    '==== Busca a quantidade de dias relativo a licença prêmio em casos 6
    '=========================================================================
    Sub BuscaLicencaPremio()
        On Error GoTo TratarErro
        Dim Rst As Recordset, Sql As New StringBuilder, iCompetPagto As Integer, iDiasLicen As Short, iElem As Double

        M_fMsgErro(0, "")

        ' One pop yields the only slot index, and that slot is zeroed before the query.
        M_s76Pop(1)

        iElem = M_SArg.Num
        BVR(iElem).Num = 0

        iCompetPagto = FPG.CompetOriginal

        '---- Busca o nro de dias para licença prêmio
        Sql.Append("SELECT plpNroDias, plpTipoLicenca FROM PROGRAMACAO_LIC_PREMIO")
        Sql.Append(" WHERE plpCodPessoa=" & PES.lCodPess)
        Sql.Append(" AND plpCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        Sql.Append(" AND plpCompetPagamento = " & iCompetPagto)
        ' Only type-6 licences in situation 2 are summed, and only those whose payment competence
        ' equals FPG.CompetOriginal for this person and company.
        Sql.Append(" AND plpTipoLicenca = 6")
        Sql.Append(" AND plpSituacao = 2") '----- Considera apenas as licenças programadas
        Sql.Append(" ORDER BY plpTipoLicenca ASC")

        Rst = goCnxA.Execute(Sql.ToString)

        While Not Rst.EOF
            ' Days from every matching row are added together, so two licences of 15 days give 30.
            ' The total is kept in a Short and then copied to the slot.
            iDiasLicen = iDiasLicen + Rst.Fields("plpNroDias").Value
            Rst.MoveNext()
        End While

        BVR(iElem).Num = iDiasLicen

EndRtn:
        ' This routine's cleanup closes Rst whenever it is not Nothing, without checking its
        ' state.
        If Not Rst Is Nothing Then Rst.Close()
        Rst = Nothing

        Exit Sub

TratarErro:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, , "BuscaLicencaPremio")
        Resume EndRtn

    End Sub

    '=========================================================================
    '==== Busca a quantidade de dias relativo a licença prêmio em casos 11
    '=========================================================================
    Sub BUSCALICENCAPREMIOCASO11MENSAL()
        On Error GoTo TratarErro
        Dim Rst As Recordset, Sql As New StringBuilder, iCompetPagto As Integer, iDiasLicen As Short, iElem As Double

        M_fMsgErro(0, "")
        M_s76Pop(1)

        iElem = M_SArg.Num
        BVR(iElem).Num = 0
        iCompetPagto = FPG.CompetOriginal

        '---- Busca o nro de dias para licença prêmio
        Sql.Append("SELECT plpNroDias, plpTipoLicenca FROM PROGRAMACAO_LIC_PREMIO")
        Sql.Append(" WHERE plpCodPessoa=" & PES.lCodPess)
        Sql.Append(" AND plpCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        Sql.Append(" AND plpCompetPagamento = " & iCompetPagto)
        ' This routine sums type-11 licences with no situation filter, unlike the type-6 routine.
        ' Its query is the same as BuscaLicencaPremioCaso11's.
        Sql.Append(" AND plpTipoLicenca = 11")
        Sql.Append(" ORDER BY plpTipoLicenca ASC")

        Rst = goCnxA.Execute(Sql.ToString)

        While Not Rst.EOF
            iDiasLicen = iDiasLicen + Rst.Fields("plpNroDias").Value
            Rst.MoveNext()
        End While

        ' The slot receives the summed days, or 0 when no row matches.
        BVR(iElem).Num = iDiasLicen

EndRtn:
        If Not Rst Is Nothing Then Rst.Close()
        Rst = Nothing
        Exit Sub

TratarErro:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, , "BUSCALICENCAPREMIOCASO11MENSAL")
        Resume EndRtn
    End Sub
    '=========================================================================
    '==== Busca a quantidade de dias relativo a licença prêmio em casos 11
    '=========================================================================
    Sub BuscaLicencaPremioCaso11()
        On Error GoTo TratarErro
        Dim Rst As Recordset, Sql As New StringBuilder, iCompetPagto As Integer, iDiasLicen As Short, iElem As Double

        M_fMsgErro(0, "")

        M_s76Pop(1)
        iElem = M_SArg.Num

        BVR(iElem).Num = 0

        iCompetPagto = FPG.CompetOriginal
        '---- Busca o nro de dias para licença prêmio
        Sql.Append("SELECT plpNroDias, plpTipoLicenca FROM PROGRAMACAO_LIC_PREMIO")
        Sql.Append(" WHERE plpCodPessoa=" & PES.lCodPess)
        Sql.Append(" AND plpCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        Sql.Append(" AND plpCompetPagamento = " & iCompetPagto)
        ' The filter is on type 11 only, with no situation condition, so every type-11 licence
        ' paid in this competence is counted.
        Sql.Append(" AND plpTipoLicenca = 11")
        Sql.Append(" ORDER BY plpTipoLicenca ASC")

        Rst = goCnxA.Execute(Sql.ToString)

        While Not Rst.EOF
            iDiasLicen = iDiasLicen + Rst.Fields("plpNroDias").Value
            Rst.MoveNext()
        End While

        ' The accumulated day total is written once after the loop. When the query returns no
        ' rows, the slot keeps the 0 set earlier.
        BVR(iElem).Num = iDiasLicen

EndRtn:
        If Not Rst Is Nothing Then Rst.Close()
        Rst = Nothing
        Exit Sub

TratarErro:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, , "BuscaLicencaPremioCaso11")
        Resume EndRtn
    End Sub

End Module
