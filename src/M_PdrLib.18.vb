' Counts a worker's dependents for payroll purposes and counts a union's excluded days within a
' vacation or payroll period, querying the database through ADODB on the shared connection goCnxA.
' The dependent routines take a person code and read the current payroll period from
' FPG.DtIniVigOrig and FPG.DtFimVigOrig. The optional death-date filter depends on the global
' M_IdFalecDependente flag. M_f76GetNroDepTrib writes its two tallies into the shared M_DP
' structure, so callers should check its Boolean result before reading M_DP.NroIR and M_DP.NroSF,
' while the holiday routine returns its counts through ByRef parameters. Each routine reports
' failures through M_fMsgErro and closes its recordset at Sair_Function.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Module M_PdrLib

    '----------------------------------------------------------------------
    ' Dependente falecido é deduzido na folha do ano?
    '----------------------------------------------------------------------

#Region "Funções Genéricas 60"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Número de Dependentes do Trabalhador para Imposto de Renda,
    '   Salário Família , totalizando os dependentes válidos para as duas
    '   partes.
    Public Function M_f76GetNroDepTrib(ByVal pCodPessoa As Integer, ByVal pData As Object) As Boolean

        ' Any runtime error jumps to Erro_Function, which zeroes both tallies in M_DP, returns
        ' False and then runs the shared cleanup.
        On Error GoTo Erro_Function

        Dim strSQL As New System.Text.StringBuilder
        Dim sDtDedu As String
        Dim sDepDtNasc As String

        Dim i_TD_ValIR As Short
        Dim i_TD_MeiaDeducao As Short
        Dim rdoTab As ADODB.Recordset
        Dim f_Aux As ADODB.Field
        Dim f_Aux1 As ADODB.Field
        Dim f_Aux2 As ADODB.Field
        Dim f_Aux3 As ADODB.Field
        Dim f_Aux4 As ADODB.Field
        Dim f_Aux5 As ADODB.Field
        Dim f_Aux6 As ADODB.Field
        Dim f_Aux7 As ADODB.Field

        Dim i_TempQdeValIRSalFamilia As Short
        '--------------------------------------------

        M_f76GetNroDepTrib = False

        ' The tallies are reset before validation, so an invalid date or a SQL translation failure
        ' leaves them at zero along with a False result.
        M_DP.NroIR = 0
        M_DP.NroSF = 0

        If Not IsDate6(pData) Then
            M_fMsgErro(M_ARG_INV, vbNullString, TIPO_ERRO_ERR, "Carrega Dependentes IR/SF")
            Exit Function
        End If

        ' Columns are read by position below (0 to 7), so the select order must stay in step with
        ' the f_Aux bindings. The text uses the % and @ markers and is executed only as the
        ' CR_SQLGerado that CR_Traduz produces from it.
        strSQL.Append("SELECT tdpValidoIRRF, tdpIRRFLimiteIdade, depDataNascDep, tdpValidoSF, dsfDtBaixa, dsfDtSuspSF, dsfDtReinSF, tdpSFLimiteIdade ")
        strSQL.Append(" FROM ((DEPENDENTE D INNER JOIN TIPO_DEPEND TD")
        strSQL.Append("   ON D.depTipoDepend=TD.tdpTipoDepend)")
        strSQL.Append("   LEFT JOIN DEPENDENTE_SAL_FAMILIA DSF")
        strSQL.Append("   ON (D.depCodPessoa=DSF.dsfCodPessoa NULL AND D.depNroDepend=DSF.dsfNroDepend NULL))")
        strSQL.Append(" WHERE D.depCodPessoa=%" & pCodPessoa)
        ' Only dependent types valid for at least one of the two benefits are fetched, and each
        ' branch below rechecks its own flag.
        strSQL.Append(" AND (TD.tdpValidoIRRF=%1 OR TD.tdpValidoSF=%1)")

        ' A dependent who died before the period start is dropped, while one who died during or
        ' after the period is still counted.
        If M_IdFalecDependente Then
            strSQL.Append(" AND (D.depDtFalecimento is Null OR D.depDtFalecimento " & " >= @ " & FPG.DtIniVigOrig & ")")
        End If

        strSQL.Append(" ORDER BY D.depCodPessoa ASC, D.depNroDepend ASC")

        If Not oSql.CR_Traduz(strSQL.ToString) Then
            M_fMsgErro(M_APL_SQL, oSql.CR_MsgErro & vbNewLine & oSql.CR_SQLGerado, TIPO_ERRO_ERR, "Carrega Dependentes IR/SF")
            Exit Function
        End If

        rdoTab = goCnxA.Execute(oSql.CR_SQLGerado)

        ' The Field objects are bound once, and their Value follows the current row as MoveNext
        ' advances.
        f_Aux = rdoTab.Fields(0)
        f_Aux1 = rdoTab.Fields(1)
        f_Aux2 = rdoTab.Fields(2)
        f_Aux3 = rdoTab.Fields(3)
        f_Aux4 = rdoTab.Fields(4)
        f_Aux5 = rdoTab.Fields(5)
        f_Aux6 = rdoTab.Fields(6)
        f_Aux7 = rdoTab.Fields(7)

        ' An empty result counts as success, with both tallies left at zero.
        If rdoTab.EOF() Then
            GoTo Fim_Le_Dependentes
        End If

        Do While Not rdoTab.EOF

            If f_Aux.Value = 1 Then
                i_TD_ValIR = f_Aux1.Value 'Limite máximo de idade de 1 Dependente ValidoIR 
                sDepDtNasc = f_Aux2.Value 'Data de Nascimento do Sal Família/IR
                If i_TD_ValIR <> 0 Then
                    ' The cutoff is pData minus the age limit in years, and a dependent born on or
                    ' after it is under the limit. For example, limit 21 and pData 15/03/2024 give
                    ' 15/03/2003, so a birth on 20/05/2003 counts and 01/01/2003 does not.
                    ' Formatting as yyyy/mm/dd makes the string comparison follow date order.
                    sDtDedu = DateAdd6("yyyy", (i_TD_ValIR * -1), pData)
                    If Format6(sDepDtNasc, "yyyy/mm/dd") >= Format6(sDtDedu, "yyyy/mm/dd") Then
                        M_DP.NroIR = M_DP.NroIR + 1
                    End If
                Else 'É Filho
                    'Não tem limite de idade no IR
                    M_DP.NroIR = M_DP.NroIR + 1
                End If
            End If

            If f_Aux3.Value = 1 Then
                'Só conta se for válido sal família
                If IsDBNull(f_Aux4.Value) OrElse Format6(f_Aux4.Value, "yyyy/mm/dd") >= Format6(FPG.DtIniVigOrig, "yyyy/mm/dd") Then
                    i_TempQdeValIRSalFamilia = 0
                    ' A suspension dated on or before the period end excludes the dependent,
                    ' unless a reinstatement exists on or before the period end.
                    If Not IsDBNull(f_Aux5.Value) Then
                        If Format6(f_Aux5.Value, "yyyy/mm/dd") <= Format6(FPG.DtFimVigOrig, "yyyy/mm/dd") Then
                            If IsDBNull(f_Aux6.Value) OrElse Format6(f_Aux6.Value, "yyyy/mm/dd") > Format6(FPG.DtFimVigOrig, "yyyy/mm/dd") Then
                                ' The jump skips the counting but still reaches MoveNext, so the
                                ' loop keeps advancing.
                                GoTo _proximo_dependente
                            End If
                        End If
                    End If
                    i_TD_MeiaDeducao = f_Aux7.Value 'Limite máximo de idade de 1 Dependente Sal Família
                    '--------------------------------------------------------------------------------------
                    sDepDtNasc = f_Aux2.Value 'Data de Nascimento do Sal Família/IR
                    If i_TD_MeiaDeducao <> 0 Then
                        sDtDedu = DateAdd6("yyyy", (i_TD_MeiaDeducao * -1), pData)

                        ' Besides the plain cutoff test, a dependent born in the same year and
                        ' month as the cutoff still counts. With limit 14 and pData 15/03/2024 the
                        ' cutoff is 15/03/2010: a birth on 02/03/2010 fails the first test but
                        ' matches 201003 and counts, while 28/02/2010 gives 201002 and does not.
                        If Format6(sDepDtNasc, "yyyy/mm/dd") >= Format6(sDtDedu, "yyyy/mm/dd") Then
                            M_DP.NroSF = M_DP.NroSF + 1
                            M_DP.NroSF += i_TempQdeValIRSalFamilia
                        ElseIf CInt(Year(sDtDedu) & Format6(Month(sDtDedu), "0#")) = CInt(Year(Format6(sDepDtNasc, "dd/mm/yyyy")) & Format6(Month(sDepDtNasc), "0#")) Then
                            M_DP.NroSF = M_DP.NroSF + 1
                            M_DP.NroSF += i_TempQdeValIRSalFamilia
                        End If
                    Else 'É Filho
                        'Não tem limite de idade na meia dedução .....
                        M_DP.NroSF = M_DP.NroSF + 1
                        M_DP.NroSF += i_TempQdeValIRSalFamilia
                    End If
                End If
            End If
_proximo_dependente:

            rdoTab.MoveNext()

        Loop

Fim_Le_Dependentes:

        ' Reached both when the loop ends and when the result was empty.
        M_f76GetNroDepTrib = True

Sair_Function:

        ' Errors during cleanup are ignored so closing the recordset cannot re-enter the error
        ' handler.
        On Error Resume Next
        If Not rdoTab Is Nothing Then rdoTab.Close()
        rdoTab = Nothing
        Exit Function

Erro_Function:

        M_fMsgErro(Err.Number, Err.Description, VBErro, "Carrega Dependentes IR/SF")
        M_DP.NroIR = 0
        M_DP.NroSF = 0
        M_f76GetNroDepTrib = False
        ' Resume clears the error state and runs the same cleanup as the normal path.
        Resume Sair_Function

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Número de Dependentes Estudantes
    Public Function M_f77NroDepEstudantes(ByVal pCodPessoa As Integer) As Short

        ' Counts dependents flagged as students who were born on or before the period end and have
        ' no termination by that date. Empty results, nulls, errors and SQL translation failures
        ' all yield 0, so 0 does not tell failure apart from no students.
        On Error GoTo Erro_Function

        Dim strSQL As New System.Text.StringBuilder
        Dim rdoTab As ADODB.Recordset

        M_f77NroDepEstudantes = 0
        strSQL.Append("SELECT Count(D.depCodPessoa) AS ND FROM (DEPENDENTE D")
        strSQL.Append("   LEFT JOIN DEPENDENTE_SAL_FAMILIA DSF")
        strSQL.Append("   ON (D.depCodPessoa=DSF.dsfCodPessoa NULL AND D.depNroDepend=DSF.dsfNroDepend NULL))")
        strSQL.Append(" WHERE D.depCodPessoa=%" & pCodPessoa)
        strSQL.Append(" AND D.depDataNascDep" & " <= @" & FPG.DtFimVigOrig)
        ' A dependent with no DSF row gets a null dsfDtBaixa through the left join and passes this
        ' test.
        strSQL.Append(" AND (DSF.dsfDtBaixa is Null or DSF.dsfDtBaixa >" & " @" & FPG.DtFimVigOrig & ")")
        strSQL.Append(" AND D.depEstudante = %1")

        ' Same death-date rule as in M_f76GetNroDepTrib: deaths before the period start are
        ' excluded.
        If M_IdFalecDependente Then
            strSQL.Append(" AND (D.depDtFalecimento is Null OR D.depDtFalecimento " & " >= @" & FPG.DtIniVigOrig & ")")
        End If

        If Not oSql.CR_Traduz(strSQL.ToString) Then
            M_fMsgErro(M_APL_SQL, oSql.CR_MsgErro & vbNewLine & oSql.CR_SQLGerado, TIPO_ERRO_ERR, "Carrega Dependentes IR/SF")
            Exit Function
        End If

        rdoTab = goCnxA.Execute(oSql.CR_SQLGerado)

        ' The EOF and null checks keep the result at 0 if the count row is missing or null.
        If Not rdoTab.EOF Then
            If IsDBNull(rdoTab.Fields("ND").Value) Then
                M_f77NroDepEstudantes = 0
            Else
                M_f77NroDepEstudantes = rdoTab.Fields("ND").Value
            End If
        Else
            M_f77NroDepEstudantes = 0
        End If

Sair_Function:

        On Error Resume Next
        If Not rdoTab Is Nothing Then rdoTab.Close()
        rdoTab = Nothing
        Exit Function

Erro_Function:

        M_fMsgErro(Err.Number, Err.Description, VBErro, "Calcula Nro. Dependentes Estudantes")
        M_f77NroDepEstudantes = 0
        Resume Sair_Function

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Feriados Deduzidos de Férias Coletivas
    Public Function M_f77FeriadosDeduzidosFeriasColetivas(ByVal pTpBuscaFer As Short, ByRef pFerMes As Short, ByRef pFerMesSeg As Short, ByRef pFerCompet As Short) As Boolean

        ' Counts rows of SINDICATO_DIAS_EXCL_FCOLET for the union code in BRD(23).Str inside an
        ' inclusive date range. A vacation range fills pFerMes and pFerMesSeg, and the ordinary
        ' payroll period fills pFerCompet.
        On Error GoTo Erro_Function

        Dim strSQL As New System.Text.StringBuilder
        Dim rdoTab As ADODB.Recordset
        Dim iDiasMes As Short
        Dim sDatInicioSegMes As Date

        ' Outputs are zeroed first, so those a branch does not set stay 0. After an error partway
        ' through, counts already assigned keep their values while the result is False.
        M_f77FeriadosDeduzidosFeriasColetivas = False
        pFerMes = 0
        pFerMesSeg = 0
        pFerCompet = 0

        ' The vacation range FER.dtIniUsu to FER.dtFimUsu is used when BRD(50).Num is 1, or when
        ' F_ExclFeriadosFerNormal is 1 on a TPFLH_FER payroll. Otherwise the payroll period is
        ' used.
        If BRD(50).Num = 1 Or (F_ExclFeriadosFerNormal = 1 And FPG.TipoFolha = TPFLH_FER) Then

            'Apenas uma competencia - SEM FÉRIAS ANTECIPADAS
            If Year(FER.dtIniUsu) = Year(FER.dtFimUsu) And Month(FER.dtIniUsu) = Month(FER.dtFimUsu) Then
                strSQL.Clear()
                strSQL.Append("SELECT Count(*) As DiasExcl FROM SINDICATO_DIAS_EXCL_FCOLET")
                ' Quotes in the union code are doubled so the literal stays intact. These queries
                ' go straight to goCnxA without CR_Traduz, so dates are formatted by
                ' oDll.CR_FormatData for M_iClasseBD.
                strSQL.Append(" WHERE sdeCodSindicato ='" & Replace(BRD(23).Str, "'", "''") & "'")
                strSQL.Append(" AND  sdeDiaExcluido BETWEEN " & oDll.CR_FormatData(FER.dtIniUsu, M_iClasseBD))
                strSQL.Append(" AND " & oDll.CR_FormatData(FER.dtFimUsu, M_iClasseBD))
                rdoTab = goCnxA.Execute(strSQL.ToString)
                If Not rdoTab.EOF Then
                    If IsDBNull(rdoTab.Fields("DiasExcl").Value) Then
                        pFerMes = 0
                    Else
                        pFerMes = rdoTab.Fields("DiasExcl").Value
                    End If
                Else
                    pFerMes = 0
                End If
                'Só tem uma parcela
                pFerMesSeg = 0
            Else
                'Há antecipacao de férias
                iDiasMes = oDll.CR_fUltimoDiaMes(Month(FER.dtIniUsu), Year(FER.dtIniUsu))
                ' The range is split at the last day of the start month. For 20/01 to 08/02, the
                ' first query counts 20/01 to 31/01 into pFerMes, then one day is added and the
                ' second counts 01/02 to 08/02 into pFerMesSeg. Any later months also fall into
                ' the second count.
                sDatInicioSegMes = Format6(iDiasMes & "/" & Format6(Month(FER.dtIniUsu), "0#") & "/" & Year(FER.dtIniUsu), "dd/mm/yyyy")

                strSQL.Clear()
                strSQL.Append("SELECT Count(*) As DiasExcl FROM SINDICATO_DIAS_EXCL_FCOLET")
                strSQL.Append(" WHERE sdeCodSindicato ='" & Replace(BRD(23).Str, "'", "''") & "'")
                strSQL.Append(" AND  sdeDiaExcluido BETWEEN " & oDll.CR_FormatData(FER.dtIniUsu, M_iClasseBD))
                strSQL.Append(" AND " & oDll.CR_FormatData(sDatInicioSegMes, M_iClasseBD))
                rdoTab = goCnxA.Execute(strSQL.ToString)
                If Not rdoTab.EOF Then
                    If IsDBNull(rdoTab.Fields("DiasExcl").Value) Then
                        pFerMes = 0
                    Else
                        pFerMes = rdoTab.Fields("DiasExcl").Value
                    End If
                Else
                    pFerMes = 0
                End If

                ' The first recordset is closed here before the variable is reused, because the
                ' exit cleanup closes only the last one.
                rdoTab.Close()
                sDatInicioSegMes = DateAdd6("d", 1, sDatInicioSegMes)
                strSQL.Clear()
                strSQL.Append("SELECT Count(*) As DiasExcl FROM SINDICATO_DIAS_EXCL_FCOLET")
                strSQL.Append(" WHERE sdeCodSindicato ='" & Replace(BRD(23).Str, "'", "''") & "'")
                strSQL.Append(" AND  sdeDiaExcluido BETWEEN " & oDll.CR_FormatData(sDatInicioSegMes, M_iClasseBD))
                strSQL.Append(" AND " & oDll.CR_FormatData(FER.dtFimUsu, M_iClasseBD))
                rdoTab = goCnxA.Execute(strSQL.ToString)
                If Not rdoTab.EOF Then
                    If IsDBNull(rdoTab.Fields("DiasExcl").Value) Then
                        pFerMesSeg = 0
                    Else
                        pFerMesSeg = rdoTab.Fields("DiasExcl").Value
                    End If
                Else
                    pFerMesSeg = 0
                End If
            End If

        Else
            'Cálculo normal de Folha
            strSQL.Clear()
            strSQL.Append("SELECT Count(*) As DiasExcl FROM SINDICATO_DIAS_EXCL_FCOLET")
            strSQL.Append(" WHERE sdeCodSindicato ='" & Replace(BRD(23).Str, "'", "''") & "'")
            ' BETWEEN includes both ends, so days on the first and last day of the payroll period
            ' are counted.
            strSQL.Append(" AND  sdeDiaExcluido BETWEEN " & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD))
            strSQL.Append(" AND " & oDll.CR_FormatData(FPG.DtFimVigOrig, M_iClasseBD))
            rdoTab = goCnxA.Execute(strSQL.ToString)
            If Not rdoTab.EOF Then
                If IsDBNull(rdoTab.Fields("DiasExcl").Value) Then
                    pFerCompet = 0
                Else
                    pFerCompet = rdoTab.Fields("DiasExcl").Value
                End If
            Else
                pFerCompet = 0
            End If
        End If

        M_f77FeriadosDeduzidosFeriasColetivas = True

Sair_Function:

        On Error Resume Next
        If Not rdoTab Is Nothing Then rdoTab.Close()
        rdoTab = Nothing
        Exit Function

Erro_Function:

        ' Outputs are not reset here, unlike the tallies in M_f76GetNroDepTrib.
        M_fMsgErro(Err.Number, Err.Description, VBErro, "Calcula Nro. Feriados Deduzidos Fer. Coletivas")
        M_f77FeriadosDeduzidosFeriasColetivas = False
        Resume Sair_Function

    End Function

#End Region

End Module
