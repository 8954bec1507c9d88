' Works out a person's employment situation over the search period F_dIniPesq–F_dFimPesq and fills
' day counters for the calculation. M_f76GetSitPessoa clears a fixed set of BRD slots and resets
' the shared day grid M_iVetor. It then makes three passes over database rows. Situations from
' SITUACAO_PESSOA add day totals to per-code BRD slots and stamp absence days into the grid;
' programmed vacations from PROGRAMACAO_FERIAS stamp vacation days; disciplinary records stamp
' suspension days. After each pass the grid is scanned and M_DJ counters are rebuilt from the cell
' codes, so each pass sees the earlier passes' marks and the pass order matters. The function
' returns a situation code (1 when no row is found, -1 on error) and stores a composite code in
' SIT.iRISit.
Imports ADODB
Imports VBLibrary
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms

Partial Friend Module M_PdrLib


    '------------------------------------------------------------------------------------
    ' Procedimento    : M_f76GetSitPessoa
    ' Objetivo        : PopulaTR_DatasJornadas para o perido de pesquisa e retorna o
    '                   o ultima situação.
    '------------------------------------------------------------------------------------
    Public Function M_f76GetSitPessoa(ByVal pCodPessoa As Long, ByVal pCodHor As String) As Short

        '---------------------------------------------------------------------------- 20020304
        Dim Ar As Recordset
        ' Holds the HIST_AFASTAMENTO lookup made only for situation codes 10 and 11; it is closed
        ' right after each lookup.
        Dim ArAfast As Recordset

        ' 20030814
        Dim DiaI As Short, DiaF As Short, Dt As Short, UltSit As Short
        ' Inclusive day count of the current period after it is clipped to the search window; the
        ' situation loop adds it to the BRD slot for the situation code.
        Dim TotalDias As Double
        Dim Pilha As New Stack(Of Integer)
        Dim Sql As New Text.StringBuilder
        ' 20020304
        Dim Err As Short = M_fMsgErro(0, "", 0, "")
        ' Dates are kept as "yyyy/mm/dd" text, so a plain string comparison follows calendar
        ' order, e.g. "2009/03/05" < "2009/03/10".
        Dim iInicio As String = "", IFim As String = "", iPessoa As String = "", xFimPesq As String = ""
        Dim MesInicio As Short, MesFim As Short
        Dim iMesPesq As Short, NumDeslocMes As Short
        ' Month of the search start, read before F_dIniPesq may be moved to the admission date
        ' below. It chooses grid row 0 or 1 for periods that fall in a single month.
        Dim MesPesq As Short = VB.DateAndTime.Month(F_dIniPesq)

        ' Hi first takes the M_f76GetJornada result and is later reused, with Hf, as the row and
        ' day loop counter over M_iVetor.
        Dim Hi As Short, Hf As Short, iVetPos As Short

        ' ADO Field objects are bound once after each query and show the current row's value after
        ' every MoveNext, so they need no rebinding inside the loops.
        Dim iSit As Field, iDataIni As Field, iDataFim As Field, iDataPerIni As Field, iDataPerFim As Field

        ' Pieces of the termination date, used to build the first and last day of its month.
        Dim xAno As Short, xMes As Short, xDia As Short, xData As Date

        ' 20030202
        Dim DataResc As Object, DataRisc As Object

        '-----------------------------------------------------------------------------------
        M_f76GetSitPessoa = -1
        ' Each numeric label marks a stage. Erl() in the Catch reports the last label passed, so
        ' renumbering or removing labels changes what the error message shows.
        Try
            '-----------------------------------------------------------------------------------
            ' 20020304 
1000:
            ' Limpa Bdrs de Retorno
            BRD(53).Num = 0 ' TrabPadrao
            ' Every slot cleared here can be raised by the situation loop. A slot added to that
            ' Select Case without a reset here would keep whatever value it held before the call.
            BRD(67).Num = 0 ' AuxDoenca
            BRD(64).Num = 0 ' LicMat
            BRD(65).Num = 0 ' LicPaternidade
            BRD(62).Num = 0 ' Sindicato
            BRD(66).Num = 0 ' Acidente
            BRD(63).Num = 0 ' Grv Suspencao
            BRD(60).Num = 0 ' LicSemVenc
            BRD(61).Num = 0 ' LicSemVencComp
            BRD(118).Num = 0 ' Desligado c/Baixa
            BRD(119).Num = 0 ' Desligado s/Baixa
            BRD(120).Num = 0 ' Férias Gozadas
            BRD(121).Num = 0 ' Férias Indenizadas
            BRD(122).Num = 0 ' Férias no Ano Anterior
            BRD(123).Num = 0 ' Férias Coletivas Futuras
            BRD(124).Num = 0 ' Afast. Auxílio Maternidade
            BRD(125).Num = 0 ' Afast. Licença Maternidade
            BRD(126).Num = 0 ' Afast. Licença Maternidade ProRogado
            BRD(127).Num = 0 ' Afast. Licença Paternidade
            BRD(128).Num = 0 ' Afast. Licença Paternidade Prorogado
            BRD(130).Num = 0 ' Rep.Legal Antes 20/12/2006
            BRD(131).Num = 0 ' Afast. L. Paternidade
            BRD(134).Num = 0 ' Aviso Prévio Indenizado
            BRD(135).Num = 0 ' Aviso Prévio Trab. Reduz. Jor. em Trinta dias
            BRD(136).Num = 0 ' Aviso Prévio Trab. Reduz. Jor. em Sete dias
            BRD(137).Num = 0 ' Licença Amamentação
            BRD(138).Num = 0 ' Licença Doencao Filho até 06 Anos
            BRD(139).Num = 0 ' Licença Doencao Familiar s/Ônus
            BRD(140).Num = 0 ' Licença por Adoção
            BRD(141).Num = 0 ' Licença Prorrogação Lic.Maternidade
            BRD(142).Num = 0 ' Licença Desemprego
            BRD(143).Num = 0 ' Licença Serviço Miltar
            BRD(144).Num = 0 ' Participação Conselho Regional
            BRD(145).Num = 0 ' Participação Reunião Colegiada Curso Superior
            BRD(146).Num = 0 ' Participação Conselho Escolar
            BRD(147).Num = 0 ' Prestação Serviço Jurado
            BRD(148).Num = 0 ' Licença por Acidente do Trabalho
            BRD(149).Num = 0 ' Incapacidade Horária
            BRD(156).Num = 0 ' Participação Comitê de Saúde
            BRD(157).Num = 0 ' Participação Conselho Fiscal
            BRD(158).Num = 0 ' Licença Parto Prematuro
            BRD(165).Num = 0 ' Participação em Mandato Eletivo
            BRD(166).Num = 0 ' Participação em Conselho Municipal
            BRD(167).Num = 0 ' Licença sem Vencimento Alteração Contrato
            BRD(168).Num = 0 ' Licença sem Vencimento Alteração Contrato Comp.
            ' 20030519
            ' 20030814
            '----------------------------------------- cria tabela dias do mes
2000:
            ' Two rows by days 0..31, all zero: row 0 is the month of the search start, row 1 the
            ' following month. Only days 1..31 are read. This function itself writes only the
            ' codes 4, 5, 6, 9 and 10; any 1, 2, 3 or 7 read later come from outside it.
            ReDim M_iVetor(1, 31)
            '20040126
            Hi = M_f76GetJornada(pCodHor)
            ' 20030814
            '--------------------------------------------------------- selecao do vetor situacao ----- pessoa pagredi
3000:
            ' 20020304
            ' 20030814
            ' 20050725
            BRD(58).Num = M_DJ.TrabPadrao  ' trabalhse tabela 
            ' Copies the standard totals held in M_DJ into their BRD slots before the effective
            ' counters in M_DJ are recomputed below.
            BRD(59).Num = M_DJ.RepPadrao    'repousos tabela
            BRD(87).Num = M_DJ.JorCompVtVr 'jornada completa para tabela vt e vr - (vt tabela diaria VR tabela mensal)
            BRD(105).Num = M_DJ.FeriadosPadrao  'feriados tabela
            BRD(113).Num = M_DJ.DiasNuloPadrao 'dias nulos tabela 
            BRD(116).Num = M_DJ.TrabPadraoPerPonto
            BRD(117).Num = M_DJ.RepPadraoPerPonto
            ' 20020919
            ' Correçãoo da F_DtPesqIni com a Data de Admissão,
            ' nos casos que F_DtPesqFim menor que Admissao
30010:
            ' Both dates are compared as sortable text. When admission falls on or after the
            ' search start, the window starts at admission. The change persists in F_dIniPesq for
            ' the rest of this call and for its other users.
            If VB6Methods.Format6(PES.dtAdmissao, "yyyy/mm/dd", 0, 0) >= VB6Methods.Format6(F_dIniPesq, "yyyy/mm/dd", 0, 0) Then
                F_dIniPesq = PES.dtAdmissao
            End If
            ' 20021206
            If M_CSTGLB = "CST0035" AndAlso M_VectoContr <> "" Then  ' Ver Pq essa declaração esta comentada  08022010
                ' Under this configuration code the window end moves to M_VectoContr whenever it
                ' is filled, before any query uses F_dFimPesq.
                F_dFimPesq = M_VectoContr
            End If
30020:
            ' Called again after the window bounds may have changed at 30010.
            Hi = M_f76GetJornada(pCodHor)
            '20050321
            '------------------------------
            '       ris s/baixa
            '------------------------------
            If IsDate(PES.DtRescColab) Then
                ' DataResc becomes the first day of the termination month, and DataRisc the day
                ' oDll.CR_fUltimoDiaMes gives for that month. Both are used only to bound the
                ' situation query when terminated people are calculated.
                xDia = DateAndTime.Day(PES.DtRescColab)
                xMes = DateAndTime.Month(PES.DtRescColab)
                xAno = DateAndTime.Year(PES.DtRescColab)
                xData = CDate("01" & "/" & VB6Methods.Format6(xMes, "0#", 0, 0) & "/" & CStr(xAno))
                DataResc = xData.ToString("dd/MM/yyyy")
                xDia = oDll.CR_fUltimoDiaMes(xMes, xAno)
                xData = CDate(CStr(xDia) & "/" & VB6Methods.Format6(xMes, "0#", 0, 0) & "/" & CStr(xAno))
                DataRisc = xData.ToString("dd/MM/yyyy")
            End If
            ' 20030814
30021:
            '20040107
            Sql.Append("SELECT sitCodSituacao, sitDataInicio, sitDataFim " & " FROM SITUACAO_PESSOA" & " WHERE")
            ' Situation code 1 is filtered out here, so only other situations reach the loop.
            Sql.Append(" sitCodPessoa=" & pCodPessoa)
            Sql.Append(" AND sitCodSituacao <> '1'")
            '20090128
            If FPG.CalculaDesligados = 0 Or PES.CalculoDesligado = 0 Then
                ' With either flag at 0, rows must overlap the search window: start no later than
                ' its end, and end no earlier than its start or no end at all. Open-ended
                ' situations therefore always qualify if they started in time.
                Sql.Append(" AND sitDataInicio <= " & oDll.CR_FormatData(CStr(F_dFimPesq), M_iClasseBD))
                Sql.Append(" AND (sitDataFim >=" & oDll.CR_FormatData(CStr(F_dIniPesq), M_iClasseBD))
                Sql.Append(" OR sitDataFim is Null)")
            Else
                ' 20090622
                If IsDate(PES.DtRescColab) Then
                    ' Otherwise a terminated person is matched against the whole termination month
                    ' instead of the search window.
                    Sql.Append(" AND sitDataInicio <= " & oDll.CR_FormatData(CStr(DataRisc), M_iClasseBD))
                    Sql.Append(" AND (sitDataFim >=" & oDll.CR_FormatData(CStr(DataResc), M_iClasseBD))
                    Sql.Append(" OR sitDataFim is Null)")
                Else
                    ' Same overlap test on the search window, for a person with no valid
                    ' termination date.
                    Sql.Append(" AND sitDataInicio <= " & oDll.CR_FormatData(CStr(F_dFimPesq), M_iClasseBD))
                    Sql.Append(" AND (sitDataFim >=" & oDll.CR_FormatData(CStr(F_dIniPesq), M_iClasseBD))
                    Sql.Append(" OR sitDataFim is Null)")
                End If
            End If
            '20090128
            Sql.Append(" ORDER BY sitDataInicio ASC")
            '20040126
            Ar = goCnxA.Execute(Sql.ToString, , 0)

            ' 20030814
4000:
            ' These effective counters are rebuilt from scratch by the scan at 7000, which runs
            ' even when no situation row exists.
            M_DJ.Trabalhados = 0
            M_DJ.Repousos = 0
            M_DJ.JorCompEfet = 0
            M_DJ.FeriadosEfetivos = 0
            M_DJ.DiasNuloEfetivo = 0
            M_DJ.RepousosFerias = 0

            iSit = Ar.Fields(0)
            iDataIni = Ar.Fields(1)
            iDataFim = Ar.Fields(2)

            ' No situation at all: return 1 and composite 10, skip the loop, and go straight to
            ' counting the grid as it stands.
            If Ar.EOF Then
                M_f76GetSitPessoa = 1
                UltSit = 10
                GoTo NaoAchouSit
            End If

            Do While Not Ar.EOF
5000:
                ' A situation that ended on or before the window end returns 1 when either flag is
                ' 0, so the person counts as back in normal status. Otherwise, and for open or
                ' later-ending situations, the situation code itself is returned.
                If Not IsDBNull(iDataFim.Value) Then
                    If VB6VariantMethods.DateDiff6("d", iDataFim.Value, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 Then
                        ' 20050126
                        If FPG.CalculaDesligados = 0 Or PES.CalculoDesligado = 0 Then
                            M_f76GetSitPessoa = 1
                        Else
                            M_f76GetSitPessoa = iSit.Value
                        End If
                    Else
                        M_f76GetSitPessoa = iSit.Value
                    End If
                Else
                    M_f76GetSitPessoa = iSit.Value
                End If
                UltSit = iSit.Value
                ' Keeps the raw code, because UltSit is rebuilt below as code × 10 plus a suffix.
                iVetPos = UltSit
                '
                ' Organiza Periodo de Pesquisa
                '
                '20040126
                iInicio = VB6Methods.Format6(iDataIni.Value, "yyyy/mm/dd", 0, 0)

                ' 20030814
                If IsDBNull(iDataFim.Value) Then
                    ' Empty IFim marks an open-ended situation, handled the same way as one ending
                    ' after the window.
                    IFim = ""
                Else
                    ' 20030814
                    IFim = VB6Methods.Format6(iDataFim.Value, "yyyy/mm/dd", 0, 0)
                End If

                ' 20030814
                iPessoa = VB6Methods.Format6(F_dIniPesq, "yyyy/mm/dd", 0, 0)
                xFimPesq = VB6Methods.Format6(F_dFimPesq, "yyyy/mm/dd", 0, 0)

                '
                ' Analisa Datas do Periodo de Pesquisa X Periodo de Pesquisar
                '
                ' 20030814
                If VB.IsDBNull(iDataFim.Value) Then
                    ' Four cases by clipping. First digit of iMesPesq: 1 = starts before the
                    ' window, 2 = starts inside. Second digit: 1 = runs past the window end, 2 =
                    ' ends inside. Example: window 01/03–31/03 and a situation 10/03–15/03 gives
                    ' 22 and TotalDias = 5 + 1 = 6.
                    If iInicio < iPessoa Then
                        TotalDias = VB6VariantMethods.DateDiff6("d", F_dIniPesq, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                        ' Composite suffix 2 = covers the window start, 1 = starts inside the
                        ' window; both run to the window end. Example: code 4 starting before the
                        ' window and still open gives UltSit 42.
                        UltSit = (iVetPos * 10) + 2
                        iMesPesq = 11
                    Else
                        TotalDias = VB6VariantMethods.DateDiff6("d", iDataIni.Value, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                        UltSit = (iVetPos * 10) + 1
                        iMesPesq = 21
                    End If
                Else
                    If IFim > xFimPesq Then
                        If iInicio < iPessoa Then
                            TotalDias = VB6VariantMethods.DateDiff6("d", F_dIniPesq, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                            UltSit = (iVetPos * 10) + 2
                            iMesPesq = 11
                        Else
                            TotalDias = VB6VariantMethods.DateDiff6("d", iDataIni.Value, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                            UltSit = (iVetPos * 10) + 1
                            iMesPesq = 21
                        End If
                    Else
                        ' Suffix 3 = the situation ends inside the window, whichever way it
                        ' starts.
                        UltSit = (iVetPos * 10) + 3
                        If iInicio < iPessoa Then
                            TotalDias = VB6VariantMethods.DateDiff6("d", F_dIniPesq, iDataFim.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                            iMesPesq = 12
                        Else
                            TotalDias = VB6VariantMethods.DateDiff6("d", iDataIni.Value, iDataFim.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                            iMesPesq = 22
                        End If
                    End If
                End If

                ' 20050614
                If Not (iSit.Value = 1 Or iSit.Value = 3) Then
                    ' Situations 1 and 3 leave the grid untouched. Others stamp their days using
                    ' day and month bounds from the clip case. Case 11 takes its days from
                    ' FPG.DtIniVig/DtFimVig rather than from the window dates.
                    Select Case iMesPesq
                        Case 11
                            DiaI = VB.DateAndTime.Day(FPG.DtIniVig)
                            DiaF = VB.DateAndTime.Day(FPG.DtFimVig)
                            MesInicio = VB.DateAndTime.Month(F_dIniPesq)
                            MesFim = VB.DateAndTime.Month(F_dFimPesq)
                        Case 21
                            DiaI = VB.DateAndTime.Day(iDataIni.Value)
                            DiaF = VB.DateAndTime.Day(F_dFimPesq)
                            MesInicio = VB.DateAndTime.Month(iDataIni.Value)
                            MesFim = VB.DateAndTime.Month(F_dFimPesq)
                        Case 12
                            DiaI = VB.DateAndTime.Day(F_dIniPesq)
                            DiaF = VB.DateAndTime.Day(iDataFim.Value)
                            MesInicio = VB.DateAndTime.Month(F_dIniPesq)
                            MesFim = VB.DateAndTime.Month(iDataFim.Value)
                        Case 22
                            DiaI = VB.DateAndTime.Day(iDataIni.Value)
                            DiaF = VB.DateAndTime.Day(iDataFim.Value)
                            MesInicio = VB.DateAndTime.Month(iDataIni.Value)
                            MesFim = VB.DateAndTime.Month(iDataFim.Value)
                    End Select
                    NumDeslocMes = MesInicio - MesPesq
                    ' A period crossing a month boundary fills row 0 from DiaI to the month end in
                    ' the year of F_dIniPesq, then row 1 from day 1 to DiaF. Only two months can
                    ' be represented.
                    If MesInicio <> MesFim Then
                        For Dt = DiaI To oDll.CR_fUltimoDiaMes(MesInicio, VB.DateAndTime.Year(F_dIniPesq))
                            ' Situation 2 turns rest or holiday cells (1 or 2) into 10, counted
                            ' later as RepousosFerias. Every other stamped cell becomes 9, which
                            ' no counter at 7000 counts, so it drops out of the worked and rest
                            ' totals.
                            If iSit.Value = 2 Then
                                If M_iVetor(0, Dt) = 1 Or M_iVetor(0, Dt) = 2 Then
                                    M_iVetor(0, Dt) = 10
                                Else
                                    M_iVetor(0, Dt) = 9
                                End If
                            Else
                                M_iVetor(0, Dt) = 9
                            End If
                        Next
                        For Dt = 1 To DiaF
                            If iSit.Value = 2 Then
                                If M_iVetor(1, Dt) = 1 Or M_iVetor(1, Dt) = 2 Then
                                    M_iVetor(1, Dt) = 10
                                Else
                                    M_iVetor(1, Dt) = 9
                                End If
                            Else
                                M_iVetor(1, Dt) = 9
                            End If
                        Next
                    Else
                        ' A single-month period goes to row 0 if it is the search-start month and
                        ' to row 1 otherwise.
                        If MesPesq = MesInicio Then
                            NumDeslocMes = 0
                        Else
                            NumDeslocMes = 1
                        End If
                        For Dt = DiaI To DiaF
                            If iSit.Value = 2 Then
                                If M_iVetor(NumDeslocMes, Dt) = 1 Or M_iVetor(NumDeslocMes, Dt) = 2 Then
                                    M_iVetor(NumDeslocMes, Dt) = 10
                                Else
                                    M_iVetor(NumDeslocMes, Dt) = 9
                                End If
                            Else
                                M_iVetor(NumDeslocMes, Dt) = 9
                            End If
                        Next
                    End If
                End If
                ' 20030814
6000:
                ' Adds the clipped day count to the BRD slot for the code. Codes 9 and 12 share
                ' slot 63. Codes with no Case add to no slot, though they may already have stamped
                ' the grid above.
                Select Case iSit.Value
                    ' 20020304
                    Case 2
                        BRD(53).Num = BRD(53).Num + TotalDias
                    Case 4
                        BRD(67).Num = BRD(67).Num + TotalDias
                    Case 5
                        BRD(64).Num = BRD(64).Num + TotalDias
                    Case 6
                        BRD(65).Num = BRD(65).Num + TotalDias
                    Case 7
                        BRD(62).Num = BRD(62).Num + TotalDias
                    Case 8
                        BRD(66).Num = BRD(66).Num + TotalDias
                    Case 9, 12
                        BRD(63).Num = BRD(63).Num + TotalDias
                    Case 10
                        '20050412
                        Dim SqlAfast As New System.Text.StringBuilder
                        ' Codes 10 and 11 are split by the matching leave record: same person,
                        ' same start date, type '07' for 10 or '08' for 11. A flag of 1 moves the
                        ' days to slot 167/168; no record or a null or other flag leaves them in
                        ' 60/61.
                        SqlAfast.Append("SELECT  hafESIndAlteracao ")
                        SqlAfast.Append(" FROM HIST_AFASTAMENTO")
                        SqlAfast.Append(" WHERE hafCodPessoa=" & pCodPessoa)
                        SqlAfast.Append(" AND hafDataInicioAfast = " & oDll.CR_FormatData(CStr(iDataIni.Value), M_iClasseBD))
                        SqlAfast.Append(" AND hafTipoAfastamento = '07'")
                        ArAfast = goCnxA.Execute(SqlAfast.ToString, , 0)
                        If ArAfast.EOF Then
                            BRD(60).Num = BRD(60).Num + TotalDias
                        Else
                            If Not IsDBNull(ArAfast.Fields("hafESIndAlteracao").Value) Then
                                If ArAfast.Fields("hafESIndAlteracao").Value = 1 Then
                                    BRD(167).Num = BRD(167).Num + TotalDias
                                Else
                                    BRD(60).Num = BRD(60).Num + TotalDias
                                End If
                            Else
                                BRD(60).Num = BRD(60).Num + TotalDias
                            End If
                        End If
                        ArAfast.Close()
                        ' 20040626
                    Case 11
                        '20050412
                        Dim SqlAfast As New System.Text.StringBuilder
                        SqlAfast.Append("SELECT  hafESIndAlteracao ")
                        SqlAfast.Append(" FROM HIST_AFASTAMENTO")
                        SqlAfast.Append(" WHERE hafCodPessoa=" & pCodPessoa)
                        SqlAfast.Append(" AND hafDataInicioAfast = " & oDll.CR_FormatData(CStr(iDataIni.Value), M_iClasseBD))
                        SqlAfast.Append(" AND hafTipoAfastamento = '08'")
                        ArAfast = goCnxA.Execute(SqlAfast.ToString, , 0)
                        If ArAfast.EOF Then
                            BRD(61).Num = BRD(61).Num + TotalDias
                        Else
                            If Not IsDBNull(ArAfast.Fields("hafESIndAlteracao").Value) Then
                                If ArAfast.Fields("hafESIndAlteracao").Value = 1 Then
                                    BRD(168).Num = BRD(168).Num + TotalDias
                                Else
                                    BRD(61).Num = BRD(61).Num + TotalDias
                                End If
                            Else
                                BRD(61).Num = BRD(61).Num + TotalDias
                            End If
                        End If
                        ArAfast.Close()
                    Case 15
                        BRD(119).Num = BRD(119).Num + TotalDias
                    Case 16
                        BRD(120).Num = BRD(120).Num + TotalDias
                    Case 17
                        BRD(121).Num = BRD(121).Num + TotalDias
                    Case 18
                        BRD(122).Num = BRD(122).Num + TotalDias
                    Case 19
                        '20040107
                        BRD(123).Num = BRD(123).Num + TotalDias
                    Case 20
                        BRD(124).Num = BRD(124).Num + TotalDias
                    Case 21
                        BRD(125).Num = BRD(125).Num + TotalDias
                    Case 22
                        BRD(126).Num = BRD(126).Num + TotalDias
                    Case 23
                        BRD(127).Num = BRD(127).Num + TotalDias
                    Case 24
                        BRD(128).Num = BRD(128).Num + TotalDias
                    Case 26
                        BRD(131).Num = BRD(131).Num + TotalDias
                        ' 20060127
                    Case 25
                        BRD(137).Num = BRD(137).Num + TotalDias
                    Case 27
                        BRD(138).Num = BRD(138).Num + TotalDias
                    Case 28
                        BRD(140).Num = BRD(140).Num + TotalDias
                    Case 29
                        BRD(141).Num = BRD(141).Num + TotalDias
                    Case 30
                        BRD(142).Num = BRD(142).Num + TotalDias
                    Case 31
                        BRD(143).Num = BRD(143).Num + TotalDias
                    Case 32
                        BRD(144).Num = BRD(144).Num + TotalDias
                    Case 33
                        BRD(145).Num = BRD(145).Num + TotalDias
                    Case 34
                        BRD(146).Num = BRD(146).Num + TotalDias
                    Case 35
                        BRD(147).Num = BRD(147).Num + TotalDias
                    Case 36
                        BRD(148).Num = BRD(148).Num + TotalDias
                        ' 20060717
                    Case 37
                        BRD(149).Num = BRD(149).Num + TotalDias
                        ' 20060901
                    Case 38
                        BRD(134).Num = BRD(134).Num + TotalDias
                    Case 39
                        BRD(135).Num = BRD(135).Num + TotalDias
                    Case 40
                        BRD(136).Num = BRD(136).Num + TotalDias
                    Case 41
                        BRD(139).Num = BRD(139).Num + TotalDias
                    Case 42
                        BRD(156).Num = BRD(156).Num + TotalDias
                    Case 43
                        BRD(157).Num = BRD(157).Num + TotalDias
                    Case 44
                        BRD(158).Num = BRD(158).Num + TotalDias
                    Case 45
                        BRD(165).Num = BRD(165).Num + TotalDias
                    Case 46
                        BRD(166).Num = BRD(166).Num + TotalDias
                End Select

                ' DoEvents lets the window handle pending messages between rows.
                Ar.MoveNext()
                System.Windows.Forms.Application.DoEvents()
            Loop

NaoAchouSit:
            '
            ' Carrega Vetor
            '
7000:
            ' Grid scan: cells 0, 3 and 7 count as worked and 1 and 2 as rest. Holidays (2), full
            ' journeys (3), null days (7) and rest turned into vacation (10) also get their own
            ' counters. Cells 9 add to none.
            For Hi = 0 To 1
                For Hf = 1 To 31
                    If M_iVetor(Hi, Hf) = 0 Or M_iVetor(Hi, Hf) = 3 Or M_iVetor(Hi, Hf) = 7 Then
                        ' 20030814
                        M_DJ.Trabalhados = M_DJ.Trabalhados + 1
                    ElseIf M_iVetor(Hi, Hf) = 1 Or M_iVetor(Hi, Hf) = 2 Then
                        ' 20030814
                        M_DJ.Repousos = M_DJ.Repousos + 1
                    End If
                    If M_iVetor(Hi, Hf) = 2 Then
                        ' 20030814
                        M_DJ.FeriadosEfetivos = M_DJ.FeriadosEfetivos + 1
                    End If

                    If M_iVetor(Hi, Hf) = 3 Then
                        ' 20030814
                        M_DJ.JorCompEfet = M_DJ.JorCompEfet + 1
                    End If
                    If M_iVetor(Hi, Hf) = 7 Then
                        ' 20030814
                        M_DJ.DiasNuloEfetivo = M_DJ.DiasNuloEfetivo + 1
                    End If
                    ' 20040126
                    If M_iVetor(Hi, Hf) = 10 Then
                        M_DJ.RepousosFerias = M_DJ.RepousosFerias + 1
                    End If
                Next
            Next

8000:

            ' Composites 11–19 (code 1 with any suffix) collapse to 10, the same value used when
            ' no situation is found.
            If UltSit > 10 And UltSit < 20 Then
                UltSit = 10
            End If

            SIT.iRISit = UltSit
            ' ---


            '------------------------ tratamento das ferias programadas 20020304 ---------------------------------------
            '
            ' Limpa Ponteiros
            '
            M_DJ.TrabalhadosCPrgFer = 0
            ' Counters for the programmed-vacation view; the M_DJ totals computed above are left
            ' as they were.
            M_DJ.RepousosCPrgFer = 0
            M_DJ.JorCompEfetCPrgFer = 0
            M_DJ.DiasFerProgramadas = 0
            '

            ' 20030814
            Sql.Length = 0
            '20040107
            '20040126
            '20040122
            ' 20030814
            Sql.Append("Select prfInicUsofruicao, prfFimUsofruicao" & _
                       " FROM PROGRAMACAO_FERIAS" & _
                       " WHERE prfCodPessoa = " & pCodPessoa)
            ' Selects vacations whose enjoyment period overlaps the search window, oldest first.
            Sql.Append(" And prfInicUsofruicao <= " & oDll.CR_FormatData(CStr(F_dFimPesq), M_iClasseBD))
            Sql.Append(" And prfFimUsofruicao >= " & oDll.CR_FormatData(CStr(F_dIniPesq), M_iClasseBD))
            Sql.Append(" ORDER BY prfInicUsofruicao ASC")
            ' The situation recordset is still open, including on the no-row path, so it is closed
            ' before the variable is reused.
            Ar.Close()
            Ar = Nothing
            Ar = goCnxA.Execute(Sql.ToString, , 0)
            iDataPerIni = Ar.Fields(0)
            iDataPerFim = Ar.Fields(1)
9000:
            Do While Not Ar.EOF
                ' Rows with a null start or end skip the clip computation, so iMesPesq and the
                ' date bounds keep the values from the previous row or stage.
                If Not IsDBNull(iDataPerIni.Value) Then    'periodo de usufruto nao pode ser nulo 'retirado o teste de data pois nao usamos os dados
                    If Not IsDBNull(iDataPerFim.Value) Then
                        iInicio = VB6Methods.Format6(iDataPerIni.Value, "yyyy/mm/dd", 0, 0)
                        IFim = VB6Methods.Format6(iDataPerFim.Value, "yyyy/mm/dd", 0, 0)

                        iPessoa = VB6Methods.Format6(F_dIniPesq, "yyyy/mm/dd", 0, 0)

                        xFimPesq = VB6Methods.Format6(F_dFimPesq, "yyyy/mm/dd", 0, 0)

                        '
                        ' Analisa Datas do Periodo de Pesquisa X Periodo de Pesquisar
                        '
                        If IFim > xFimPesq Then
                            If iInicio < iPessoa Then
                                TotalDias = VB6VariantMethods.DateDiff6("d", F_dIniPesq, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                                iMesPesq = 11
                            Else
                                TotalDias = VB6VariantMethods.DateDiff6("d", iDataPerIni.Value, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                                iMesPesq = 21
                            End If
                        Else
                            If iInicio < iPessoa Then
                                TotalDias = VB6VariantMethods.DateDiff6("d", F_dIniPesq, iDataPerFim.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                                iMesPesq = 12
                            Else
                                TotalDias = VB6VariantMethods.DateDiff6("d", iDataPerIni.Value, iDataPerFim.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                                iMesPesq = 22
                            End If
                        End If

                    End If
                End If
                '--------------------
10000:
                ' Uses the same four-case bounds as the situation loop, but every covered cell is
                ' overwritten with 4 whatever it held, including 9 and 10 from situations.
                Select Case iMesPesq
                    Case 11
                        DiaI = VB.DateAndTime.Day(FPG.DtIniVig)
                        DiaF = VB.DateAndTime.Day(FPG.DtFimVig)
                        MesInicio = VB.DateAndTime.Month(F_dIniPesq)
                        MesFim = VB.DateAndTime.Month(F_dFimPesq)
                    Case 21
                        DiaI = VB.DateAndTime.Day(iDataPerIni.Value)
                        DiaF = VB.DateAndTime.Day(F_dFimPesq)
                        MesInicio = VB.DateAndTime.Month(iDataPerIni.Value)
                        MesFim = VB.DateAndTime.Month(F_dFimPesq)
                    Case 12
                        DiaI = VB.DateAndTime.Day(F_dIniPesq)
                        DiaF = VB.DateAndTime.Day(iDataPerFim.Value)
                        MesInicio = VB.DateAndTime.Month(F_dIniPesq)
                        MesFim = VB.DateAndTime.Month(iDataPerFim.Value)
                    Case 22
                        DiaI = VB.DateAndTime.Day(iDataPerIni.Value)
                        DiaF = VB.DateAndTime.Day(iDataPerFim.Value)
                        MesInicio = VB.DateAndTime.Month(iDataPerIni.Value)
                        MesFim = VB.DateAndTime.Month(iDataPerFim.Value)
                End Select
                NumDeslocMes = MesInicio - MesPesq
                If MesInicio <> MesFim Then
                    For Dt = DiaI To oDll.CR_fUltimoDiaMes(MesInicio, VB.DateAndTime.Year(F_dIniPesq))
                        M_iVetor(0, Dt) = 4
                    Next
                    For Dt = 1 To DiaF
                        M_iVetor(1, Dt) = 4
                    Next
                Else
                    If MesPesq = MesInicio Then
                        NumDeslocMes = 0
                    Else
                        NumDeslocMes = 1
                    End If
                    For Dt = DiaI To DiaF
                        M_iVetor(NumDeslocMes, Dt) = 4
                    Next
                End If
                Ar.MoveNext()
                System.Windows.Forms.Application.DoEvents()
            Loop
11000:
            ' Recount with vacations applied. Example: a worked day (0) under a programmed
            ' vacation is now 4, so it leaves TrabalhadosCPrgFer and adds 1 to DiasFerProgramadas.
            For Hi = 0 To 1
                For Hf = 1 To 31
                    If M_iVetor(Hi, Hf) = 0 Or M_iVetor(Hi, Hf) = 3 Or M_iVetor(Hi, Hf) = 7 Then
                        M_DJ.TrabalhadosCPrgFer = M_DJ.TrabalhadosCPrgFer + 1
                    ElseIf M_iVetor(Hi, Hf) = 1 Or M_iVetor(Hi, Hf) = 2 Then
                        M_DJ.RepousosCPrgFer = M_DJ.RepousosCPrgFer + 1
                    End If

                    If M_iVetor(Hi, Hf) = 3 Then
                        M_DJ.JorCompEfetCPrgFer = M_DJ.JorCompEfetCPrgFer + 1
                    End If

                    If M_iVetor(Hi, Hf) = 4 Then
                        M_DJ.DiasFerProgramadas = M_DJ.DiasFerProgramadas + 1
                    End If
                Next
            Next

            '-------------------------------- tratamento da suspensao ----------------------------------- 
12000:
            '
            ' Limpa Ponteiros
            '
            M_DJ.SuspAdvertencia = 0
            ' SuspAdvertencia ends as 0 (nothing), 1 (a warning in the window) or 2 (a suspension
            ' day in the window).
            M_DJ.SuspDiasCorridos = 0
            M_DJ.SuspDiasUteis = 0
            M_DJ.SuspDiasCompensados = 0

            ' 20030814
            Sql.Length = 0
            '20040107
            '20040126
            Sql.Append("Select todSuspendeAtividade, hdcDataOcorrencia, hdcNroDias" & " FROM RGL_HISTORICO_DISCIPLINAR, RGL_TIPOOCORR_DISCIPLINAR")
            ' Joins each disciplinary record to its type to get the suspension flag. Only records
            ' dated up to the window end are read; the window start is checked per row.
            Sql.Append(" WHERE hdcCodPessoa=" & pCodPessoa)
            Sql.Append(" And hdcCodTipo = todCodTipo")
            '20090619
            Sql.Append(" And hdcDataOcorrencia <= " & oDll.CR_FormatData(CStr(F_dFimPesq), M_iClasseBD))
            Sql.Append(" ORDER BY hdcDataOcorrencia ASC")
            Ar.Close()
            Ar = Nothing
            Ar = goCnxA.Execute(Sql.ToString, , 0)

            Dim iSuspAdvertencia As Field, iSuspData As Field, iSuspQtde As Field
            Dim DataOcorr As Date
            Dim DataFim As Date
            Dim DataFimSusp As Date
            Dim NumDias As Short

13000:
            ' The three fields are bound before the EOF test, as at 4000; the loop simply does not
            ' run on an empty result.
            iSuspAdvertencia = Ar.Fields(0)
            iSuspData = Ar.Fields(1)
            iSuspQtde = Ar.Fields(2)
            ' 20030814
            Do While Not Ar.EOF
                ' Type flag 0 is a warning. It is recorded only if dated on or after the window
                ' start and never downgrades an earlier 2.
                If iSuspAdvertencia.Value = 0 Then
                    If VB6VariantMethods.DateDiff6("d", F_dIniPesq, iSuspData.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 AndAlso M_DJ.SuspAdvertencia <> 2 Then
                        M_DJ.SuspAdvertencia = 1
                    End If
                ElseIf iSuspAdvertencia.Value = 1 Then
                    ' Tah --- Pega a data limite da suspensao em dias corridos
                    ' 20030814
                    If iSuspQtde.Value > 0 Then
                        ' Last suspension day, counted inclusively: a 3-day suspension from 10/03
                        ' ends 12/03. A quantity of 0 or less is treated as a single day.
                        DataOcorr = VB6VariantMethods.DateAdd6("d", (iSuspQtde.Value - 1), iSuspData.Value)
                    Else
                        DataOcorr = iSuspData.Value
                    End If

                    ' Suspensions ending before the window are ignored. Otherwise the start is
                    ' clipped up to the window start and the end down to the window end.
                    If VB6VariantMethods.DateDiff6("d", F_dIniPesq, DataOcorr, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 Then
                        If VB6VariantMethods.DateDiff6("d", F_dIniPesq, iSuspData.Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                            DataFim = F_dIniPesq
                        Else
                            DataFim = iSuspData.Value
                        End If

                        If VB6VariantMethods.DateDiff6("d", DataOcorr, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                            DataFimSusp = F_dFimPesq
                        Else
                            DataFimSusp = DataOcorr
                        End If

                        ' Example: occurrence 28/02 for 5 days ends 04/03; with window 01/03–31/03
                        ' the clip gives 01/03–04/03, so NumDias = 3 + 1 = 4.
                        NumDias = VB6VariantMethods.DateDiff6("d", DataFim, DataFimSusp, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                        If NumDias > 0 Then
                            M_DJ.SuspAdvertencia = 2
                            M_DJ.SuspDiasCorridos = M_DJ.SuspDiasCorridos + NumDias

                            ' The clipped dates go through the same four-case scheme to find the
                            ' grid cells to stamp.
                            iInicio = VB6Methods.Format6(DataFim, "yyyy/mm/dd", 0, 0)
                            IFim = VB6Methods.Format6(DataFimSusp, "yyyy/mm/dd", 0, 0)

                            iPessoa = VB6Methods.Format6(F_dIniPesq, "yyyy/mm/dd", 0, 0)
                            xFimPesq = VB6Methods.Format6(F_dFimPesq, "yyyy/mm/dd", 0, 0)

                            '
                            ' Analisa Datas do Periodo de Pesquisa X Periodo de Pesquisar
                            '
                            If IFim > xFimPesq Then
                                If iInicio < iPessoa Then
                                    TotalDias = VB6VariantMethods.DateDiff6("d", F_dIniPesq, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                                    iMesPesq = 11
                                Else
                                    TotalDias = VB6VariantMethods.DateDiff6("d", DataFim, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                                    iMesPesq = 21
                                End If
                            Else
                                If iInicio < iPessoa Then
                                    TotalDias = VB.DateDiff("d", F_dIniPesq, DataFimSusp) + 1
                                    iMesPesq = 12
                                Else
                                    TotalDias = VB6VariantMethods.DateDiff6("d", DataFim, DataFimSusp, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                                    iMesPesq = 22
                                End If
                            End If

                            Select Case iMesPesq
                                Case 11
                                    DiaI = VB.DateAndTime.Day(FPG.DtIniVig)
                                    DiaF = VB.DateAndTime.Day(FPG.DtFimVig)
                                    MesInicio = VB.DateAndTime.Month(F_dIniPesq)
                                    MesFim = VB.DateAndTime.Month(F_dFimPesq)
                                Case 21
                                    DiaI = VB.DateAndTime.Day(DataFim)
                                    DiaF = VB.DateAndTime.Day(F_dFimPesq)
                                    MesInicio = VB.DateAndTime.Month(DataFim)
                                    MesFim = VB.DateAndTime.Month(F_dFimPesq)
                                Case 12
                                    DiaI = VB.DateAndTime.Day(F_dIniPesq)
                                    DiaF = VB.DateAndTime.Day(DataFimSusp)
                                    MesInicio = VB.DateAndTime.Month(F_dIniPesq)
                                    MesFim = VB.DateAndTime.Month(DataFimSusp)
                                Case 22
                                    DiaI = VB.DateAndTime.Day(DataFim)
                                    DiaF = VB.DateAndTime.Day(DataFimSusp)
                                    MesInicio = VB.DateAndTime.Month(DataFim)
                                    MesFim = VB.DateAndTime.Month(DataFimSusp)
                            End Select
                            NumDeslocMes = MesInicio - MesPesq
                            ' Suspension stamps only working-type cells. 0 and 4 (worked or
                            ' programmed vacation) become 5, and 3 and 7 become 6. Rest, holiday
                            ' and absence cells keep their codes.
                            If MesInicio <> MesFim Then
                                For Dt = DiaI To oDll.CR_fUltimoDiaMes(MesInicio, VB.DateAndTime.Year(F_dIniPesq))
                                    If M_iVetor(0, Dt) = 0 Or M_iVetor(0, Dt) = 4 Then
                                        M_iVetor(0, Dt) = 5
                                    End If
                                    ' Runs after the first test, but a cell just set to 5 cannot
                                    ' match 3 or 7, so each cell changes at most once per record.
                                    If M_iVetor(0, Dt) = 3 Or M_iVetor(0, Dt) = 7 Then
                                        M_iVetor(0, Dt) = 6
                                    End If
                                Next
                                For Dt = 1 To DiaF
                                    If M_iVetor(1, Dt) = 0 Or M_iVetor(1, Dt) = 4 Then
                                        M_iVetor(1, Dt) = 5
                                    End If
                                    If M_iVetor(1, Dt) = 3 Or M_iVetor(1, Dt) = 7 Then
                                        M_iVetor(1, Dt) = 6
                                    End If
                                Next
                            Else
                                ' As in the earlier passes, a single-month suspension uses row 0
                                ' for the search-start month and row 1 otherwise.
                                If MesPesq = MesInicio Then
                                    NumDeslocMes = 0
                                Else
                                    NumDeslocMes = 1
                                End If
                                For Dt = DiaI To DiaF
                                    If M_iVetor(NumDeslocMes, Dt) = 0 Or M_iVetor(NumDeslocMes, Dt) = 4 Then
                                        M_iVetor(NumDeslocMes, Dt) = 5
                                    End If
                                    If M_iVetor(NumDeslocMes, Dt) = 3 Or M_iVetor(NumDeslocMes, Dt) = 7 Then
                                        M_iVetor(NumDeslocMes, Dt) = 6
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                Ar.MoveNext()
                System.Windows.Forms.Application.DoEvents()
            Loop
            '
            ' Carrega Vetor
            '
14000:
            ' Final scan: 5 counts toward SuspDiasUteis and 6 toward SuspDiasCompensados. Cells
            ' stamped by several records are counted once here, while SuspDiasCorridos adds each
            ' record's NumDias.
            For Hi = 0 To 1
                For Hf = 1 To 31
                    If M_iVetor(Hi, Hf) = 5 Then
                        M_DJ.SuspDiasUteis = M_DJ.SuspDiasUteis + 1
                    End If
                    If M_iVetor(Hi, Hf) = 6 Then
                        M_DJ.SuspDiasCompensados = M_DJ.SuspDiasCompensados + 1
                    End If
                Next
            Next

        Catch ex As Exception
            ' Shows the failing stage through Erl() and returns -1. Counters already updated
            ' before the failure keep their partial values.
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace, "Identificação da Situação - Linha:  " & Erl(), MessageBoxButtons.OK, MessageBoxIcon.Error)
            M_f76GetSitPessoa = -1
        Finally
            ' Runs on every exit path and closes whichever recordset Ar last held, normally the
            ' suspension query.
            If Ar IsNot Nothing Then
                Ar.Close()
            End If
            ' M_iVetor is released here, so the grid exists only during this call; callers get
            ' results only through BRD, M_DJ, SIT.iRISit and the return value.
            Ar = Nothing
            ' 20030814
            M_iVetor = Nothing
        End Try

    End Function

End Module
