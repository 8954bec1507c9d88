Option Strict Off
Option Explicit On

Imports ADODB
Imports CRLib80
Imports System.Text
Imports VBLibrary
Imports System.Windows.Forms

Partial Module M_PdrLib

#Region "Funções"

    ''' <summary>
    ''' Counts the calendar days that the current person's absence records of one given type cover
    ''' inside an inclusive date window, clipping each record to the window before counting.
    ''' Arguments are popped in the order type, end date, start date. Throughout this file, the
    ''' number passed to M_s76Pop matches the M_SArg member read next: 2 goes with Str, 0 with Data
    ''' and 1 with Num. On invalid input or a runtime error the function sets M_fMaqRTErro and
    ''' leaves its result at the default 0.
    ''' </summary>
    Function f0054() As Short
        On Error GoTo RotErro

        Dim lComando As New StringBuilder
        Dim rsql As ADODB.Recordset

        Dim ContDias As Double
        Dim vLDataInicioAfast As String
        Dim vLDataRetorno As String
        Dim vDataInicio As String
        Dim vDataFim As String
        Dim TipoConsulta As String

        M_fMsgErro(0, "", 0, "")

        ContDias = 0
        vLDataInicioAfast = ""
        vLDataRetorno = ""

        M_s76Pop(2)
        TipoConsulta = M_SArg.Str

        M_s76Pop(0)
        vDataFim = M_SArg.Data
        M_s76Pop(0)
        vDataInicio = M_SArg.Data

        If Not IsDate(vDataInicio) Then
            M_fMsgErro(22, "", 1, "Função: DiasAfastadosEspeciais")
            GoTo RotInvalida
        End If

        If Not IsDate(vDataFim) Then
            M_fMsgErro(22, "", 1, "Função: DiasAfastadosEspeciais")
            GoTo RotInvalida
        End If

        ' An end date before the start date is rejected, but equal dates are accepted and form a
        ' one-day window.
        If DateDiff("d", vDataInicio, vDataFim) < 0 Then
            M_fMsgErro(K0238_DataInvalidaAdmissao, "", 1, "Função: DiasAfastadosEspeciais")
            GoTo RotInvalida
        End If

        ' The filter keeps only records that overlap the window: each must start on or before the
        ' window end, and either have no return date or return on or after the window start.
        lComando.Append("SELECT hafDataInicioAfast, hafDataRetorno")
        lComando.Append(" FROM HIST_AFASTAMENTO")
        lComando.Append(" WHERE hafCodPessoa=" & PES.lCodPess)
        ' Single quotes in the type are doubled so the value stays inside its SQL string literal.
        lComando.Append(" AND hafTipoAfastamento = '" & Replace(TipoConsulta, "'", "''") & "'")
        lComando.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(vDataFim, M_iClasseBD))
        lComando.Append(" AND (hafDataRetorno is Null or hafDataRetorno >=" & oDll.CR_FormatData(vDataInicio, M_iClasseBD) & ")")
        lComando.Append(" ORDER BY hafDataInicioAfast ASC")

        rsql = goCnxA.Execute(lComando.ToString, , 0)
        ' The two Field objects are taken once; ADO fields reflect the current row, so after each
        ' MoveNext they return the new record's values.
        Dim RECordoInicio As Field = rsql.Fields(0)
        Dim RegistroFim As Field = rsql.Fields(1)

        ' When no record overlaps the window, the result is 0 and the loop is skipped.
        If rsql.EOF Then
            f0054 = 0
            GoTo RotSaida
        End If

        ' Records are summed independently, so a day covered by two overlapping records of the
        ' same type is counted once for each record.
        Do While Not rsql.EOF

            ' Se a data de inicio do afastamento for menor que a data de inicio da consulta,
            ' o afastamento deve considerar a data de inicio da consulta:
            If DateDiff("d", vDataInicio, RECordoInicio.Value) < 0 Then
                vLDataInicioAfast = vDataInicio
            Else
                vLDataInicioAfast = RECordoInicio.Value
            End If

            ' Se a data de fim do afastamento(retorno) for maior que a data de fim da consulta,
            ' o retorno deve considerar a data de fim da consulta:
            If IsDBNull(RegistroFim.Value) Then
                vLDataRetorno = vDataFim
            Else
                If DateDiff("d", RegistroFim.Value, vDataFim) < 0 Then
                    vLDataRetorno = vDataFim
                Else
                    vLDataRetorno = RegistroFim.Value
                End If
            End If

            ' One is added because both ends are inclusive. Example: window 01/03 to 31/03 and a
            ' record from 25/02 to 05/03 clip to 01/03 to 05/03, DateDiff gives 4, and 5 days are
            ' added.
            ContDias = ContDias + (DateDiff("d", vLDataInicioAfast, vLDataRetorno) + 1)

            rsql.MoveNext()
            ' Yields to the message loop on each row so the interface keeps responding during a
            ' long scan.
            Application.DoEvents()
        Loop

        ' A total above the Short range raises an overflow here, and the error path handles it.
        f0054 = CShort(ContDias)

RotSaida:

        ' The recordset is still Nothing when validation fails before the query runs, so it is
        ' closed only if it was opened.
        If Not rsql Is Nothing Then
            rsql.Close()
        End If
        rsql = Nothing

        Exit Function
RotErro:

        M_fMsgErro(Err.Number, Err.Description, 0, "Função: DiasAfastadosEspeciais")

        M_fMaqRTErro = True
        ' Resume clears the error state and still runs the shared cleanup, so the recordset is
        ' closed on the error path too.
        Resume RotSaida

RotInvalida:
        M_fMaqRTErro = True
        GoTo RotSaida
    End Function

#End Region


#Region "Comandos Specific"

    ''' <summary>
    ''' Pops eight arguments in the order text, date value, numeric value, identifier, change date,
    ''' sheet characteristic, sheet code and base date. It then inserts or updates one REM_LOG_DADOS
    ''' row keyed by person, competence, sheet code, sheet characteristic, validity start and
    ''' identifier. Each statement is written with markers and passed to oSql.CR_Traduz, and only
    ''' the generated CR_SQLGerado text is executed.
    ''' </summary>
    Sub c0055()
        'Salva valores de rubricas LOG

        On Error GoTo RotErro

        Dim lComando As New StringBuilder
        Dim rsql As ADODB.Recordset

        Dim vLAnoMes As Integer
        Dim vLDataInicioVigencia As Object
        Dim vLDataSist As String
        Dim vDataBase As String

        Dim vTexto As String
        Dim vValorNumerico As Double
        Dim vIdentificador As String
        Dim vValorData As String

        Dim vCodFolha As String
        Dim viCaracFolha As Short
        Dim vDataAlteracao As String

        M_fMsgErro(0, "", 0, "")

        'TENTA PEGAR OS CAMPOS

        M_s76Pop(2)
        vTexto = M_SArg.Str
        M_s76Pop(0)
        vValorData = M_SArg.Data
        M_s76Pop(1)
        vValorNumerico = M_SArg.Num
        M_s76Pop(2)
        vIdentificador = M_SArg.Str
        M_s76Pop(0)
        vDataAlteracao = M_SArg.Data
        M_s76Pop(1)
        viCaracFolha = M_SArg.Num
        M_s76Pop(2)
        vCodFolha = M_SArg.Str
        M_s76Pop(0)
        vDataBase = M_SArg.Data

        If Trim(vDataBase) <> "" Then
            If IsDate(vDataBase) Then
                vLDataSist = VB6Methods.Format6(vDataBase, "dd/mm/yyyy", 0, 0)
                ' Competence is the year followed by the two-digit month of the base date. For
                ' example, year Y and month 3 give Y followed by 03. With Option Strict Off, the
                ' concatenated string is converted implicitly to the Integer key.
                vLAnoMes = CStr(Year(vLDataSist)) & VB6Methods.Format6(Month(vLDataSist), "0#", 0, 0)
            Else
                M_fMsgErro(K0535_DataBaseInvalida, "", 1, "Comando: GravaDados")
                GoTo RotInvalida
            End If
        Else
            M_fMsgErro(K0535_DataBaseInvalida, "", 1, "Comando: GravaDados")
            GoTo RotInvalida
        End If

        ' A blank sheet code stops the command, because it is part of the row key.
        If Trim(vCodFolha) = "" Then
            M_fMsgErro(K0191_CodigoFolhaInvalido, "", 1, "Comando: GravaDados")
            GoTo RotInvalida
        End If

        If Trim(vDataAlteracao) <> "" Then
            If IsDate(vDataAlteracao) Then
                ' The change date is normalised to dd/mm/yyyy and used as the row's
                ' DataInicioVigencia key.
                vLDataInicioVigencia = VB6Methods.Format6(vDataAlteracao, "dd/mm/yyyy", 0, 0)
            Else
                M_fMsgErro(K0022_DataInvalida, "", 1, "Comando: GravaDados")
                GoTo RotInvalida
            End If
        Else
            M_fMsgErro(K0022_DataInvalida, "", 1, "Comando: GravaDados")
            GoTo RotInvalida
        End If

        If Trim(vIdentificador) = "" Then
            M_fMsgErro(K0024_CodigoInvalido, "", 1, "Comando: GravaDados")
            GoTo RotInvalida
        End If


        ' The date value is optional: a blank value is stored as NULL, but a non-blank value that
        ' is not a date stops the command.
        If Trim(vValorData) <> "" Then
            If IsDate(vValorData) Then
                vLDataSist = vValorData
            Else
                M_fMsgErro(K0022_DataInvalida, "", 1, "Comando: GravaDados")
                GoTo RotInvalida
            End If
        Else
            vLDataSist = ""
        End If

        lComando.Append("SELECT * FROM REM_LOG_DADOS")
        ' In these statements % wraps integers, $[ ] wraps strings, @ wraps dates and # wraps the
        ' decimal value; CR_Traduz turns this marked-up text into SQL for the connection.
        lComando.Append(" WHERE CodPessoa = %" & PES.lCodPess)
        lComando.Append(" AND Competencia = %" & vLAnoMes)
        lComando.Append(" AND CodFolha =$[" & vCodFolha & "]")
        lComando.Append(" AND CaracFolha = %" & CStr(viCaracFolha))
        lComando.Append(" AND DataInicioVigencia = @" & vLDataInicioVigencia)
        lComando.Append(" AND Identificador =$[" & UCase(vIdentificador) & "]")

        With oSql
            If .CR_Traduz(lComando.ToString, False) Then
                rsql = goCnxA.Execute(.CR_SQLGerado, , 0)
            Else
                ' When translation fails, the error message and the generated text are reported
                ' together, and the command ends without touching the table.
                M_fMsgErro(K1019_ErroNoBancoDados, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 0, "Comando: GravaDados")
                GoTo RotSaida
            End If
        End With

        ' The same builder is cleared and reused for the write statement, so the lookup text must
        ' not leak into it.
        lComando.Clear()

        ' An empty lookup means no row exists for this key, so a new row is inserted; otherwise
        ' only the three value columns of the existing row are overwritten.
        If rsql.EOF Then

            lComando.Append("INSERT INTO REM_LOG_DADOS(")
            lComando.Append("CodPessoa,")
            lComando.Append("Competencia,")
            lComando.Append("CodFolha,")
            lComando.Append("CaracFolha,")
            lComando.Append("DataInicioVigencia,")
            lComando.Append("Identificador,")
            lComando.Append("ValorNumerico,")
            lComando.Append("ValorTexto,")
            lComando.Append("ValorData)")
            lComando.Append(" VALUES (")
            lComando.Append("%" & PES.lCodPess & ",")
            lComando.Append("%" & vLAnoMes & ",")
            lComando.Append("$[" & vCodFolha & "],")
            lComando.Append("%" & CStr(viCaracFolha) & ",")
            lComando.Append("@" & vLDataInicioVigencia & ",")
            lComando.Append("$[" & vIdentificador & "],")
            lComando.Append("#" & CStr(vValorNumerico) & ",")
            lComando.Append("$[" & vTexto & "],")
            ' An empty date value is written as a literal NULL instead of a date marker.
            If Trim(vLDataSist) = "" Then
                lComando.Append("NULL)")
            Else
                lComando.Append("@" & vLDataSist & ")")
            End If

        Else

            ' The key columns are left unchanged, and the WHERE clause repeats the lookup's
            ' conditions so that only the row found is updated.
            lComando.Append("UPDATE REM_LOG_DADOS SET ")
            lComando.Append("ValorNumerico = #" & CStr(vValorNumerico) & ",")
            lComando.Append("ValorTexto =$[" & vTexto & "],")
            If vLDataSist = "" Then
                lComando.Append("ValorData = NULL")
            Else
                lComando.Append("ValorData = @" & vLDataSist)
            End If

            lComando.Append(" WHERE CodPessoa = %" & PES.lCodPess)
            lComando.Append(" AND Competencia = %" & vLAnoMes)
            lComando.Append(" AND CodFolha =$[" & vCodFolha & "]")
            lComando.Append(" AND CaracFolha = %" & CStr(viCaracFolha))
            lComando.Append(" AND DataInicioVigencia = @" & vLDataInicioVigencia)
            lComando.Append(" AND Identificador =$[" & UCase(vIdentificador) & "]")
        End If
        With oSql
            If .CR_Traduz(lComando.ToString, False) Then
                ' The write is executed without keeping a recordset; rsql still holds the lookup
                ' result, and the cleanup closes it.
                goCnxA.Execute(.CR_SQLGerado)
            Else
                M_fMsgErro(K1019_ErroNoBancoDados, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 0, "Comando: GravaDados")
                GoTo RotSaida
            End If
        End With
RotSaida:

        If Not rsql Is Nothing Then
            rsql.Close()
        End If
        rsql = Nothing
        Exit Sub

RotErro:

        M_fMsgErro(Err.Number, Err.Description, 0, "Comando: GravaDados")

        M_fMaqRTErro = True
        Resume RotSaida

RotInvalida:
        ' Validation failures set M_fMaqRTErro and then share the normal cleanup path.
        M_fMaqRTErro = True
        GoTo RotSaida
    End Sub

    ''' <summary>
    ''' Reads back a row written by c0055 and copies its values into BVR slots. It pops three slot
    ''' indexes (text, date and numeric) followed by the same key arguments c0055 uses. Unlike
    ''' c0055, validation failures here report the message and exit without setting M_fMaqRTErro.
    ''' </summary>
    Sub c0056()
        'Comando que busca valores de rubricas no LOG

        On Error GoTo RotErro

        Dim lComando As New StringBuilder
        Dim rsql As ADODB.Recordset

        Dim vLAnoMes As Integer

        Dim vLDataInicioVigencia As Object
        Dim vDataSist As String
        Dim vDataBase As String

        Dim vCodFolha As String
        Dim viCaracFolha As Short
        Dim vDataAlteracao As String


        Dim vIdTexto As String
        Dim vIdValorData As String
        Dim vIdValorNumerico As String

        Dim vIdentificador As String

        M_fMsgErro(0, "", 0, "")

        'TENTA PEGAR OS CAMPOS

        M_s76Pop(1)
        vIdTexto = M_SArg.Num
        M_s76Pop(1)
        vIdValorData = M_SArg.Num
        M_s76Pop(1)
        vIdValorNumerico = M_SArg.Num
        M_s76Pop(2)
        vIdentificador = M_SArg.Str
        M_s76Pop(0)
        vDataAlteracao = M_SArg.Data
        M_s76Pop(1)
        viCaracFolha = M_SArg.Num
        M_s76Pop(2)
        vCodFolha = M_SArg.Str
        M_s76Pop(0)
        vDataBase = M_SArg.Data

        If Trim(vDataBase) <> "" Then
            If IsDate(vDataBase) Then
                vDataSist = VB6Methods.Format6(vDataBase, "dd/mm/yyyy", 0, 0)
                ' Competence is built exactly as in c0055, so a read matches a write made with the
                ' same base date.
                vLAnoMes = CStr(Year(vDataSist)) & VB6Methods.Format6(Month(vDataSist), "0#", 0, 0)
            Else
                M_fMsgErro(K0535_DataBaseInvalida, "", 1, "Comando: BuscaDados")
                GoTo RotSaida
            End If
        Else
            M_fMsgErro(K0535_DataBaseInvalida, "", 1, "Comando: BuscaDados")
            GoTo RotSaida
        End If

        If Trim(vCodFolha) = "" Then
            M_fMsgErro(K0191_CodigoFolhaInvalido, "", 1, "Comando: BuscaDados")
            GoTo RotSaida
        End If

        If Trim(vDataAlteracao) <> "" Then
            If IsDate(vDataAlteracao) Then
                vLDataInicioVigencia = VB6Methods.Format6(vDataAlteracao, "dd/mm/yyyy", 0, 0)
            Else
                M_fMsgErro(K0022_DataInvalida, "", 1, "Comando: BuscaDados")
                GoTo RotSaida
            End If
        Else
            M_fMsgErro(K0022_DataInvalida, "", 1, "Comando: BuscaDados")
            GoTo RotSaida
        End If

        If Trim(vIdentificador) = "" Then
            M_fMsgErro(K0024_CodigoInvalido, "", 1, "Comando: BuscaDados")
            GoTo RotSaida
        End If

        ' Each requested output slot is cleared before the lookup, so when no row is found the
        ' caller sees 0 or empty values rather than values left from an earlier call.
        If Trim(vIdValorNumerico) <> "" Then
            BVR(CInt(vIdValorNumerico)).Num = 0
        End If

        If Trim(vIdValorData) <> "" Then
            BVR(CInt(vIdValorData)).Data = ""
        End If

        If Trim(vIdTexto) <> "" Then
            BVR(CInt(vIdTexto)).Str = ""
        End If


        ' The key filter is the same as c0055's lookup, including the upper-cased identifier.
        lComando.Append("SELECT * FROM REM_LOG_DADOS")
        lComando.Append(" WHERE CodPessoa = %" & PES.lCodPess)
        lComando.Append(" AND Competencia = %" & vLAnoMes)
        lComando.Append(" AND CodFolha =$[" & vCodFolha & "]")
        lComando.Append(" AND CaracFolha = %" & CStr(viCaracFolha))
        lComando.Append(" AND DataInicioVigencia = @" & vLDataInicioVigencia)
        lComando.Append(" AND Identificador =$[" & UCase(vIdentificador) & "]")


        With oSql
            If .CR_Traduz(lComando.ToString, False) Then
                rsql = goCnxA.Execute(.CR_SQLGerado, , 0)
            Else
                M_fMsgErro(K1019_ErroNoBancoDados, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 0, "Comando: BuscaDados")
                GoTo RotSaida
            End If
        End With


        ' Only the first matching row is read; when nothing matches, the slots keep the cleared
        ' values set above.
        If Not rsql.EOF Then

            If Trim(vIdValorNumerico) <> "" Then
                ' The stored number goes through oDll.CR_fFormataValor before it is placed in the
                ' numeric slot.
                BVR(CInt(vIdValorNumerico)).Num = oDll.CR_fFormataValor(rsql.Fields("ValorNumerico").Value)
            End If

            If Trim(vIdValorData) <> "" Then
                ' The stored date is concatenated to an empty string before formatting to
                ' dd/mm/yyyy.
                BVR(CInt(vIdValorData)).Data = VB6Methods.Format6(("" & rsql.Fields("ValorData").Value), "dd/mm/yyyy", 0, 0)
            End If

            If Trim(vIdTexto) <> "" Then
                BVR(CInt(vIdTexto)).Str = "" & (rsql.Fields("ValorTexto").Value)
            End If


        End If

RotSaida:


        If Not rsql Is Nothing Then
            rsql.Close()
        End If
        rsql = Nothing
        Exit Sub

RotErro:

        M_fMsgErro(Err.Number, Err.Description, 0, "Comando: BuscaDados")

        M_fMaqRTErro = True
        Resume RotSaida

    End Sub

    ''' <summary>
    ''' Pops three slot indexes and then two dates, checks both dates and clears the three slots.
    ''' When M_CSTGLB is "CST0007", it reads HIST_SALARIO_GRADE twice for the current person. The
    ''' newest record whose change date falls between the two dates fills the Num slot at viIdAux
    ''' and the Str slot at vIdCondicao. The newest record dated before the first date gives its
    ''' change date to the Data slot at vIdTipoAlteracao. For any other M_CSTGLB value the slots
    ''' stay cleared.
    ''' </summary>
    Sub c0058()
        On Error GoTo RotErro

        Dim lComando As New StringBuilder

        Dim vIdTipoAlteracao As String
        Dim vIdCondicao As String
        Dim viIdAux As Short

        Dim vIdDataAlt As String
        Dim vIdDataSist As String

        Dim rsql As ADODB.Recordset

        M_fMsgErro(0, "", 0, "")

        M_s76Pop(1)
        vIdTipoAlteracao = M_SArg.Num

        M_s76Pop(1)
        vIdCondicao = M_SArg.Num

        M_s76Pop(1)
        viIdAux = M_SArg.Num

        M_s76Pop(0)
        vIdDataSist = M_SArg.Data

        M_s76Pop(0)
        vIdDataAlt = M_SArg.Data

        'Verifica se a data foi digitada corretamente
        If Trim(vIdDataAlt) <> "" Then
            If Not IsDate(vIdDataAlt) Then
                M_fMsgErro(K0535_DataBaseInvalida, "", 1, "Comando: BuscaGrade")
                GoTo RotSaida
            End If
        Else
            M_fMsgErro(K0535_DataBaseInvalida, "", 1, "Comando: BuscaGrade")
            GoTo RotSaida
        End If

        'Verifica se a data foi digitada corretamente
        If Trim(vIdDataSist) <> "" Then
            If Not IsDate(vIdDataSist) Then
                M_fMsgErro(K0022_DataInvalida, "", 1, "Comando: BuscaGrade")
                GoTo RotSaida
            End If
        Else
            M_fMsgErro(K0022_DataInvalida, "", 1, "Comando: BuscaGrade")
            GoTo RotSaida
        End If

        ' The slots are cleared before any query, so a missing or null column leaves 0 or an empty
        ' string in place.
        BVR(CInt(viIdAux)).Num = 0
        BVR(CInt(vIdCondicao)).Str = ""
        BVR(CInt(vIdTipoAlteracao)).Data = ""

        If M_CSTGLB = "CST0007" Then

            ' Both ends of the date range are inclusive, and the descending order puts the most
            ' recent change first; a first date later than the second returns no rows.
            lComando.Append("SELECT * FROM HIST_SALARIO_GRADE")
            lComando.Append(" WHERE hsgCodPessoa = %" & PES.lCodPess)
            lComando.Append(" AND hsgDataAlteracao >= @" & vIdDataAlt)
            lComando.Append(" AND hsgDataAlteracao <= @" & vIdDataSist)
            lComando.Append(" ORDER BY hsgDataAlteracao DESC")

            With oSql
                If .CR_Traduz(lComando.ToString, False) Then
                    rsql = goCnxA.Execute(.CR_SQLGerado, , 0)
                Else
                    M_fMsgErro(K1019_ErroNoBancoDados, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 0, "Comando: BuscaGrade")
                    GoTo RotSaida
                End If
            End With


            ' Only the newest row is used, and each column is copied only when it is not null.
            If Not rsql.EOF Then
                If Not IsDBNull(rsql.Fields("hsgTipoAlteracao").Value) Then
                    BVR(CInt(viIdAux)).Num = oDll.CR_fFormataValor(rsql.Fields("hsgTipoAlteracao").Value)
                End If

                If Not IsDBNull(rsql.Fields("hsgCondicao").Value) Then
                    BVR(CInt(vIdCondicao)).Str = oDll.CR_fFormataValor(rsql.Fields("hsgCondicao").Value)
                End If

            End If

            ' The first recordset is closed and released here so that rsql can hold the second
            ' query; the cleanup then closes only the second one.
            rsql.Close()
            rsql = Nothing

            lComando.Clear()
            lComando.Append("SELECT * FROM HIST_SALARIO_GRADE")
            lComando.Append(" WHERE hsgCodPessoa = %" & PES.lCodPess)
            ' The strict less-than excludes the first date itself, so this finds the latest change
            ' made before the range starts.
            lComando.Append(" AND hsgDataAlteracao < @" & vIdDataAlt)
            lComando.Append(" ORDER BY hsgDataAlteracao DESC")

            With oSql
                If .CR_Traduz(lComando.ToString, False) Then
                    rsql = goCnxA.Execute(.CR_SQLGerado, , 0)
                Else
                    M_fMsgErro(K1019_ErroNoBancoDados, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 0, "Comando: BuscaGrade")
                    GoTo RotSaida
                End If
            End With

            If Not rsql.EOF Then
                If Not IsDBNull(rsql.Fields("hsgDataAlteracao").Value) Then
                    ' The change date is assigned as returned by the database, without the
                    ' dd/mm/yyyy formatting used in c0056.
                    BVR(CInt(vIdTipoAlteracao)).Data = rsql.Fields("hsgDataAlteracao").Value
                End If
            End If

        End If

RotSaida:

        ' On early exits before any query, or for other M_CSTGLB values, rsql was never assigned,
        ' so it is closed only if it exists.
        If Not rsql Is Nothing Then
            rsql.Close()
        End If

        rsql = Nothing
        Exit Sub

RotErro:
        M_fMsgErro(Err.Number, Err.Description, 0, "Comando: BuscaGrade")
        M_fMaqRTErro = True
        Resume RotSaida

    End Sub

#End Region

End Module
