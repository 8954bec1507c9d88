' Runs two personnel-data lookups as SQL on the shared goCnxA connection and reads each result
' through an ADODB recordset. Both functions handle errors the same way: the error goes to
' M_fMsgErro with a function label, M_fMaqRTErro is set to True, and control resumes at the
' cleanup label, which closes the recordset. One returns the latest salary-change reason for the
' person in PES, and the other sums absence days inside a date window.
Partial Module M_PdrLib

    Public Function f0059() As String 'Motivo último Movimento Salarial
        '----------------------------------------------------------------
        On Error GoTo LbErro

        Dim lSqlFicha As New System.Text.StringBuilder
        Dim lRs As ADODB.Recordset
        Dim CRCodErro As Short
        CRCodErro = M_fMsgErro(0, "", 0, "")

        With lSqlFicha
            .Append("SELECT CodMotivo ")
            .Append(" FROM RGL_HISTORICO_SALARIAL")
            .Append(" WHERE CodPessoa=" & PES.lCodPess)
            ' Descending date order puts the most recent change first, so only the first row is
            ' read, and no rows yields an empty string.
            .Append(" ORDER BY DataAlteracao DESC")
        End With
        lRs = goCnxA.Execute(lSqlFicha.ToString)

        If lRs.EOF Then
            f0059 = ""
        Else
            f0059 = lRs.Fields("CodMotivo").Value
        End If

Label0:
        ' Execute may have failed before lRs was set.
        If Not lRs Is Nothing Then lRs.Close()
        lRs = Nothing
        Exit Function

LbErro:
        CRCodErro = M_fMsgErro(Err.Number, Err.Description, 0, "Função: MotivoUltimaAltSalarial")
        f0059 = ""
        M_fMaqRTErro = True : Resume Label0
    End Function

    Public Function M_f760047(ByVal pCodPessoa As Integer, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object) As Short
        '----------------------------------------------------------------------------------------------------------------
        On Error GoTo LbErro

        Dim lSqlDiasAfastados As New System.Text.StringBuilder
        Dim lRs1 As ADODB.Recordset, lQtdDias As Single, lDataInicio As Object, lDataFim As Object
        Dim lhafDataInicioAfast As ADODB.Field, lhafDataFimAfast As ADODB.Field
        Dim CRCodErro As Short
        CRCodErro = M_fMsgErro(0, "", 0, "")

        lDataInicio = Nothing : lDataFim = Nothing : lQtdDias = 0
        With lSqlDiasAfastados
            .Append("SELECT hafDataInicioAfast, hafDataRetorno")
            .Append(" FROM HIST_AFASTAMENTO")
            ' When P3 is 1, the absence-type table is joined so that only types with
            ' tafAfetaFerias 1 or 3 count; any other value counts every absence.
            If CShort(P3) = 1 Then
                .Append(" ,TIPO_AFASTAMENTO")
                .Append(" WHERE hafTipoAfastamento=tafTipoAfastamento")
                .Append(" AND (tafAfetaFerias=1 OR tafAfetaFerias=3)")      'Afeta_Ferias = 1 OR BuscaFG
                .Append(" AND hafCodPessoa=" & pCodPessoa)
            Else
                .Append(" WHERE hafCodPessoa=" & pCodPessoa)
            End If
            ' These two conditions keep absences that overlap the P1..P2 window, and a null return
            ' date counts as an absence still open.
            .Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(CStr(P2), M_iClasseBD))
            .Append(" AND (hafDataRetorno is Null or hafDataRetorno >=" & oDll.CR_FormatData(CStr(P1), M_iClasseBD) & ")")
            .Append(" ORDER BY hafDataInicioAfast ASC")
        End With

        lRs1 = goCnxA.Execute(lSqlDiasAfastados.ToString)
        ' The Field objects follow the current row, so each MoveNext changes what they return
        ' without binding them again.
        lhafDataInicioAfast = lRs1.Fields(0)
        lhafDataFimAfast = lRs1.Fields(1)

        If lRs1.EOF Then
            M_f760047 = 0 : GoTo Label0
        End If
        Do While lRs1.EOF = False
            ' Each absence is clipped to the window: the start is the later of P1 and the absence
            ' start, and the end is P2 when the return date is null or after P2.
            If DateDiff("d", P1, lhafDataInicioAfast.Value) < 0 Then
                lDataInicio = P1
            Else
                lDataInicio = lhafDataInicioAfast.Value
            End If

            If IsDBNull(lhafDataFimAfast.Value) Then
                lDataFim = P2
            Else
                If DateDiff("d", lhafDataFimAfast.Value, P2) < 0 Then
                    lDataFim = P2
                Else
                    lDataFim = lhafDataFimAfast.Value
                End If
            End If

            ' Days are counted inclusively: for a window of Jan 1–31 and an absence of Jan 25–Feb
            ' 10, the clipped span is 25 to 31, DateDiff gives 6, and adding 1 gives 7.
            lQtdDias = lQtdDias + (DateDiff("d", lDataInicio, lDataFim) + 1)
            lRs1.MoveNext()
        Loop
        M_f760047 = CShort(lQtdDias)

Label0:
        If Not lRs1 Is Nothing Then lRs1.Close()
        lRs1 = Nothing
        Exit Function

LbErro:
        CRCodErro = M_fMsgErro(Err.Number, Err.Description, 0, "Função: DiasAfastados")
        ' The result is assigned only on success, so a failure returns the default of 0.
        M_fMaqRTErro = True : Resume Label0
    End Function

End Module
