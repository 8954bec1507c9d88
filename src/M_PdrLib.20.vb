' Module-wide state (database connection, parameter structures, error record, workday totals and a
' two-row day grid) is shared by the routines below and must be set by callers before use.
' M_f76GetJornada builds the day grid and workday counts for the window F_dIniPesq to F_dFimPesq
' from a schedule calendar and a branch calendar. It then works out a second window from stored
' closing-day parameters and counts rest days inside it. M_fMsgErro writes the outcome into Erro,
' either clearing it or recording an error. M_fLimpaFichaFinanc deletes the financial detail,
' header and benefit rows for one person and the current FPG competence and folha keys.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Module M_PdrLib

    Public oDll As CRLib80.CRBiblioteca
    Public goCnxA As ADODB.Connection
    Public PES As TD_ParamPessoaPDR
    Public Erro As TD_ErroPDR
    Public FPG As TD_ParamCalculo
    Public M_DJ As TD_JornadaPDR

    Public M_iClasseBD As Short

    ''' <summary>
    ''' Row 0 holds the days of the month F_dIniPesq falls in and row 1 the days of the next month,
    ''' indexed by day 1 to 31. Values: -1 outside the window, 0 plain day, 1 rest, 2 holiday, 3
    ''' type-3 occurrence, 7 type-5 occurrence. The array is never ReDim'd here, so callers must
    ''' allocate it with bounds of at least (1, 31).
    ''' </summary>
    Public M_iVetor(,) As Short
    Public M_dDtIniVig As Date
    Public F_dIniPesq As Date
    Public F_dFimPesq As Date
    ''' <summary>
    ''' Once True, the parameter queries are skipped and M_DiaFechaApurFaltas and M_PeriodoPonto
    ''' keep the values read on the first call.
    ''' </summary>
    Public M_BuscaPerApurFaltas As Boolean
    ''' <summary>
    ''' A value of 0 means the ponto window is taken directly from FPG.DtIniVigOrig and
    ''' FPG.DtFimVigOrig. Any other value is used as the closing day of the month.
    ''' </summary>
    Public M_DiaFechaApurFaltas As Short
    ''' <summary>
    ''' Any nonzero value moves the ponto window back one month.
    ''' </summary>
    Public M_PeriodoPonto As Short

    Public Function M_f76GetJornada(ByVal pHorar As String) As Boolean

        Const P_pfw_CurInstruction = "M_PdrLib.bas.M_f76GetJornada"

        Dim pilha As New Stack(Of Int32)

#If Not TRAPALERRO = 1 Then

        On Error GoTo ADONET_ErrHandler

#End If

        Dim rs As ADODB.Recordset

        Dim rsParam As ADODB.Recordset

        Dim iMesIniPeriodo As Short
        Dim iSubScript1 As Short
        Dim iSubscript2 As Short
        Dim iMesCalEve As Short
        Dim iRetorno As Short

        Dim sSQL As New System.Text.StringBuilder()

        Dim dDtIniPeriodo As Date
        Dim dDtFimPeriodo As Date

        iRetorno = M_fMsgErro(0)

        ' The result stays False unless control reaches RetornoPeriodoPonto_M_f76GetJornada after
        ' both windows have been processed.
        M_f76GetJornada = False

        ' The grid is reset on every call, so days outside the current window read -1 and not
        ' values left from an earlier call.
        For iSubScript1 = 0 To 1
            For iSubscript2 = 1 To 31
                M_iVetor(iSubScript1, iSubscript2) = -1
            Next iSubscript2
        Next iSubScript1

        ' Rows are chosen by comparing a date's month with this start month. Any date in a
        ' different month goes to row 1, because only two rows exist.
        iMesIniPeriodo = Month(F_dIniPesq)

        ' This is an inclusive day count. For example, 15 Jan to 14 Feb gives 30 + 1 = 31, and
        ' each rest or holiday row found below takes one off.
        M_DJ.TrabPadrao = CShort(VBLibrary.VB6VariantMethods.DateDiff6("d", F_dIniPesq, F_dFimPesq, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
        M_DJ.JorCompVtVr = 0
        M_DJ.RepPadrao = 0
        M_DJ.FeriadosPadrao = 0
        M_DJ.DiasNuloPadrao = 0

        iMesCalEve = Month(F_dFimPesq)

        '01 - Pega qt Dias Uteis Admissao ao fim periodo
        For iSubscript2 = CInt(Day(F_dIniPesq)) To CInt(If((iMesCalEve - iMesIniPeriodo) = 0, Day(F_dFimPesq), oDll.CR_fUltimoDiaMes(iMesIniPeriodo, Year(F_dIniPesq))))
            M_iVetor(0, iSubscript2) = 0
        Next iSubscript2

        If (iMesCalEve - iMesIniPeriodo) <> 0 Then
            For iSubscript2 = 1 To CInt(Day(F_dFimPesq))
                M_iVetor(1, iSubscript2) = 0
            Next iSubscript2
        End If

        ' Calendar rows are reached through the schedule's company and group, limited to the
        ' company mapped in EMPRESA_DESCRITOR for FPG.CodEmpresa. Single quotes in the string
        ' values are doubled before they are embedded.
        sSQL.Append("SELECT HC.TipoOcorrencia,HC.Dia ")
        sSQL.Append(" FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
        sSQL.Append(" WHERE HC.CodEmpresa=H.CodEmpresa")
        sSQL.Append(" AND HC.CodGrupo=H.CodGrupo")
        sSQL.Append(" AND HC.CodEmpresa=dcrCodEmpHorar")
        sSQL.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        sSQL.Append(" AND H.CodHorario='" & Replace(pHorar, "'", "''") & "'")
        sSQL.Append(" AND HC.Dia BETWEEN " & oDll.CR_FormatData(F_dIniPesq, M_iClasseBD))
        sSQL.Append(" AND " & oDll.CR_FormatData(F_dFimPesq, M_iClasseBD))
        sSQL.Append(" ORDER BY HC.Dia ASC")

        rs = goCnxA.Execute(sSQL.ToString, , 0)
        ' The field objects are fetched once and read again on each pass; their values follow the
        ' current row as MoveNext advances.
        Dim T1 = rs.Fields(0)
        Dim T2 = rs.Fields(1)

        Do While Not rs.EOF

            ' Types 1, 2 and 4 each add a rest day and remove a working day; 2 and 4 also count as
            ' holidays. Type 1 is marked 1 in the grid, and types 2 and 4 are marked 2. Types 3
            ' and 5 change their own counters and the grid but leave TrabPadrao alone. Any other
            ' type leaves the day at 0.
            If T1.Value = 1 Or T1.Value = 2 Or T1.Value = 4 Then
                If T1.Value = 1 Then
                    If (Month(T2.Value) - iMesIniPeriodo) <> 0 Then
                        M_iVetor(1, Day(T2.Value)) = 1
                    Else
                        M_iVetor(0, Day(T2.Value)) = 1
                    End If
                Else
                    If (Month(T2.Value) - iMesIniPeriodo) <> 0 Then
                        M_iVetor(1, Day(T2.Value)) = 2
                    Else
                        M_iVetor(0, Day(T2.Value)) = 2
                    End If
                End If
                M_DJ.RepPadrao += 1
                M_DJ.TrabPadrao -= 1
                If T1.Value = 2 Or T1.Value = 4 Then
                    M_DJ.FeriadosPadrao += 1
                End If
            End If

            If T1.Value = 3 Then
                M_DJ.JorCompVtVr += 1
                If (Month(T2.Value) - iMesIniPeriodo) <> 0 Then
                    M_iVetor(1, Day(T2.Value)) = 3
                Else
                    M_iVetor(0, Day(T2.Value)) = 3
                End If
            End If

            If T1.Value = 5 Then
                M_DJ.DiasNuloPadrao += 1
                If (Month(T2.Value) - iMesIniPeriodo) <> 0 Then
                    M_iVetor(1, Day(T2.Value)) = 7
                Else
                    M_iVetor(0, Day(T2.Value)) = 7
                End If
            End If

            rs.MoveNext()
            ' The window keeps processing messages while rows are read.
            System.Windows.Forms.Application.DoEvents()

        Loop


        sSQL.Clear()
        ' Branch calendar for PES.iNroFilial. Type 2 rows overwrite the grid with 2 and again add
        ' a rest day and a holiday, so a date listed in both calendars is counted once per
        ' calendar.
        sSQL.Append("select TipoOcorrencia, Dia from FILIAL_CALENDARIO")
        sSQL.Append(" where CodEmpresa = '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        sSQL.Append(" and NroFilial = " & CStr(PES.iNroFilial))
        sSQL.Append(" AND Dia BETWEEN " & oDll.CR_FormatData(F_dIniPesq, M_iClasseBD))
        sSQL.Append(" AND " & oDll.CR_FormatData(F_dFimPesq, M_iClasseBD))

        rs.Close()
        rs = goCnxA.Execute(sSQL.ToString, , 0)
        Dim F1 = rs.Fields(0)
        Dim F2 = rs.Fields(1)

        If Not rs.EOF Then
            While Not rs.EOF
                If F1.Value = 2 Then
                    If (Month(F2.Value) - iMesIniPeriodo) <> 0 Then
                        M_iVetor(1, Day(F2.Value)) = 2
                    Else
                        M_iVetor(0, Day(F2.Value)) = 2
                    End If
                    M_DJ.RepPadrao += 1
                    M_DJ.TrabPadrao -= 1
                    M_DJ.FeriadosPadrao += 1
                ElseIf F1.Value = 3 Then
                    M_DJ.JorCompVtVr += 1
                    If (Month(F2.Value) - iMesIniPeriodo) <> 0 Then
                        M_iVetor(1, Day(F2.Value)) = 3
                    Else
                        M_iVetor(0, Day(F2.Value)) = 3
                    End If
                End If
                rs.MoveNext()
            End While
        End If

        ' The stack acts as a return address. Value 1 is pushed before jumping to the ponto block,
        ' whose final Select pops it and jumps back to the success label. If the stack is empty
        ' there, error 3 is raised.
        pilha.Push(1)

        GoTo BuscaPeriodoPonto_M_f76GetJornada

RetornoPeriodoPonto_M_f76GetJornada:

        M_f76GetJornada = True

' Both paths end here: success falls through, and errors arrive by Resume. Only recordsets that
' are still open are closed.
LError_M_f76GetJornada:

        If Not rs Is Nothing AndAlso (rs.State And ObjectStateEnum.adStateOpen) <> 0 Then rs.Close()
        rs = Nothing
        If Not rsParam Is Nothing AndAlso (rsParam.State And ObjectStateEnum.adStateOpen) <> 0 Then rsParam.Close()
        rsParam = Nothing

        Exit Function

ADONET_ErrHandler:

        ' Records the error number, text and location in Erro. This handler is active only when
        ' TRAPALERRO is not 1.
        iRetorno = M_fMsgErro(Err.Number, Err.Description, 0, "Busca Jornada de Trabalho")

        M_f76GetJornada = False

        Resume LError_M_f76GetJornada

BuscaPeriodoPonto_M_f76GetJornada:

        If M_BuscaPerApurFaltas = False Then

            ' If M_f77ExisteColunaTabela returns False, both parameters are set to 0 and no
            ' parameter query runs.
            If M_f77ExisteColunaTabela("CPA_PARAMETRO", "*") Then

                sSQL.Clear()
                ' Codes 3 and 35 are read under CodEmpresa '000'. A missing row, a null or
                ' non-numeric Valor, or 0 all give 0; otherwise Val is converted with CShort, so
                ' "20" gives 20.
                sSQL.Append("SELECT * FROM CPA_PARAMETRO")
                sSQL.Append(" WHERE CodEmpresa = '000'")
                sSQL.Append(" AND Codigo = " & 3)

                rsParam = goCnxA.Execute(sSQL.ToString, , 0)

                If Not rsParam.EOF Then
                    If IsDBNull(rsParam.Fields("Valor").Value) = True Then
                        M_DiaFechaApurFaltas = 0
                    Else
                        If VBLibrary.VB6Methods.IsNumeric6(rsParam.Fields("Valor").Value) = False Then
                            M_DiaFechaApurFaltas = 0
                        Else
                            If Val(rsParam.Fields("Valor").Value) <> 0 Then
                                M_DiaFechaApurFaltas = CShort(Val(rsParam.Fields("Valor").Value))
                            Else
                                M_DiaFechaApurFaltas = 0
                            End If
                        End If
                    End If
                Else
                    M_DiaFechaApurFaltas = 0
                End If

                sSQL.Clear()
                sSQL.Append("SELECT * FROM CPA_PARAMETRO")
                sSQL.Append(" WHERE CodEmpresa = '000'")
                sSQL.Append(" AND Codigo = " & 35)

                ' The first parameter recordset is closed before the variable is reused for code
                ' 35.
                rsParam.Close()
                rsParam = goCnxA.Execute(sSQL.ToString, , 0)

                If Not rsParam.EOF Then
                    If IsDBNull(rsParam.Fields("Valor").Value) = True Then
                        M_PeriodoPonto = 0
                    Else
                        If VBLibrary.VB6Methods.IsNumeric6(rsParam.Fields("Valor").Value) = False Then
                            M_PeriodoPonto = 0
                        Else
                            If Val(rsParam.Fields("Valor").Value) <> 0 Then
                                M_PeriodoPonto = CShort(Val(rsParam.Fields("Valor").Value))
                            Else
                                M_PeriodoPonto = 0
                            End If
                        End If
                    End If
                Else
                    M_PeriodoPonto = 0
                End If
            Else
                M_DiaFechaApurFaltas = 0
                M_PeriodoPonto = 0
            End If

            M_BuscaPerApurFaltas = True

        End If

        If M_DiaFechaApurFaltas = 0 Then
            dDtIniPeriodo = CDate(FPG.DtIniVigOrig)
            dDtFimPeriodo = CDate(FPG.DtFimVigOrig)
        Else
            ' The date is built from year, month and day, with the day limited to the last day of that month.
            dDtFimPeriodo = DateSerial(Year(CDate(FPG.DtFimVigOrig)), Month(CDate(FPG.DtFimVigOrig)), Math.Min(CInt(M_DiaFechaApurFaltas), Date.DaysInMonth(Year(CDate(FPG.DtFimVigOrig)), Month(CDate(FPG.DtFimVigOrig)))))
            ' The start is the end date moved back one month, plus 1 + closing day - Day(end).
            ' With a closing day of 20 in Feb 2023, the end is 20 Feb and the start is 20 Jan + 1
            ' = 21 Jan. With a closing day of 31 in Feb 2023, the end is clamped to 28 Feb and the
            ' start is 28 Jan + 4 = 1 Feb.
            dDtIniPeriodo = VBLibrary.VB6VariantMethods.DateAdd6("d", 1 + M_DiaFechaApurFaltas - Day(dDtFimPeriodo), VBLibrary.VB6VariantMethods.DateAdd6("m", -1, dDtFimPeriodo))
        End If

        If M_PeriodoPonto <> 0 Then
            'Voltando 01 mês
            dDtIniPeriodo = VBLibrary.VB6VariantMethods.DateAdd6("m", -1, dDtIniPeriodo)
            ' Both ends move together, so 21 Jan to 20 Feb becomes 21 Dec to 20 Jan. DateAdd
            ' clamps a day that does not exist in the earlier month to that month's last day.
            dDtFimPeriodo = VBLibrary.VB6VariantMethods.DateAdd6("m", -1, dDtFimPeriodo)
        End If

        ' This uses the same inclusive count as TrabPadrao but over the ponto window. Only the two
        ' PerPonto counters change from here on, and the grid is not touched.
        M_DJ.TrabPadraoPerPonto = CShort(VBLibrary.VB6VariantMethods.DateDiff6("d", dDtIniPeriodo, dDtFimPeriodo, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
        M_DJ.RepPadraoPerPonto = 0


        sSQL.Clear()
        sSQL.Append("SELECT HC.TipoOcorrencia,HC.Dia ")
        sSQL.Append(" FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
        sSQL.Append(" WHERE HC.CodEmpresa=H.CodEmpresa")
        sSQL.Append(" AND HC.CodGrupo=H.CodGrupo")
        sSQL.Append(" AND HC.CodEmpresa=dcrCodEmpHorar")
        sSQL.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        sSQL.Append(" AND H.CodHorario='" & Replace(pHorar, "'", "''") & "'")
        sSQL.Append(" AND HC.Dia BETWEEN " & oDll.CR_FormatData(dDtIniPeriodo, M_iClasseBD))
        sSQL.Append(" AND " & oDll.CR_FormatData(dDtFimPeriodo, M_iClasseBD))
        sSQL.Append(" ORDER BY HC.Dia ASC")

        rs.Close()
        rs = goCnxA.Execute(sSQL.ToString, , 0)
        Dim H1 = rs.Fields(0)

        Do While Not rs.EOF
            ' Only types 1, 2 and 4 count as rest in this window; types 3 and 5 are ignored.
            If H1.Value = 1 Or H1.Value = 2 Or H1.Value = 4 Then
                M_DJ.RepPadraoPerPonto += 1
                M_DJ.TrabPadraoPerPonto -= 1
            End If
            rs.MoveNext()
            System.Windows.Forms.Application.DoEvents()
        Loop

        sSQL.Clear()
        sSQL.Append("select * from FILIAL_CALENDARIO")
        sSQL.Append(" where CodEmpresa = '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        sSQL.Append(" and NroFilial = " & CStr(PES.iNroFilial))
        sSQL.Append(" AND Dia BETWEEN " & oDll.CR_FormatData(dDtIniPeriodo, M_iClasseBD))
        sSQL.Append(" AND " & oDll.CR_FormatData(dDtFimPeriodo, M_iClasseBD))
        ' Only branch holidays of type 2 are returned, and each one removes a working day from the
        ' ponto window.
        sSQL.Append(" AND TipoOcorrencia=2")

        rs.Close()
        rs = goCnxA.Execute(sSQL.ToString, , 0)

        If Not rs.EOF Then
            While Not rs.EOF
                M_DJ.RepPadraoPerPonto += 1
                M_DJ.TrabPadraoPerPonto -= 1
                rs.MoveNext()
                System.Windows.Forms.Application.DoEvents()
            End While
        End If

        If pilha.Count = 0 Then Err.Raise(3, , , , )

        Select Case pilha.Pop

            Case 1

                GoTo RetornoPeriodoPonto_M_f76GetJornada

        End Select

    End Function

    ''' <summary>
    ''' A pNro of 0 clears Erro.Status; any other value sets it. Every field is overwritten on each
    ''' call, so a reset also blanks the description and location. The function always returns 0,
    ''' typed as Object because it has no As clause.
    ''' </summary>
    Public Function M_fMsgErro(Optional ByVal pNro As Integer = 0, Optional ByVal pMsg As String = "", Optional ByVal pTipo As CRLib80.crEnumTipoErro = 0, Optional ByVal pOnde As String = "")

        If pNro = 0 Then
            Erro.Status = False
        Else
            Erro.Status = True
        End If

        Erro.Codigo = pNro
        Erro.Descricao = pMsg
        Erro.OndeOcorreu = pOnde
        Erro.Tipo = pTipo

        M_fMsgErro = 0

    End Function

    ''' <summary>
    ''' Rows are matched on person, FPG.Competencia, FPG.CodFolha, M_dDtIniVig and FPG.FolhaComplem.
    ''' Detail and benefit tables also match FPG.CodFolhaApr; the header delete does not use it.
    ''' Returns True only if every statement ran without error.
    ''' </summary>
    Public Function M_fLimpaFichaFinanc(ByVal pCodPessoa As Object, ByVal pTpOper As Short) As Boolean

        Const P_pfw_CurInstruction = "M_PdrLib.bas.M_fLimpaFichaFinanc"

#If Not TRAPALERRO = 1 Then

        On Error GoTo ErrHandler_M_fLimpaFichaFinanc

#End If

        Dim lComando As New System.Text.StringBuilder()
        Dim lComando1 As New System.Text.StringBuilder()

        Dim linha1 As String
        Dim iRetorno As Short

        lComando.Append("DELETE FROM FICHAFINANC_DETALHE")
        ' pCodPessoa, FPG.Competencia and FPG.FolhaComplem are added without quotes, so their text
        ' must already be valid SQL literals.
        lComando.Append(" WHERE finCodPessoa=" & pCodPessoa)
        lComando.Append(" AND finDataCompet=" & FPG.Competencia)
        lComando.Append(" AND finTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
        lComando.Append(" AND finTipoFolha='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
        lComando.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        lComando.Append(" AND finCaracFolha=" & FPG.FolhaComplem)

        linha1 = lComando.ToString

        ' Each delete runs on its own. If one fails, the handler returns False and the later
        ' deletes do not run, but the earlier ones have already been executed.
        goCnxA.Execute(linha1)


        lComando.Clear()

        lComando.Append(" DELETE FROM FICHAFINANC_HEADER ")
        lComando.Append(" WHERE fihCodPessoa=" & pCodPessoa)
        lComando.Append(" AND fihDataCompet=" & FPG.Competencia)
        lComando.Append(" AND fihTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
        lComando.Append(" AND fihDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        lComando.Append(" AND fihCaracFolha=" & FPG.FolhaComplem)

        linha1 = lComando.ToString

        goCnxA.Execute(linha1)


        lComando.Clear()


        ' The cheque table is cleared only when M_CSTGLB equals "CST0002" and pTpOper is 1.
        If M_CSTGLB = "CST0002" Then

            If pTpOper = 1 Then

                lComando1.Clear()

                lComando1.Append("DELETE FROM CST_LIQUIDO_CHEQUE ")
                lComando1.Append(" WHERE clcCodPessoa=" & pCodPessoa)
                lComando1.Append(" AND clcDataCompet=" & FPG.Competencia)
                lComando1.Append(" AND clcTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
                lComando1.Append(" AND clcDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
                lComando1.Append(" AND clcCaracFolha=" & FPG.FolhaComplem)

                linha1 = lComando1.ToString

                goCnxA.Execute(linha1)

                lComando1.Clear()

            End If


        End If

        ' lComando was cleared after the header delete, so this statement starts from an empty
        ' builder.
        lComando.Append("DELETE FROM FICHAFINANC_DETALHE_BENEF")
        lComando.Append(" WHERE finCodPessoa=" & pCodPessoa)
        lComando.Append(" AND finDataCompet=" & FPG.Competencia)
        lComando.Append(" AND finTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
        lComando.Append(" AND finTipoFolha='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
        lComando.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        lComando.Append(" AND finCaracFolha=" & FPG.FolhaComplem)

        linha1 = lComando.ToString

        goCnxA.Execute(linha1)


        lComando.Clear()

        lComando.Append(" DELETE FROM FICHAFINANC_DETALHE_BENEF_CORE")
        lComando.Append(" WHERE finCodPessoa=" & pCodPessoa)
        lComando.Append(" AND finDataCompet=" & FPG.Competencia)
        lComando.Append(" AND finTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
        lComando.Append(" AND finTipoFolha='" & Replace(FPG.CodFolhaApr, "'", "''") & "'")
        lComando.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        lComando.Append(" AND finCaracFolha=" & FPG.FolhaComplem)

        linha1 = lComando.ToString

        goCnxA.Execute(linha1)


        lComando.Clear()

        M_fLimpaFichaFinanc = True
        Exit Function

ErrHandler_M_fLimpaFichaFinanc:

        ' The failure is recorded in Erro under the label for this routine before False is
        ' returned.
        iRetorno = M_fMsgErro(Err.Number, Err.Description, 0, "Limpeza da Ficha Financeira")

        M_fLimpaFichaFinanc = False
        Exit Function

    End Function

End Module
