' Implements formula functions that read their arguments through M_s76Pop into the shared M_SArg,
' query the database over goCnxA, and return counts, flags or parameter text for the current
' person in PES and company in FPG. Each function pops its arguments in a fixed order, validates
' them, builds SQL in a StringBuilder, executes it, reads the first row or loops the recordset,
' and closes the recordset at TrataSaida. Failures are reported through M_fMsgErro and raise the
' shared M_fMaqRTErro flag, and the label taken decides the returned value.
' M_f76DiasValeTransporte takes its inputs as parameters instead and signals failure by returning
' -1.
Option Strict Off
Option Explicit On

Imports System.Text
Imports VBLibrary

Partial Module M_PdrLib
	
	'FUNÇĂO DESENVOLVIDA PARA MIGRAÇÂO DO PDR
	' ATRAVÉS DO ARQUIVO FOL80.DBF
    Public Function f0082() As Short

        ' Any runtime error jumps to TrataErro, which logs it, raises M_fMaqRTErro and resumes at
        ' TrataSaida so the recordset is closed; the result stays whatever was assigned, zero if
        ' nothing was.
        On Error GoTo TrataErro

        Dim vSql As New StringBuilder()
        Dim iRet As Short

        iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")

        Dim iCont As Short
        Dim rs As ADODB.Recordset

        Dim vDataLocalRef As String
        Dim vDataDe, vDataAte As String

        Dim iCompetencia As Integer
        Dim vData As Object = Nothing

        Dim vTipoApur, vDataFimEscala As Short
        Dim vListaDias() As Date
        Dim rsEscala As ADODB.Field
        Dim rsSit1 As ADODB.Field
        Dim rsSit2 As ADODB.Field

        ' Argument 1 is read as a number before argument 0 is read as a date; each pop overwrites
        ' M_SArg, so each value is copied out right after its pop.
        M_s76Pop(1)
        vTipoApur = M_SArg.Num

        M_s76Pop(0)
        vData = M_SArg.Data

        ' A non-date argument logs validation error 22 and returns zero through TrataErro0 with
        ' the error flag set.
        If Not IsDate(vData) Then
            iRet = M_fMsgErro(22, "", CRLib80.crEnumTipoErro.crErroValidacao, "Função: BuscaDiasEscala")
            GoTo TrataErro0
        Else
            vDataLocalRef = VB6Methods.Format6(vData, "dd/mm/yyyy", 0, 0)
        End If

        ' Competence is the year followed by the two-digit month as an integer, e.g. 15/03/2024
        ' gives 202403.
        iCompetencia = CInt(Year(vDataLocalRef) & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0))

        ' Data Início e Final para Apuraçăo diferente de Mensal
        vDataDe = "01" & "/" & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0) & "/" & Year(vDataLocalRef)
        ' By default the period is the whole month of the reference date, e.g. 01/03/2024 to
        ' 31/03/2024, with CR_fUltimoDiaMes supplying the last day.
        vDataAte = oDll.CR_fUltimoDiaMes(Month(vDataLocalRef), Year(vDataLocalRef)) & "/" & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0) & "/" & Year(vDataLocalRef)

        ' Consultar tabela Parâmetro(ID = 3) para obter o dia de fechamento para o mês anterior
        If vTipoApur = 1 Then
            ' When vTipoApur is 1, parameter 3 of company '000' supplies the closing day; a
            ' missing row, null, non-numeric or zero value all leave it at 0.
            rs = goCnxA.Execute("SELECT Valor FROM CPA_PARAMETRO WHERE CodEmpresa = '000' AND Codigo = 3")

            If Not rs.EOF Then
                If IsDBNull(rs.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Not IsNumeric(rs.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Val(rs.Fields("Valor").Value) <> 0 Then
                    M_DiaFechaApurFaltas = Val(rs.Fields("Valor").Value)
                Else
                    M_DiaFechaApurFaltas = 0
                End If

            Else
                M_DiaFechaApurFaltas = 0
            End If

            ' Conforme o Parâmetro, a escala vai começar a ser obtida no
            ' primeiro dia do mês atual e ir até o dia de fechamento do
            ' mês anterior, para Pessoas Admitidas no mês da apuração
            If M_DiaFechaApurFaltas = 0 Then
                ' Closing day 0 keeps the full calendar month of the reference date.
                vDataDe = "01" & "/" & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0) & "/" & Year(vDataLocalRef)
                vDataAte = oDll.CR_fUltimoDiaMes(Month(vDataLocalRef), Year(vDataLocalRef)) & "/" & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0) & "/" & Year(vDataLocalRef)
            Else
                ' The end is the closing day in the month of FPG.DtFimVigOrig, clamped to that
                ' month's length, so closing day 31 in February 2023 becomes 28/02/2023.
                vDataAte = CDate(VB6Methods.Format6(VB6Methods.Format6(Math.Min(M_DiaFechaApurFaltas, DateTime.DaysInMonth(Year(FPG.DtFimVigOrig), Month(FPG.DtFimVigOrig))), "0#", 0, 0) + "/" & VB6Methods.Format6(Month(FPG.DtFimVigOrig), "0#", 0, 0) & "/" & Year(FPG.DtFimVigOrig), Nothing, 0, 0))
                ' The start is the day after the closing day one month earlier: end 20/03/2024
                ' with closing 20 steps back to 20/02/2024 and adds 1+20-20=1, giving 21/02/2024;
                ' for the clamped case, 28/01/2023 plus 1+31-28=4 gives 01/02/2023.
                vDataDe = DateAdd("d", 1 + M_DiaFechaApurFaltas - Day(vDataAte), DateAdd("m", -1, vDataAte))
            End If

        End If

        ' iCont counts the scheduled days and is later lowered for each one covered by a situation
        ' row.
        iCont = 0

        vSql.Append("select DataEscalada from CPA_ESCALA_DETALHE, CPA_PESSOA")
        vSql.Append(" Where CPA_PESSOA.Cracha = CPA_ESCALA_DETALHE.Cracha")
        vSql.Append(" and CPA_PESSOA.CodPessoa = " & PES.lCodPess)
        ' With vTipoApur 1 the scale rows are filtered by competence only, so the computed date
        ' range affects only the situation query; other modes filter by the date range.
        If vTipoApur = 1 Then
            vSql.Append(" and CPA_ESCALA_DETALHE.Competencia = " & iCompetencia)
        Else
            vSql.Append(" and CPA_ESCALA_DETALHE.DataEscalada >= " & oDll.CR_FormatData(vDataDe, M_iClasseBD))
            vSql.Append(" and CPA_ESCALA_DETALHE.DataEscalada <= " & oDll.CR_FormatData(vDataAte, M_iClasseBD))
        End If

        rs = goCnxA.Execute(vSql.ToString())
        ' The Field is taken once and read after each MoveNext, since an ADO Field exposes the
        ' value of the current record.
        rsEscala = rs.Fields(0)

        ' The array starts with one slot and vDataFimEscala at -1, so the first row lands at index
        ' 0 and the array grows by one per row.
        ReDim vListaDias(0)

        vDataFimEscala = -1
        If rs.EOF = False Then
            Do While Not rs.EOF
                iCont = iCont + 1
                vDataFimEscala = vDataFimEscala + 1
                ReDim Preserve vListaDias(vDataFimEscala)
                vListaDias(vDataFimEscala) = rsEscala.Value
                rs.MoveNext()
            Loop
        End If

        ' Without scheduled days the situation query is skipped and zero is returned.
        If iCont > 0 Then

            vSql.Clear()
            vSql.Append("SELECT sitDataInicio, sitDataFim FROM SITUACAO_PESSOA WHERE")
            vSql.Append(" sitCodPessoa=" & PES.lCodPess)
            ' Situation codes '1' and '3' are excluded; the other rows kept are those overlapping
            ' the period, including open-ended ones with a null end date.
            vSql.Append(" AND (sitCodSituacao <> '1' AND sitCodSituacao <> '3')")
            vSql.Append(" AND sitDataInicio <= " & oDll.CR_FormatData(vDataAte, M_iClasseBD))
            vSql.Append(" AND (sitDataFim >=" & oDll.CR_FormatData(vDataDe, M_iClasseBD))
            vSql.Append(" OR sitDataFim is Null)")
            vSql.Append(" ORDER BY sitDataInicio ASC")

            ' The scale recordset is closed before rs is reused for the situation query.
            rs.Close()
            rs = Nothing
            rs = goCnxA.Execute(vSql.ToString())

            rsSit1 = rs.Fields(0)
            rsSit2 = rs.Fields(1)

            If rs.EOF = False Then
                Do While Not rs.EOF
                    ' vDataFimEscala is reused as the array index; for each situation row, every
                    ' scheduled day inside its interval, or on or after its start when the end is
                    ' null, lowers the count by one, once per matching row.
                    For vDataFimEscala = 0 To UBound(vListaDias)

                        If Not IsDBNull(rsSit2.Value) Then

                            If (vListaDias(vDataFimEscala) >= rsSit1.Value) And (vListaDias(vDataFimEscala) <= rsSit2.Value) Then

                                iCont = iCont - 1

                            End If

                        Else

                            If vListaDias(vDataFimEscala) >= rsSit1.Value Then
                                iCont = iCont - 1
                            End If

                        End If

                    Next

                    rs.MoveNext()

                Loop
            End If
        End If

        ' E.g. 22 scheduled days with one leave covering 5 of them returns 17.
        f0082 = iCont

TrataSaida:

        ' rs is still Nothing on the TrataErro0 path because no query ran, hence the check before
        ' closing.
        If Not rs Is Nothing Then rs.Close()

        rs = Nothing

        Exit Function

TrataErro:

        iRet = M_fMsgErro(Err().Number, Err().Description, CRLib80.crEnumTipoErro.crErroSistema, "Função: BuscaDiasEscala")
        M_fMaqRTErro = True
        Resume TrataSaida

TrataErro0:

        ' The validation message was already logged, so this path only sets the result and the
        ' flag.
        f0082 = 0
        M_fMaqRTErro = True
        GoTo TrataSaida

    End Function

    'FUNÇĂO DESENVOLVIDA PARA MIGRAÇÂO DO PDR
	' ATRAVÉS DO ARQUIVO FOL80.DBF
    Public Function f0082BKP() As Short

        On Error GoTo TrataErro

        Dim vSql As New StringBuilder
        Dim iRet As Short

        ' F0082() - Busca Const "QtDiasEscala"

        iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")

        Dim rs As ADODB.Recordset
        Dim vData As Object = Nothing

        Dim iCompetencia As Integer
        Dim vTipoApur As Short

        Dim vDataLocalRef As String
        Dim vDataDe, vDataAte As String

        ' Pops the same two arguments in the same order as f0082, but applies no closing-day
        ' parameter and no situation deductions: the result is the plain count of scheduled rows.
        M_s76Pop(1)
        vTipoApur = M_SArg.Num

        M_s76Pop(0)
        vData = M_SArg.Data

        If Not IsDate(vData) Then
            iRet = M_fMsgErro(22, "", CRLib80.crEnumTipoErro.crErroValidacao, "Função: BuscaDiasEscala")
            GoTo TrataErro0
        Else
            vDataLocalRef = VB6Methods.Format6(vData, "dd/mm/yyyy", 0, 0)
        End If

        iCompetencia = CInt(Year(vDataLocalRef) & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0))

        ' Data Início e Final para Apuraçăo diferente de Mensal
        vDataDe = "01" & "/" & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0) & "/" & Year(vDataLocalRef)
        vDataAte = oDll.CR_fUltimoDiaMes(Month(vDataLocalRef), Year(vDataLocalRef)) & "/" & VB6Methods.Format6(Month(vDataLocalRef), "0#", 0, 0) & "/" & Year(vDataLocalRef)

        vSql.Append("select count(CodPessoa) as total from CPA_ESCALA_DETALHE, CPA_PESSOA")
        vSql.Append(" Where CPA_PESSOA.Cracha = CPA_ESCALA_DETALHE.Cracha")
        vSql.Append(" and CPA_PESSOA.CodPessoa = " & PES.lCodPess)
        If vTipoApur = 1 Then
            vSql.Append(" and CPA_ESCALA_DETALHE.Competencia = " & iCompetencia)
        Else
            vSql.Append(" and CPA_ESCALA_DETALHE.DataEscalada >= " & oDll.CR_FormatData(vDataDe, M_iClasseBD))
            vSql.Append(" and CPA_ESCALA_DETALHE.DataEscalada <= " & oDll.CR_FormatData(vDataAte, M_iClasseBD))
        End If

        'Executa o script no SQL Server

        rs = goCnxA.Execute(vSql.ToString())
        If Not rs.EOF Then
            ' CShort limits the total to the Short range; a larger count raises an error handled
            ' at TrataErro.
            f0082BKP = CShort(rs.Fields("total").Value)
        End If

TrataSaida:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function

TrataErro:
        iRet = M_fMsgErro(Err().Number, Err().Description, CRLib80.crEnumTipoErro.crErroSistema, "Função: BuscaDiasEscala")
        M_fMaqRTErro = True
        Resume TrataSaida

' This path does not assign the result, so the function's default of zero is returned.
TrataErro0:
        M_fMaqRTErro = True
        GoTo TrataSaida
    End Function

    'FUNÇĂO DESENVOLVIDA PARA MIGRAÇÂO DO PDR
	' ATRAVÉS DO ARQUIVO FOL80.DBF
    Public Function f0085() As Double
        ' F0085() - Verifica se há Adiantamento de Férias
        ' Param: Data de opçăo para o adiantamento
        On Error GoTo TrataErro

        Dim rs As ADODB.Recordset
        Dim vSql As New StringBuilder
        Dim iCompetencia As Integer
        Dim vData As Object = Nothing
        Dim iRet As Short

        iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")

        ' Only argument 0 is popped, as the reference date.
        M_s76Pop(0)
        vData = M_SArg.Data

        If Not IsDate(vData) Then
            iRet = M_fMsgErro(22, "", CRLib80.crEnumTipoErro.crErroValidacao, "Função: TemAdtoFerias")
            GoTo TrataErro0
        End If

        ' Competence is built as yyyymm, e.g. 05/07/2024 gives 202407; Right keeps the last two
        ' characters so the month is zero-padded.
        iCompetencia = CInt(Year(vData) & Right("0" & Month(vData), 2))

        vSql.Append("SELECT prfInicPerAquisitivo ")
        vSql.Append(" FROM PROGRAMACAO_FERIAS")
        vSql.Append(" WHERE prfCodPessoa = " & PES.lCodPess)
        ' Only programmings with the salary advance flagged and a vacation competence equal to the
        ' reference month count.
        vSql.Append(" AND prfAdtoSalario = 1")
        vSql.Append(" AND prfCompetFerias = " & iCompetencia)
        vSql.Append(" ORDER BY prfInicPerAquisitivo DESC")

        'Executa o script no SQL Server    
        rs = goCnxA.Execute(vSql.ToString)

        ' Returns 1 if at least one such row exists, otherwise 0; the ordering does not change the
        ' result.
        f0085 = 0
        If Not rs.EOF Then
            f0085 = 1
        End If

TrataSaida:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function

TrataErro:
        iRet = M_fMsgErro(Err().Number, Err().Description, CRLib80.crEnumTipoErro.crErroSistema, "Função: TemAdtoFerias")
        M_fMaqRTErro = True
        Resume TrataSaida

TrataErro0:
        ' Invalid dates return zero with the error flag set.
        f0085 = 0
        M_fMaqRTErro = True
        GoTo TrataSaida
    End Function

    'FUNÇĂO DESENVOLVIDA PARA MIGRAÇÂO DO PDR
	' ATRAVÉS DO ARQUIVO FOL80.DBF
    Public Function f0088() As Double
        ' F0088() - Verifica se há adto de férias quando é início ou véspera de férias
        ' Param: Data de opçăo para o adiantamento
        On Error GoTo TrataErro

        Dim rs As ADODB.Recordset

        Dim rsPerAquisitivo As ADODB.Field
        Dim rsFerIniUsoFerias As ADODB.Field
        Dim rsAdtoCompetIniDesc As ADODB.Field
        Dim rsAdtoNroParcelas As ADODB.Field

        Dim vSql As New StringBuilder
        Dim iCompetencia As Integer
        Dim vData As Object = Nothing
        Dim iRet As Short

        iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")

        M_s76Pop(0)
        vData = M_SArg.Data

        If Not IsDate(vData) Then
            iRet = M_fMsgErro(22, "", CRLib80.crEnumTipoErro.crErroValidacao, "Função: TemDescontoAdtoFerias")
            GoTo TrataErro0
        End If

        ' Same yyyymm competence as in f0085, compared below against each programming's discount
        ' range.
        iCompetencia = CInt(Year(vData) & Right("0" & Month(vData), 2))

        vSql.Append("SELECT prfInicPerAquisitivo, prfInicUsofruicao, prfAdtoCompetIniDesc, prfAdtoNroParcelasDesc ")
        vSql.Append(" FROM PROGRAMACAO_FERIAS")
        vSql.Append(" WHERE prfCodPessoa = " & PES.lCodPess)
        vSql.Append(" AND prfAdtoSalario = 1")
        ' All advance programmings of the person are read, newest acquisition period first, and
        ' each is tested against the reference competence.
        vSql.Append(" ORDER BY prfInicPerAquisitivo DESC")

        'Executa o script no SQL Server    
        rs = goCnxA.Execute(vSql.ToString)
        ' Fields are bound once and follow the cursor as the loop calls MoveNext.
        rsPerAquisitivo = rs.Fields(0)
        rsFerIniUsoFerias = rs.Fields(1)
        rsAdtoCompetIniDesc = rs.Fields(2)
        rsAdtoNroParcelas = rs.Fields(3)

        f0088 = 0

        ' :: 07/10/2005
        Dim vSomaCompetFerias As Integer
        Dim vSomaUsoFerias As Integer = 0

        Do While Not rs.EOF
            vSomaUsoFerias = 0
            ' The start competence comes from prfAdtoCompetIniDesc; prefixing 0 and assigning to
            ' an Integer converts it, so 202411 stays 202411.
            If Not IsDBNull(rsAdtoCompetIniDesc.Value) Then
                vSomaUsoFerias = 0 & rsAdtoCompetIniDesc.Value
            End If

            ' When that column is null or zero, the month in which vacation use starts becomes the
            ' start competence.
            If vSomaUsoFerias = 0 Then
                vSomaUsoFerias = 0 & Year(rsFerIniUsoFerias.Value) & Right("0" & Month(rsFerIniUsoFerias.Value), 2)
            End If

            ' DateSerial rolls month overflow into the next year: start 202411 with 3 installments
            ' gives DateSerial(2024, 14, 1), i.e. 01/02/2025, so the exclusive end competence is
            ' 202502.
            Dim vDataFimDesc As Date = DateSerial(vSomaUsoFerias \ 100, (vSomaUsoFerias Mod 100) + Val(rsAdtoNroParcelas.Value), 1)
            vSomaCompetFerias = Year(vDataFimDesc) * 100 + Month(vDataFimDesc)

            ' The reference matches if it lies in the range from start up to but not including the
            ' end; in the example 202411, 202412 and 202501 match. The first matching row ends the
            ' loop, returning 1 when its installment count is positive.
            If (iCompetencia >= vSomaUsoFerias And iCompetencia < vSomaCompetFerias) Then
                If Not (rsAdtoNroParcelas.Value > 0) Then Exit Do
                f0088 = 1
                Exit Do
            End If
            rs.MoveNext()
        Loop

TrataSaida:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function

TrataErro:
        iRet = M_fMsgErro(Err().Number, Err().Description, CRLib80.crEnumTipoErro.crErroSistema, "Função: TemDescontoAdtoFerias")
        M_fMaqRTErro = True
        Resume TrataSaida

TrataErro0:
        ' Invalid dates return zero with the error flag set.
        f0088 = 0
        M_fMaqRTErro = True
        GoTo TrataSaida
    End Function

    'FUNÇĂO DESENVOLVIDA PARA MIGRAÇÂO DO PDR
	' ATRAVÉS DO ARQUIVO FOL80.DBF
    Public Function f0089() As String
        'F0089() - Busca Parametro Sindicato

        On Error GoTo TrataErro

        Dim Rs As ADODB.Recordset
        Dim vSql As New StringBuilder
        Dim vCodEmpresa As String
        Dim iCodParam As Integer
        Dim iRet As Integer

        iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")

        ' Argument 1 is the parameter code and argument 2 is the code compared with
        ' spgCodSindicato, stored in vCodEmpresa.
        M_s76Pop(1)
        iCodParam = M_SArg.Num

        M_s76Pop(2)
        vCodEmpresa = M_SArg.Str

        iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")

        ' Single quotes in the code are doubled so the value stays inside the SQL string literal.
        vSql.Append("SELECT spgParametro FROM SINDICATO_PARAM_GERAIS WHERE spgCodSindicato = '" & Replace(vCodEmpresa, "'", "''") & "' AND spgCodParam = " & iCodParam)

        'Executa o script no SQL Server
        Rs = goCnxA.Execute(vSql.ToString())

        If Rs.EOF Then
            f0089 = ""
        Else
            ' Concatenating with an empty string turns a null value into an empty string.
            f0089 = "" & Rs.Fields("spgParametro").Value
        End If

TrataSaida:

        If Not Rs Is Nothing Then

            Rs.Close()

        End If

        Rs = Nothing

        Exit Function

TrataErro:

        ' On error the result is an empty string, the same as when no row is found.
        f0089 = ""
        iRet = M_fMsgErro(Err().Number, Err().Description, CRLib80.crEnumTipoErro.crErroSistema, "Busca Parâmetro Sindicato")
        M_fMaqRTErro = True
        Resume TrataSaida

    End Function

    Public Function M_f76DiasValeTransporte(ByVal pCodHorar As String, ByVal pDtInicio As String, ByVal pDtFim As String) As Short
        'F0076() - Cálculo dos dias para pagamento do vale transporte
        '':: CODIGO ORIGINAL PORT.

        On Error GoTo TrataErro

        Dim vSql As New StringBuilder
        Dim Rs As ADODB.Recordset
        Dim iRet As Short
        ' Starts at zero so invalid dates return 0, logged but without setting M_fMaqRTErro.
        M_f76DiasValeTransporte = 0
        iRet = M_fMsgErro(0, "", CRLib80.crEnumTipoErro.crErroSistema, "")

        If Not IsDate(pDtInicio) Then
            iRet = M_fMsgErro(22, "", CRLib80.crEnumTipoErro.crErroValidacao, "Função: DiasVT (data início)")
            GoTo TrataSaida
        End If

        If Not IsDate(pDtFim) Then
            iRet = M_fMsgErro(22, "", CRLib80.crEnumTipoErro.crErroValidacao, "Função: DiasVT (data fim)")
            GoTo TrataSaida
        End If

        ' Counts the calendar days of schedule pCodHorar inside the period whose occurrence type
        ' is 1, 2, 3 or 5, in the schedule company linked to FPG.CodEmpresa through
        ' EMPRESA_DESCRITOR.
        vSql.Append("SELECT Count(HC.TipoOcorrencia) AS DVT")
        vSql.Append(" FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
        vSql.Append(" WHERE HC.CodEmpresa=H.CodEmpresa")
        vSql.Append(" AND HC.CodGrupo=H.CodGrupo")
        vSql.Append(" AND HC.CodEmpresa=dcrCodEmpHorar")
        vSql.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        vSql.Append(" AND H.CodHorario='" & Replace(pCodHorar, "'", "''") & "'")
        vSql.Append(" AND HC.Dia BETWEEN " & oDll.CR_FormatData(pDtInicio, M_iClasseBD))
        vSql.Append(" AND " & oDll.CR_FormatData(pDtFim, M_iClasseBD))
        vSql.Append(" AND (HC.TipoOcorrencia=1 OR HC.TipoOcorrencia=2 OR HC.TipoOcorrencia=3 OR HC.TipoOcorrencia=5)")

        Rs = goCnxA.Execute(vSql.ToString())

        ' The base is the inclusive day count: 01/03 to 31/03 gives 31.
        M_f76DiasValeTransporte = DateDiff("d", pDtInicio, pDtFim) + 1

        If Not Rs.EOF Then

            If Not IsDBNull(Rs.Fields("DVT").Value) Then
                ' Those occurrence days are subtracted and the result clamped at zero; e.g. 31
                ' minus 9 gives 22.
                M_f76DiasValeTransporte = M_f76DiasValeTransporte - Rs.Fields("DVT").Value
                If M_f76DiasValeTransporte < 0 Then
                    M_f76DiasValeTransporte = 0
                End If
            End If

        End If

        vSql.Clear()

        ' Second deduction: days registered in the calendar of branch PES.iNroFilial for the
        ' company within the period; with 1 such day the example gives 21, again clamped at zero.
        vSql.Append("select COUNT(CodEmpresa) as Tot from FILIAL_CALENDARIO")
        vSql.Append(" where CodEmpresa = '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        vSql.Append(" and NroFilial = " & PES.iNroFilial)
        vSql.Append(" AND Dia BETWEEN " & oDll.CR_FormatData(pDtInicio, M_iClasseBD))
        vSql.Append(" AND " & oDll.CR_FormatData(pDtFim, M_iClasseBD))

        ' The first recordset is closed before Rs is reused for the branch query.
        Rs.Close()
        Rs = Nothing
        Rs = goCnxA.Execute(vSql.ToString())

        If Not Rs.EOF Then

            If Not IsDBNull(Rs.Fields("Tot").Value) Then
                M_f76DiasValeTransporte = M_f76DiasValeTransporte - Rs.Fields("Tot").Value
                If M_f76DiasValeTransporte < 0 Then
                    M_f76DiasValeTransporte = 0
                End If
            End If

        End If

TrataSaida:

        If Not Rs Is Nothing Then Rs.Close()

        Rs = Nothing

        Exit Function

TrataErro:

        iRet = M_fMsgErro(Err().Number, Err().Description, CRLib80.crEnumTipoErro.crErroSistema, "Apuração de Vale Transporte")
        ' Errors return -1, which callers can tell apart from a valid zero count; M_fMaqRTErro is
        ' not touched here.
        M_f76DiasValeTransporte = -1
        Resume TrataSaida

    End Function

    ''' <summary>
    ''' Shared argument slot filled by M_s76Pop; the functions read its Num, Data or Str member
    ''' right after each pop, before the next pop replaces it.
    ''' </summary>
    Public M_SArg As TD_TipoDado
    ''' <summary>
    ''' Set to True on the error and validation paths of the functions above except
    ''' M_f76DiasValeTransporte; none of them resets it to False.
    ''' </summary>
    Public M_fMaqRTErro As Boolean

End Module
