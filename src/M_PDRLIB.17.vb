' Queries absence, payroll-header and situation tables through the shared goCnxA connection and
' derives payroll values from them. It computes how many monthly bands an absence of stability
' type 9 covers, and where a twelve-band period ends once such an absence is skipped. It also
' finds whether later-competence sheets already exist for a person, builds a flag array of
' situations for the approved sheet type, and copies fixed-rubric values into RFIX and BRD. Dates
' are walked day by day or in month-long bands anchored on the starting date, with 15 days as the
' threshold for a band to count. Every function traps errors with On Error, reports them through
' M_fMsgErro and returns a sentinel (-1, an empty string or False) instead of raising.
Imports ADODB
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO
Imports CRAudit80
Imports CRLib80
Imports CRLibFAD80
Imports ZENLERIO.M_PdrLib
Imports CRSql80
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Text
Imports VBLibrary

Partial Module M_PdrLib

    ''' <summary>
    ''' Counts the month-long bands, anchored on pDataI's day of month, in which an overlapping
    ''' absence of stability type 9 covers at least 15 days, counting each absence record on its
    ''' own. It returns -1 on error, and with no matching record the result keeps its default of
    ''' zero.
    ''' </summary>
    Function M_f77NroAvosPerdSuspContr(ByVal pCodPessoa As Integer, ByVal pDataI As String, ByVal pDataF As String) As Short

        Dim xSql As New StringBuilder
        Dim TamFaixa, DtFaixaI As Short
        Dim rs As Recordset
        Dim dataDtF As Object = Nothing
        Dim dataP As Object = Nothing
        Dim dataAux As Object = Nothing
        Dim DtI As Object = Nothing
        Dim DtF As Object = Nothing

        On Error GoTo Trata_Erro

        xSql.Append("SELECT * FROM HIST_AFASTAMENTO, TIPO_AFASTAMENTO WHERE")
        xSql.Append(" hafCodPessoa=" & pCodPessoa)
        ' This is an overlap test: the absence starts on or before pDataF and returns on or after
        ' pDataI, so partly overlapping absences are included.
        xSql.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(pDataF, M_iClasseBD))
        xSql.Append(" AND hafDataRetorno >=" & oDll.CR_FormatData(pDataI, M_iClasseBD))
        xSql.Append(" AND hafTipoAfastamento = tafTipoAfastamento")
        xSql.Append(" AND tafIndEstabilidade = 9")

        rs = goCnxA.Execute(xSql.ToString)

        If Not rs.EOF Then
            DtFaixaI = 0
            Do While Not rs.EOF
                ' The absence start is clipped to pDataI so that bands before the requested period
                ' are not counted.
                If DateDiff6("d", pDataI, rs.Fields("hafDataInicioAfast").Value) < 0 Then
                    DtI = pDataI
                Else
                    DtI = rs.Fields("hafDataInicioAfast").Value
                End If
                DtF = rs.Fields("hafDataRetorno").Value
                dataDtF = DtI
                ' dataP becomes the band start, which is the monthly anniversary of pDataI on or
                ' before DtI, and one month fewer is added when DtI's day is smaller than
                ' pDataI's. Example: with pDataI 10/03, DtI 20/04 gives a band start of 10/04,
                ' while DtI 05/04 gives 10/03.
                If Day(CDate(pDataI)) <= Day(CDate(DtI)) Then
                    dataP = DateAdd("m", DateDiff("m", CDate(pDataI), CDate(DtI)), CDate(pDataI)).ToString("dd/MM/yyyy")
                Else
                    dataP = DateAdd("m", DateDiff("m", CDate(pDataI), DateAdd("m", -1, DtI)), CDate(pDataI)).ToString("dd/MM/yyyy")
                End If

                TamFaixa = 0
                Do While 1
                    ' Each pass handles one band, running from dataDtF to the day before the next
                    ' anniversary (dataAux) and clipped to the return date. The loop stops once
                    ' the band start passes DtF.
                    If DateDiff("d", dataDtF, DtF) < 0 Then Exit Do
                    TamFaixa = TamFaixa + 1
                    dataAux = DateAdd("d", -1, DateAdd("m", 1, dataP))
                    If DateDiff("d", dataAux, DtF) < 0 Then
                        dataAux = DtF
                    End If
                    ' In the first band, the absence must also start fewer than 15 days after the
                    ' band start. Example: pDataI 10/03 with an absence from 20/04 to 30/06 gives
                    ' three bands. 10/04–09/05 starts 10 days before the absence and covers 20
                    ' days, 10/05–09/06 covers 31 days, and 10/06–30/06 covers 21 days, so the
                    ' result is 3.
                    If TamFaixa = 1 Then
                        If DateDiff("d", dataP, dataDtF) < 15 _
                        AndAlso ((DateDiff("d", dataDtF, dataAux) + 1) >= 15) Then
                            DtFaixaI = DtFaixaI + 1
                        End If
                    Else
                        If ((DateDiff("d", dataDtF, dataAux) + 1)) >= 15 Then
                            DtFaixaI = DtFaixaI + 1
                        End If
                    End If
                    ' The next anchor is recomputed from pDataI plus whole months instead of
                    ' adding a month to dataP. This way a start on day 31 returns to day 31 after
                    ' a shorter month, e.g. 31/01 leads to 29/02 and then 31/03.
                    dataP = DateAdd("m", DateDiff("m", CDate(pDataI), CDate(dataP)) + 1, CDate(pDataI))
                    dataDtF = CDate(dataP).ToString("dd/MM/yyyy")
                Loop
                rs.MoveNext()
            Loop
            M_f77NroAvosPerdSuspContr = DtFaixaI
        End If

Trata_Saida:

        ' This runs on both the normal and the error path, and rs is still Nothing if the query
        ' itself failed.
        If rs IsNot Nothing Then
            rs.Close()
        End If
        rs = Nothing

        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, (Err.Description), , "Perda de Avos em Função de Suspensão de Contrato")
        M_f77NroAvosPerdSuspContr = -1
        Resume Trata_Saida
    End Function
    ''' <summary>
    ''' Returns the last day of a twelve-band period starting at pDataI, where bands spent in the
    ''' first stability-type-9 absence do not count. It builds a day table for pDataI..pDataF with
    ''' status 1 and marks absence days with status 2. It then counts bands with at least 15
    ''' status-1 days until the return from absence is reached, and adds full bands from there until
    ''' twelve are counted. It returns an empty string on error.
    ''' </summary>
    Function M_f77DeterFimPerAqs(ByVal pCodPessoa As Integer, ByVal pDataI As String, ByVal pDataF As String) As String
        Dim it, I, J As Short
        Dim nMesesAfast As Short
        Dim nrM As Integer
        Dim xSql As New StringBuilder
        Dim dataD As Object = Nothing
        Dim DtI As Object = Nothing
        Dim DtF As Object = Nothing
        Dim mes() As TD_AjustPA = New TD_AjustPA() {Nothing}
        Dim diaDtI As Short
        Dim PasseiData As Boolean
        Dim DtRetFim As String = ""
        Dim rs As Recordset

        On Error GoTo Trata_Erro

        M_f77DeterFimPerAqs = ""
        nrM = 0
        ' Preallocates 21×13×32 = 8736 zeroed day entries, with index 0 left empty as the
        ' predecessor of the first day. If the period and absence days need more entries than
        ' this, an index error occurs and the function returns an empty result.
        For I = 0 To 20
            For J = 0 To 12
                For it = 0 To 31
                    nrM = nrM + 1
                    ReDim Preserve mes(nrM)
                    mes(nrM).NrGeral = 0
                    mes(nrM).Ano = 0
                    mes(nrM).Mes = 0
                    mes(nrM).Dia = 0
                    mes(nrM).Data = ""
                    mes(nrM).status = 0
                Next it
            Next J
        Next I
        DtI = pDataI
        DtF = pDataF
        dataD = DtI
        nrM = 0
        Do While 1
            nrM = nrM + 1
            mes(nrM).NrGeral = nrM
            mes(nrM).Ano = Year(CDate(dataD))
            mes(nrM).Mes = Month(CDate(dataD))
            mes(nrM).Dia = Microsoft.VisualBasic.DateAndTime.Day(CDate(dataD))
            mes(nrM).Data = Format6(Format6(Microsoft.VisualBasic.DateAndTime.Day(CDate(dataD)), "0#") & "/" & Format6(Month(CDate(dataD)), "0#") & "/" & Year(CDate(dataD)), "dd/mm/yyyy")
            mes(nrM).status = 1
            ' The loop ends on a text comparison, so pDataF must match the text form the
            ' incremented date takes.
            If CStr(dataD) = CStr(DtF) Then
                Exit Do
            End If
            dataD = DateAdd6("d", 1, dataD)
        Loop

        xSql.Append("SELECT hafDataInicioAfast, hafDataRetorno FROM HIST_AFASTAMENTO, TIPO_AFASTAMENTO WHERE")
        xSql.Append(" hafCodPessoa=" & pCodPessoa)
        xSql.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(pDataF, M_iClasseBD))
        xSql.Append(" AND hafDataRetorno >=" & oDll.CR_FormatData(pDataI, M_iClasseBD))
        xSql.Append(" AND hafTipoAfastamento = tafTipoAfastamento")
        xSql.Append(" AND tafIndEstabilidade = 9")
        xSql.Append(" ORDER BY hafDataInicioAfast ASC")

        rs = goCnxA.Execute(xSql.ToString)

        ' Only the earliest matching absence is read, and later records are not used.
        If Not rs.EOF Then
            If DateDiff6("d", pDataI, rs.Fields("hafDataInicioAfast").Value) < 0 Then
                DtI = pDataI
            Else
                DtI = rs.Fields("hafDataInicioAfast").Value
            End If
            DtF = rs.Fields("hafDataRetorno").Value
            dataD = DtI
            Do While 1
                nrM = 0
                ' A linear search from the first entry re-marks a matching day as status 2. An
                ' absence day beyond the period is instead appended at the first empty entry.
                Do While True
                    nrM = nrM + 1
                    If mes(nrM).NrGeral = 0 Then
                        mes(nrM).NrGeral = nrM
                        mes(nrM).Ano = Year(CDate(dataD))
                        mes(nrM).Mes = Month(CDate(dataD))
                        mes(nrM).Dia = Microsoft.VisualBasic.DateAndTime.Day(CDate(dataD))
                        mes(nrM).Data = Format6(Format6(Microsoft.VisualBasic.DateAndTime.Day(CDate(dataD)), "0#") & "/" & Format6(Month(CDate(dataD)), "0#") & "/" & Year(CDate(dataD)), "dd/mm/yyyy")
                        mes(nrM).status = 2
                        Exit Do
                    Else
                        If CStr(dataD) = mes(nrM).Data Then
                            mes(nrM).status = 2
                            Exit Do
                        End If
                    End If
                Loop
                If CStr(dataD) = CStr(DtF) Then
                    Exit Do
                End If
                dataD = DateAdd6("d", 1, dataD)
            Loop
        End If
        DtI = pDataI
        DtF = DateAdd6("m", 1, DtI)
        DtF = DateAdd6("d", -1, DtF)
        nrM = 0
        diaDtI = 0
        nMesesAfast = 0
        PasseiData = False
        ' Walks bands from pDataI to one month minus a day, counting status-1 days. The scan stops
        ' at the first status-1 day that directly follows a status-2 day, or at the end of the
        ' filled table.
        Do While mes(nrM + 1).NrGeral <> 0
            Do
                nrM = nrM + 1
                If mes(nrM).NrGeral = 0 Then
                    Exit Do
                End If
                If mes(nrM).status = 1 Then
                    If mes(nrM - 1).status = 2 Then
                        PasseiData = True
                        Exit Do
                    Else
                        diaDtI = diaDtI + 1
                    End If
                End If
                If mes(nrM).Data = CStr(DtF) Then
                    Exit Do
                End If
            Loop
            If PasseiData = True Then
                Exit Do
            End If
            ' A band counts when at least 15 of its days lie outside the absence, and reaching 12
            ' counted bands ends the period at that band's last day. Example: for
            ' 01/01/2020–31/12/2020 with an absence from 01/03 to 30/04, January and February
            ' count, March and April have no status-1 days, and the scan stops on 01/05 with two
            ' bands counted.
            If diaDtI >= 15 Then
                nMesesAfast = nMesesAfast + 1
            End If
            diaDtI = 0
            If nMesesAfast = 12 Then
                DtRetFim = DtF
                Exit Do
            Else
                DtI = DateAdd6("d", 1, DtF)
                DtF = DateAdd6("m", 1, DtI)
                DtF = DateAdd6("d", -1, DtF)
            End If
        Loop

        If nMesesAfast < 12 Then
            ' Counting restarts either at the return day found by the scan or at the day after the
            ' last filled entry. The nrM adjustment makes mes(nrM - 1) the last filled entry in
            ' both exit cases of the scan.
            If PasseiData = True Then
                DtI = mes(nrM).Data
            Else
                If mes(nrM).NrGeral <> 0 Then nrM = nrM + 1
                DtI = mes(nrM - 1).Data
                DtI = DateAdd6("d", 1, DtI)
            End If
            DtF = DateAdd6("m", 1, DtI)
            DtF = DateAdd6("d", -1, DtF)
            dataD = DtI
            diaDtI = 0
            ' The remaining bands are counted without consulting the table, so every full band of
            ' 28 to 31 days counts and the result is the end of the (12 - counted)th band.
            ' Continuing the example, ten bands from 01/05/2020 end on 28/02/2021.
            For nrMes As Integer = 1 To 12 - nMesesAfast
                Do
                    diaDtI = diaDtI + 1
                    If dataD = CStr(DtF) Then
                        Exit Do
                    End If
                    dataD = DateAdd6("d", 1, dataD)
                Loop
                If diaDtI >= 15 Then
                    nMesesAfast = nMesesAfast + 1
                End If
                diaDtI = 0
                If nMesesAfast = 12 Then
                    Exit For
                Else
                    DtI = DateAdd6("d", 1, DtF)
                    DtF = DateAdd6("m", 1, DtI)
                    DtF = DateAdd6("d", -1, DtF)
                    dataD = DtI
                End If
            Next nrMes
            DtRetFim = DtF
        End If

        M_f77DeterFimPerAqs = DtRetFim

Trata_Saida:

        If rs IsNot Nothing Then
            rs.Close()
        End If
        rs = Nothing

        Exit Function
Trata_Erro:
        M_fMsgErro(Err.Number, (Err.Description), , "Determina Fim de Período Aquisitivo")
        M_f77DeterFimPerAqs = ""
        Resume Trata_Saida
        Resume
        Return M_f77DeterFimPerAqs
    End Function
    ''' <summary>
    ''' Checks whether the person already has payroll headers with a competence later than
    ''' FPG.Competencia, returning 1 if any exist, 0 if none and -1 on error. The ByRef arguments
    ''' receive one sheet type and competence. They also get flags showing whether a sheet with
    ''' tflIdFolha1 equal to 1 (pTpFolBenef) or with any other or null value (pTpFolDiver) was seen.
    ''' </summary>
    Function M_fFolhasFuturasJaCalculadas(ByVal pCodPessoa As Integer, ByRef pTipoFolha As String, ByRef pCompet As Integer, ByRef pTpFolBenef As Short, ByRef pTpFolDiver As Short) As Short
        Dim oFolha As New StringBuilder
        Dim rsFolha As Recordset
        Dim oCodPessoa, oTipoFolha, oFolhaNormal As Field
        Dim oCompet As Field
        Dim Benef, Diver As Short

        On Error GoTo Trata_Erro

        M_fFolhasFuturasJaCalculadas = 0
        M_fMsgErro(False)
        pTipoFolha = ""
        pCompet = 0
        oFolha.Append("SELECT fihCodPessoa, fihTipoFolhaSecund, fihDataCompet, tflIdFolha1  FROM FICHAFINANC_HEADER, TIPOFOLHA")
        oFolha.Append(" WHERE fihCodPessoa=" & pCodPessoa)
        oFolha.Append(" AND fihDataCompet > " & FPG.Competencia)
        oFolha.Append(" AND fihTipoFolhaSecund = tflCodFolha")

        rsFolha = goCnxA.Execute(oFolha.ToString)

        ' The Field objects are bound once, and ADO fields follow the current row, so they read
        ' each record as MoveNext advances.
        oCodPessoa = rsFolha.Fields(0)
        oTipoFolha = rsFolha.Fields(1)
        oCompet = rsFolha.Fields(2)
        oFolhaNormal = rsFolha.Fields(3)

        If Not rsFolha.EOF Then
            M_fFolhasFuturasJaCalculadas = 1
            Do While Not rsFolha.EOF
                ' A sheet whose tflIdFolha1 is null or not 1 always overwrites the reported type
                ' and competence, so the last such row in query order wins. A sheet with value 1
                ' is reported only while nothing has been reported yet.
                If IsDBNull(oFolhaNormal.Value) Then
                    Diver = 1
                    pTipoFolha = "" & oTipoFolha.Value
                    ' Prefixing "0" turns a null competence into 0 before the Integer conversion.
                    pCompet = 0 & oCompet.Value
                ElseIf oFolhaNormal.Value <> 1 Then
                    Diver = 1
                    pTipoFolha = "" & oTipoFolha.Value
                    pCompet = 0 & oCompet.Value
                ElseIf Trim(pTipoFolha) = "" Then
                    Benef = 1
                    pTipoFolha = "" & oTipoFolha.Value
                    pCompet = 0 & oCompet.Value
                End If

                rsFolha.MoveNext()
            Loop
        End If
        ' These assignments are skipped when an error occurs, so the flag arguments keep their
        ' incoming values.
        pTpFolBenef = Benef
        pTpFolDiver = Diver

Trata_Saida:

        If rsFolha IsNot Nothing Then
            rsFolha.Close()
        End If
        rsFolha = Nothing

        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, (Err.Description), , "Verif. Folhas Futuras")
        M_fFolhasFuturasJaCalculadas = -1
        Resume Trata_Saida
    End Function

    ''' <summary>
    ''' Rebuilds M_vSituacao indexed by situation code, sized to the highest code plus one, with
    ''' each existing code set to 0. Codes linked to sheet type FPG.CodFolhaApr for company '000'
    ''' are then set to -1. Returns True on success and False on error.
    ''' </summary>
    Function M_fCarregaSitFolha() As Boolean
        Dim rsSit As Recordset

        On Error GoTo Trata_Erro

        M_fMsgErro(False)

        M_fCarregaSitFolha = 0
        ReDim M_vSituacao(0)

        rsSit = goCnxA.Execute("SELECT Max(cadCodDetAssunto) AS MAXIMO FROM SITUACAO ")

        Dim Maximo As Integer
        If rsSit.EOF Then
            Maximo = 0
        Else
            ' An empty SITUACAO table yields a null MAX, which is treated as 0 so the array still
            ' has two entries.
            If IsDBNull(rsSit.Fields("MAXIMO").Value) Then
                Maximo = 0
            Else
                Maximo = rsSit.Fields("MAXIMO").Value
            End If
        End If

        ' ReDim without Preserve discards the previous contents, so the array reflects only this
        ' load.
        ReDim M_vSituacao(Maximo + 1)
        rsSit.Close()
        rsSit = Nothing

        rsSit = goCnxA.Execute("SELECT cadCodDetassunto FROM SITUACAO ORDER BY cadCodDetassunto ASC")

        Do While Not rsSit.EOF
            M_vSituacao(0 & rsSit.Fields("cadCodDetassunto").Value) = 0
            rsSit.MoveNext()
        Loop
        rsSit.Close()
        rsSit = Nothing

        ' Single quotes in the sheet code are doubled so that the value stays inside the SQL
        ' string literal.
        rsSit = goCnxA.Execute("SELECT tttTipoSituacao FROM TIPOFOLHA_SITUACAO" & " WHERE tttCodEmpresa='000'" & " AND tttTipoFolha='" & Replace(FPG.CodFolhaApr, "'", "''") & "' ORDER BY tttTipoSituacao ASC")

        Do While Not rsSit.EOF
            M_vSituacao(rsSit.Fields("tttTipoSituacao").Value) = -1
            rsSit.MoveNext()
        Loop

        M_fCarregaSitFolha = True

Trata_Saida:

        If rsSit IsNot Nothing Then
            rsSit.Close()
        End If
        rsSit = Nothing

        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, (Err.Description), , "Carga de Situação")
        Resume Trata_Saida
    End Function

    ''' <summary>
    ''' Loads the fixed-rubric entry that BRB(pRub).EndRfx points to into RFIX and BRD. An index of
    ''' -1 means no entry, and the function returns True without changing anything. Returns False on
    ''' error.
    ''' </summary>
    Function M_f76GetRFixa(ByVal pRub As Short) As Boolean
        Dim I As Short

        On Error GoTo Trata_Erro

        M_fMsgErro(False)
        M_f76GetRFixa = True
        If BRB(pRub).EndRfx = -1 Then Exit Function
        I = BRB(pRub).EndRfx

        RFIX.NroVezes = vRFix(I).rfR76
        RFIX.NroDesc = vRFix(I).rfR77
        BRD(76).Num = RFIX.NroVezes
        BRD(77).Num = RFIX.NroDesc
        ' BRD(132) and BRD(133) receive the rfDtDesc and rfDtPagto values only under CST0110 or
        ' CST0139 and are blanked otherwise, so dates from an earlier rubric are not left behind
        ' here.
        If M_CSTGLB = "CST0110" Or M_CSTGLB = "CST0139" Then
            BRD(132).Data = "" & vRFix(I).rfDtDesc
            BRD(133).Data = "" & vRFix(I).rfDtPagto
        Else
            BRD(132).Data = ""
            BRD(133).Data = ""
        End If
        ' With a zero or negative rfR76, the remaining RFIX fields keep whatever values they held
        ' before this call.
        If vRFix(I).rfR76 <= 0 Then Exit Function

        RFIX.Empresa = Trim(vRFix(I).rfEmp)
        RFIX.Filial = vRFix(I).rfFil
        RFIX.CodPess = vRFix(I).rfPes
        RFIX.Cargo = vRFix(I).rfCrg
        RFIX.Sindic = Trim(vRFix(I).rfSnd)
        RFIX.Lotacao = Trim(vRFix(I).rfLot)
        RFIX.Ordem = vRFix(I).rfOrd
        RFIX.DataIni = vRFix(I).rfDtI
        RFIX.Rubrica = pRub

Trata_Saida:
        Exit Function

Trata_Erro:
        M_fMsgErro(Err.Number, (Err.Description), , "Rubrica Fixa: " & pRub)
        M_f76GetRFixa = False
        GoTo Trata_Saida
    End Function

End Module
