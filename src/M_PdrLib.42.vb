' Computes time-clock occurrence totals for the current person (PES.lCodPess) by joining
' CPA_OCORRENCIA_PONTO to CPA_IMAGEM_PONTO on person, competence and index, and filtering on
' IP.DataMarcada. The two public routines pop a BVR slot number and a comma list of occurrence
' codes through M_s76Pop, work out a date window from two CPA_PARAMETRO values, and write a result
' into that slot. c0087 writes a count of distinct days and c0090 writes a summed value. Both read
' and set the same module fields (M_BuscaPerApurFaltas, M_DiaFechaApurFaltas, M_PeriodoPonto), so
' whichever runs first loads the parameters for both. The private helpers add week-indexed counts
' into BVR and reduce code lists to numbers before they go into SQL.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Text
Imports VBLibrary

Partial Module M_PdrLib

    ''' <summary>
    ''' Sums ValorOcorrencia over the inclusive date range into the two ByRef totals. Codes 3 and 24
    ''' go to lTotAtrasos and code 6 goes to lTotFaltas. A flag only counts when it equals exactly
    ''' 1.
    ''' </summary>
    Private Sub BuscaFaltasAtrasosC0078(ByVal idAtrasos As Short, ByVal idFaltas As Short, ByVal idSaidaAntec As Short, ByVal dtOcrI As Object, ByVal dtOcrF As Object, ByRef lTotFaltas As Integer, ByRef lTotAtrasos As Integer)
        Dim SQL As New StringBuilder
        Dim RdoInt As ADODB.Recordset

        ' Both totals are zeroed first, so a flag left off, or a range with no rows, returns 0
        ' rather than the caller's old value.
        lTotFaltas = 0
        lTotAtrasos = 0

        If idAtrasos = 1 Or idSaidaAntec = 1 Then
            SQL.Append("SELECT Sum(OP.ValorOcorrencia) AS Soma FROM CPA_OCORRENCIA_PONTO OP, CPA_IMAGEM_PONTO IP")
            SQL.Append(" WHERE OP.CodPessoa = " & PES.lCodPess)
            SQL.Append(" AND OP.CodPessoa = IP.CodPessoa")
            SQL.Append(" AND OP.Competencia = IP.Competencia")
            SQL.Append(" AND OP.Indice = IP.Indice")
            SQL.Append(" AND IP.DataMarcada BETWEEN " & oDll.CR_FormatData(dtOcrI, M_iClasseBD))
            SQL.Append(" AND " & oDll.CR_FormatData(dtOcrF, M_iClasseBD))
            ' With both flags on, codes 3 and 24 are summed together into the single lTotAtrasos
            ' figure.
            If idAtrasos = 1 And idSaidaAntec = 1 Then
                SQL.Append(" AND (OP.CodOcorrencia=3 OR OP.CodOcorrencia=24)")
            ElseIf idAtrasos = 1 Then
                SQL.Append(" AND OP.CodOcorrencia=3")
            ElseIf idSaidaAntec = 1 Then
                SQL.Append(" AND OP.CodOcorrencia=24")
            End If

            RdoInt = goCnxA.Execute(SQL.ToString)

            If Not RdoInt.EOF Then
                ' SUM returns one row holding Null when nothing matches, so the EOF test alone
                ' would not protect the assignment.
                If Not IsDBNull(RdoInt.Fields("Soma").Value) Then
                    lTotAtrasos = RdoInt.Fields("Soma").Value
                End If
            End If
            RdoInt.Close()
        End If

        If idFaltas = 1 Then
            ' The builder may still hold the first query, so it is cleared before the absence
            ' query is built.
            SQL.Clear()
            SQL.Append("SELECT Sum(OP.ValorOcorrencia) AS Soma FROM CPA_OCORRENCIA_PONTO OP, CPA_IMAGEM_PONTO IP")
            SQL.Append(" WHERE OP.CodPessoa = " & PES.lCodPess)
            SQL.Append(" AND OP.CodPessoa = IP.CodPessoa")
            SQL.Append(" AND OP.Competencia = IP.Competencia")
            SQL.Append(" AND OP.Indice = IP.Indice")
            SQL.Append(" AND IP.DataMarcada BETWEEN " & oDll.CR_FormatData(dtOcrI, M_iClasseBD))
            SQL.Append(" AND " & oDll.CR_FormatData(dtOcrF, M_iClasseBD))
            SQL.Append(" AND OP.CodOcorrencia=6")

            RdoInt = goCnxA.Execute(SQL.ToString)

            If Not RdoInt.EOF Then
                If Not IsDBNull(RdoInt.Fields("Soma").Value) Then
                    lTotFaltas = RdoInt.Fields("Soma").Value
                End If
            End If
            RdoInt.Close()
        End If
    End Sub

    ''' <summary>
    ''' Adds iNroDias to one of six BVR slots picked by iNroSem, in reverse order: 0 goes to P6 and
    ''' 5 goes to P1. Any other value changes nothing.
    ''' </summary>
    Private Sub AtribuiFaltasAtrasosFeriadosC0081(ByVal iNroSem As Short, ByVal iNroDias As Short, ByVal P1 As Integer, ByVal P2 As Integer, ByVal P3 As Integer, ByVal P4 As Integer, ByVal P5 As Integer, ByVal P6 As Integer)
        Select Case iNroSem
            Case 0
                BVR(P6).Num += iNroDias
            Case 1
                BVR(P5).Num += iNroDias
            Case 2
                BVR(P4).Num += iNroDias
            Case 3
                BVR(P3).Num += iNroDias
            Case 4
                BVR(P2).Num += iNroDias
            Case 5
                BVR(P1).Num += iNroDias
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds a comma list with each item reduced by Val to its leading number. For example "3,
    ''' 24,x" becomes "3,24,0", so only numbers reach the IN clause.
    ''' </summary>
    Private Function FiltraCodigosOcorrencia(ByVal sCodigos As String) As String
        Dim sItens() As String = Split(sCodigos, ",")
        For iPos As Integer = 0 To UBound(sItens)
            sItens(iPos) = Trim(Str(Val(sItens(iPos))))
        Next
        Return Join(sItens, ",")
    End Function

    ''' <summary>
    ''' Counts the distinct marked days in the resolved window on which the person has any of the
    ''' given codes, and adds that count to the popped BVR slot.
    ''' </summary>
    Public Sub c0087()
        Dim RdoInt As ADODB.Recordset
        Dim rdoParam As ADODB.Recordset
        Dim lDiaSem As Short
        Dim dtDataIni As DateTime
        Dim dtDataFim As DateTime
        Dim lNroOcr As Short
        Dim idPosVar As Integer
        Dim sOcor As String
        Dim SQL As New StringBuilder

        On Error GoTo L1

        M_fMsgErro(0, "", TpErroProg, "")
        'p1 = código da ocorrência no caso se houver mais de uma vez (,)
        sOcor = ""
        'Verificar código da Ocorrencia
        M_s76Pop(1)
        ' The first popped argument is the target BVR index. The second is the comma list of
        ' codes. The slot is zeroed before the count is added.
        idPosVar = M_SArg.Num
        'Verificar código ocorrencia
        M_s76Pop(2)
        sOcor = M_SArg.Str
        BVR(idPosVar).Num = 0

        ' The two parameters are read only once per module state, while M_BuscaPerApurFaltas is
        ' False. Code 3 is the closing day and code 35 is the period shift.
        If Not M_BuscaPerApurFaltas Then
            rdoParam = goCnxA.Execute("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '000' AND Codigo = " & 3)
            If Not rdoParam.EOF Then
                ' A missing row, Null, non-numeric text or zero all become 0. For example, Valor
                ' "20" gives a closing day of 20.
                If IsDBNull(rdoParam.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Not IsNumeric(rdoParam.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                Else
                    If Val(rdoParam.Fields("Valor").Value) <> 0 Then
                        M_DiaFechaApurFaltas = Val(rdoParam.Fields("Valor").Value)
                    Else
                        M_DiaFechaApurFaltas = 0
                    End If
                End If
            Else
                M_DiaFechaApurFaltas = 0
            End If

            rdoParam.Close()
            rdoParam = Nothing
            rdoParam = goCnxA.Execute("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '000' AND Codigo = " & 35)
            If Not rdoParam.EOF Then
                If IsDBNull(rdoParam.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                ElseIf Not IsNumeric(rdoParam.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                Else
                    If Val(rdoParam.Fields("Valor").Value) <> 0 Then
                        M_PeriodoPonto = Val(rdoParam.Fields("Valor").Value)
                    Else
                        M_PeriodoPonto = 0
                    End If
                End If
            Else
                M_PeriodoPonto = 0
            End If

            M_BuscaPerApurFaltas = True
        End If

        ' A closing day of 0 means the payroll period dates are used as they are.
        If M_DiaFechaApurFaltas = 0 Then
            dtDataIni = FPG.DtIniVigOrig
            dtDataFim = FPG.DtFimVigOrig
        Else
            ' Builds the period end as day/month/year text on the closing day, in the month and
            ' year of the payroll period end. A closing day that month lacks, such as 31 in April,
            ' falls on that month's last day.
            dtDataFim = VB6Methods.Format6(VB6Methods.Format6(Math.Min(M_DiaFechaApurFaltas, DateTime.DaysInMonth(Year(FPG.DtFimVigOrig), Month(FPG.DtFimVigOrig))), "0#", 0, 0) & "/" & VB6Methods.Format6(Month(FPG.DtFimVigOrig), "0#", 0, 0) & "/" & Year(FPG.DtFimVigOrig), Nothing, 0, 0)
            ' The start is the day after the closing day in the previous month. For closing day
            ' 20, the end is the 20th, one month back is the 20th of the prior month, and adding
            ' 1+20-20 days gives the 21st. When the end day was clamped below the closing day, the
            ' extra days push the start further forward.
            dtDataIni = DateAdd("d", 1 + M_DiaFechaApurFaltas - Day(dtDataFim), DateAdd("m", -1, dtDataFim))
        End If

        ' Any nonzero M_PeriodoPonto moves the whole window back exactly one month. DateAdd clamps
        ' days the earlier month lacks.
        If M_PeriodoPonto <> 0 Then
            dtDataIni = (DateAdd("m", -1, dtDataIni))
            dtDataFim = (DateAdd("m", -1, dtDataFim))
        End If

        lNroOcr = 0
        SQL.Clear()
        ' DISTINCT on the date means several matching occurrences on one day count once.
        SQL.Append("SELECT Distinct(IP.DataMarcada) AS Dia FROM CPA_OCORRENCIA_PONTO OP, CPA_IMAGEM_PONTO IP")
        SQL.Append(" WHERE OP.CodPessoa = " & PES.lCodPess)
        SQL.Append(" AND OP.CodPessoa = IP.CodPessoa")
        SQL.Append(" AND OP.Competencia = IP.Competencia")
        SQL.Append(" AND OP.Indice = IP.Indice")
        SQL.Append(" AND IP.DataMarcada BETWEEN " & oDll.CR_FormatData(dtDataIni, M_iClasseBD))
        SQL.Append(" AND " & oDll.CR_FormatData(dtDataFim, M_iClasseBD))
        SQL.Append(" AND OP.CodOcorrencia IN (" & FiltraCodigosOcorrencia(sOcor) & ")")

        RdoInt = goCnxA.Execute(SQL.ToString)

        ' The count is taken by walking the recordset row by row, so it equals the number of
        ' distinct days returned.
        If Not RdoInt.EOF Then
            Do While Not RdoInt.EOF
                lNroOcr = lNroOcr + 1
                RdoInt.MoveNext()
            Loop
        End If
        BVR(idPosVar).Num += lNroOcr

' Both the normal path and the error path end here, so any open recordset is closed. rdoParam is
' Nothing when the parameters were already cached.
L0:
        If Not (RdoInt Is Nothing) Then
            RdoInt.Close()
        End If
        RdoInt = Nothing

        If Not (rdoParam Is Nothing) Then
            rdoParam.Close()
        End If
        rdoParam = Nothing
        Exit Sub

' On error the flag M_fMaqRTErro is raised and the error is reported, then control resumes at the
' cleanup. The BVR slot keeps whatever was added before the failure.
L1:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, TpErroProg, "BuscaOcorrenciasPonto")
        Resume L0
    End Sub

    ''' <summary>
    ''' Uses the same argument popping, parameter caching and window rules as c0087, but adds the
    ''' summed ValorOcorrencia of the matching occurrences instead of a day count.
    ''' </summary>
    Public Sub c0090()
        Dim RdoInt As ADODB.Recordset
        Dim rdoParam As ADODB.Recordset
        Dim iNroDias As Integer
        Dim dtDataIni As DateTime
        Dim dtDataFim As DateTime
        Dim sOcor As String
        Dim idPosVar As Long
        Dim SQL As New StringBuilder

        On Error GoTo L1

        M_fMsgErro(0, "", TpErroProg, "")

        'p1 = código da ocorrência no caso se houver mais de uma vez (,)
        'Verificar código da Ocorrencia
        M_s76Pop(1)
        idPosVar = M_SArg.Num
        'Verificar valor do tabelado/formato
        M_s76Pop(2)
        sOcor = M_SArg.Str
        BVR(idPosVar).Num = 0

        ' This shares the cache flag with c0087, so if c0087 has already run, this block is
        ' skipped and its values are reused.
        If Not M_BuscaPerApurFaltas Then
            SQL.Append("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '000' AND Codigo = " & 3)

            rdoParam = goCnxA.Execute(SQL.ToString)

            If Not rdoParam.EOF Then
                If IsDBNull(rdoParam.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                ElseIf Not IsNumeric(rdoParam.Fields("Valor").Value) Then
                    M_DiaFechaApurFaltas = 0
                Else
                    If Val(rdoParam.Fields("Valor").Value) <> 0 Then
                        M_DiaFechaApurFaltas = Val(rdoParam.Fields("Valor").Value)
                    Else
                        M_DiaFechaApurFaltas = 0
                    End If
                End If
            Else
                M_DiaFechaApurFaltas = 0
            End If

            SQL.Clear()
            SQL.Append("SELECT * FROM CPA_PARAMETRO WHERE CodEmpresa = '000' AND Codigo = " & 35)
            ' The first recordset is closed before the variable is reused for the second parameter
            ' query.
            rdoParam.Close()
            rdoParam = Nothing

            rdoParam = goCnxA.Execute(SQL.ToString)

            If Not rdoParam.EOF Then
                If IsDBNull(rdoParam.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                ElseIf Not IsNumeric(rdoParam.Fields("Valor").Value) Then
                    M_PeriodoPonto = 0
                Else
                    If Val(rdoParam.Fields("Valor").Value) <> 0 Then
                        M_PeriodoPonto = Val(rdoParam.Fields("Valor").Value)
                    Else
                        M_PeriodoPonto = 0
                    End If
                End If
            Else
                M_PeriodoPonto = 0
            End If

            M_BuscaPerApurFaltas = True
        End If

        If M_DiaFechaApurFaltas = 0 Then
            dtDataIni = FPG.DtIniVigOrig
            dtDataFim = FPG.DtFimVigOrig
        Else
            dtDataFim = Format(Format(Math.Min(M_DiaFechaApurFaltas, DateTime.DaysInMonth(Year(FPG.DtFimVigOrig), Month(FPG.DtFimVigOrig))), "0#") & "/" & Format(Month(FPG.DtFimVigOrig), "0#") & "/" & Year(FPG.DtFimVigOrig))
            dtDataIni = DateAdd("d", 1 + M_DiaFechaApurFaltas - Day(dtDataFim), DateAdd("m", -1, dtDataFim))
        End If

        If M_PeriodoPonto <> 0 Then
            dtDataIni = (DateAdd("m", -1, dtDataIni))
            dtDataFim = (DateAdd("m", -1, dtDataFim))
        End If

        iNroDias = 0
        SQL.Clear()
        ' The sum is taken over every matching occurrence row, so several occurrences on one day
        ' all add in, unlike the distinct-day count in c0087.
        SQL.Append("SELECT Sum(ValorOcorrencia) as SomOcr FROM CPA_OCORRENCIA_PONTO OP, CPA_IMAGEM_PONTO IP")
        SQL.Append(" WHERE OP.CodPessoa = " & PES.lCodPess)
        SQL.Append(" AND OP.CodPessoa = IP.CodPessoa")
        SQL.Append(" AND OP.Competencia = IP.Competencia")
        SQL.Append(" AND OP.Indice = IP.Indice")
        SQL.Append(" AND IP.DataMarcada BETWEEN " & oDll.CR_FormatData(dtDataIni, M_iClasseBD))
        SQL.Append(" AND " & oDll.CR_FormatData(dtDataFim, M_iClasseBD))
        SQL.Append(" AND OP.CodOcorrencia IN (" & FiltraCodigosOcorrencia(sOcor) & ")")

        RdoInt = goCnxA.Execute(SQL.ToString)

        If Not RdoInt.EOF Then
            ' The sum is joined onto the text "0" and then converted back on assignment. For
            ' example, a sum of 5 gives "05" and then 5.
            iNroDias = 0 & RdoInt.Fields("SomOcr").Value
        End If
        BVR(idPosVar).Num += iNroDias

L0:
        If Not (RdoInt Is Nothing) Then
            RdoInt.Close()
        End If
        RdoInt = Nothing

        If Not (rdoParam Is Nothing) Then
            rdoParam.Close()
        End If
        rdoParam = Nothing
        Exit Sub
' The error path matches c0087: raise the flag, report, then resume at the cleanup label.
L1:
        M_fMaqRTErro = True
        M_fMsgErro(Err.Number, Err.Description, TpErroProg, "TotalizaOcorrenciasPonto")
        Resume L0

    End Sub

End Module
