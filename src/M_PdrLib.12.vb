' Looks up rule entries in the in-memory vMExecHdr table, and answers payroll questions for the
' current person from the database through the shared goCnxA connection. The lookups also leave
' side results in module fields (M_iNLinCod, M_VtPriSec) that callers read after the call.
' M_fBuscaLogCalculo reads the calculation log for the person in PES and the sheet in FPG, and
' fills SIT. It keeps the situation found before any write in M_sUltSitPessoa, M_sCdSitPessoa and
' M_dDtSitPessoa, then writes the logged previous situation back in one transaction. The vacation
' and movement queries need goCnxA already open, and PES and FPG already describing the person and
' sheet being processed.
Option Strict Off
Option Explicit On

Imports System.Text
Imports ADODB
Imports CRLib80

Partial Module M_PdrLib

    ' *********************************************
    ' ROTINA QUE RETORNA O ENDERECO NA MEMORIA
    ' DO CODIGO DA REGRA OU DO EID PASSADO.
    ' *********************************************
    Public Function M_fGetEndMemoria(ByVal pCodRegra As String) As Short

        On Error GoTo endErr

        Dim iCont As Integer
        Dim iUBound As Integer
        Dim iEndMem As Integer
        Dim sCodRegra As String

        ' UBound fails when vMExecHdr holds no array, which sends control to endErr and gives a
        ' result of -1.
        iUBound = UBound(vMExecHdr)
        ' -1 is the not-found answer, kept when no entry matches.
        iEndMem = -1

        ' The input is trimmed and upper-cased, so " r01 " is compared as "R01".
        sCodRegra = UCase(Trim(pCodRegra))
        ' Reset before the search, so callers see -1 when no rule matches; on a match it takes
        ' that entry's NroLin.
        M_iNLinCod = -1

        ' The scan starts at index 1, so entry 0 is never examined. Only the first matching entry
        ' counts, because every path inside the match leaves the loop.
        For iCont = 1 To iUBound
            ' TESTA CODIGO DA REGRA
            If vMExecHdr(iCont).CodRegra = sCodRegra Then
                iEndMem = vMExecHdr(iCont).EndMem
                M_iNLinCod = vMExecHdr(iCont).NroLin
                ' M_VtPriSec is overwritten only for values 1 to 5; any other value leaves what an
                ' earlier lookup stored.
                If vMExecHdr(iCont).VtPriSec = 1 Then
                    M_VtPriSec = 1
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 2 Then
                    M_VtPriSec = 2
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 3 Then
                    M_VtPriSec = 3
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 4 Then
                    M_VtPriSec = 4
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 5 Then
                    M_VtPriSec = 5
                    Exit For
                End If
                Exit For
            End If
        Next

        ' CShort raises an overflow for an EndMem above 32767, which lands in endErr and returns
        ' -1. By then M_iNLinCod and M_VtPriSec may already hold the matched entry's values.
        M_fGetEndMemoria = CShort(iEndMem)

        Exit Function

endErr:

        M_fGetEndMemoria = -1
        Exit Function

    End Function

    ''' <summary>
    ''' Runs the same scan as M_fGetEndMemoria but touches only M_VtPriSec, under the same 1-to-5
    ''' rule; M_iNLinCod keeps whatever it held before.
    ''' </summary>
    Public Function M_fGetVetMemoria(ByVal pCodRegra As String) As Integer

        On Error GoTo endErr

        Dim iCont As Integer
        Dim iUBound As Integer
        Dim iEndMem As Integer
        Dim sCodRegra As String

        iUBound = UBound(vMExecHdr)
        iEndMem = -1

        sCodRegra = UCase(Trim(pCodRegra))

        For iCont = 1 To iUBound
            ' TESTA CODIGO DA REGRA
            If vMExecHdr(iCont).CodRegra = sCodRegra Then
                If vMExecHdr(iCont).VtPriSec = 1 Then
                    M_VtPriSec = 1
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 2 Then
                    M_VtPriSec = 2
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 3 Then
                    M_VtPriSec = 3
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 4 Then
                    M_VtPriSec = 4
                    Exit For
                ElseIf vMExecHdr(iCont).VtPriSec = 5 Then
                    M_VtPriSec = 5
                    Exit For
                End If
                Exit For
            End If
        Next

        M_fGetVetMemoria = iEndMem

        Exit Function

endErr:

        M_fGetVetMemoria = -1
        Exit Function

    End Function


    ''' <summary>
    ''' Returns True only when a LOG_CALCULO row exists for the current person and its writes
    ''' commit. With no row nothing is written and the result is False. An error is reported through
    ''' M_fMsgErro, rolls back an open transaction and also gives False.
    ''' </summary>
    Public Function M_fBuscaLogCalculo(ByVal pTpFolha As Short, ByVal pConexao As String) As Boolean

        On Error GoTo endErr

        Dim rs As Recordset
        Dim sSituacao As String = ""

        Dim bSitPessExist As Boolean
        Dim bTrans As Boolean

        ' Clears any earlier error message, so a later failure message belongs to this call.
        M_fMsgErro(0, "", crEnumTipoErro.crErro, "")

        M_fBuscaLogCalculo = False

        M_CnxString = pConexao

        ' Zeroed first so that non-vacation sheets, or a missing log row, keep no figures from the
        ' previous person.
        SIT.DirMax = 0
        SIT.Saldo = 0
        SIT.Antecip = 0
        ' Nor does a situation read for an earlier person stay for the restore in M_fAtualizaDados.
        M_sUltSitPessoa = ""
        M_sCdSitPessoa = ""
        M_dDtSitPessoa = Nothing

        Dim sSQL As New StringBuilder

        sSQL.Append("SELECT * FROM LOG_CALCULO WHERE logCodPessoa=" & PES.lCodPess)
        sSQL.Append(" AND logTpFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
        sSQL.Append(" AND logCompetencia=" & FPG.Competencia)

        ' For vacation sheets the row is narrowed to the log that starts at M_dDtIniVig.
        If pTpFolha = TPFLH_FER Then
            'FOLHA DE 13O. 
            sSQL.Append(" AND logDataInicio=" & oDll.CR_fFormatData(M_dDtIniVig, M_iClasseBD))
        End If

        rs = goCnxA.Execute(sSQL.ToString, , 0)
        If rs.EOF = False Then

            ' Only vacation logs supply the acquisition start and the maximum right, balance and
            ' advance; other sheets keep the zeros set above.
            If pTpFolha = TPFLH_FER Then
                PES.dtIniAqs = "" & rs.Fields("logDtIniPerAqsAnt").Value
                SIT.DirMax = oDll.CR_fFormataValor(rs.Fields("logDirMaxFer").Value)
                SIT.Saldo = oDll.CR_fFormataValor(rs.Fields("logSaldoFer").Value)
                SIT.Antecip = oDll.CR_fFormataValor(rs.Fields("logAntecFer").Value)
            End If
            SIT.lCodPess = rs.Fields("logCodPessoa").Value
            SIT.dtIniSit = rs.Fields("logDataInicio").Value
            SIT.dtFimSit = rs.Fields("logDataFim").Value
            SIT.iSituacao = CShort(rs.Fields("logSitAnterior").Value)

            ' For a complementary termination sheet, situation 3 replaces the logged situation
            ' before it is written.
            If (FPG.TipoFolha = TPFLH_RES And (FPG.FolhaComplem = 1)) Then
                SIT.iSituacao = 3
            End If

            'ACESSO À ULTIMA SITUACAO
            sSQL.Clear()
            sSQL.Append("SELECT mteUltSituacao FROM MATRICULA_EXTERNA WHERE mteCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
            sSQL.Append(" AND mteNroFilial = " & PES.iNroFilial & " and mteCodAgrupMatr = '" & Replace(Trim(PES.CdAgrupMatr), "'", "''") & "' and mteCandidato =0")
            sSQL.Append(" AND mteCodPessoa=" & SIT.lCodPess)

            ' Read before any write, so M_sUltSitPessoa keeps the value that existed before this
            ' call changes mteUltSituacao.
            rs = goCnxA.Execute(sSQL.ToString, , 0)

            If rs.EOF Then
                M_sUltSitPessoa = ""
            Else
                M_sUltSitPessoa = rs.Fields("mteUltSituacao").Value
            End If

            'Traz a situação atual do Pessoal
            sSQL.Clear()

            sSQL.Append("SELECT sitCodSituacao FROM SITUACAO_PESSOA WHERE sitCodPessoa=" & SIT.lCodPess)
            sSQL.Append(" AND sitDataInicio=" & oDll.CR_FormatData(SIT.dtIniSit, M_iClasseBD))

            ' The lookup key is the logged start date. Whether a row exists decides below between
            ' INSERT and UPDATE.
            rs = goCnxA.Execute(sSQL.ToString, , 0)

            If rs.EOF Then
                bSitPessExist = False
                M_sCdSitPessoa = ""
                M_dDtSitPessoa = Nothing
            Else
                bSitPessExist = True
                ' sSituacao and M_sCdSitPessoa take the same pre-update code. The local copy
                ' drives the update test, and the module field keeps the code after the call.
                sSituacao = rs.Fields("sitCodSituacao").Value
                M_sCdSitPessoa = rs.Fields("sitCodSituacao").Value
                M_dDtSitPessoa = SIT.dtIniSit
            End If

            rs = Nothing

            'Fecha Conexão
            If goCnxA.State = 1 Then
                goCnxA.Close()
            End If

            goCnxA = New ADODB.Connection

            'Abre conexão 
            SetaConexaoPDR(goCnxA, M_iClasseBD, M_CnxString, False)

            Dim rsPes As New Recordset

            goCnxA.BeginTrans()
            ' bTrans tells the error handler whether a rollback is needed.
            bTrans = True

            ' When no row exists for that start date, one is created with the logged dates and
            ' situation.
            If Not bSitPessExist Then
                sSQL.Clear()
                sSQL.Append("INSERT INTO SITUACAO_PESSOA")
                sSQL.Append("(sitCodPessoa,sitDatainicio,sitDataFim,sitCodSituacao)")
                sSQL.Append(" VALUES (")
                sSQL.Append(SIT.lCodPess & ",")
                sSQL.Append(oDll.CR_FormatDataEdit(SIT.dtIniSit, M_iClasseBD, "") & ",")
                sSQL.Append(oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ",")
                sSQL.Append("'" & SIT.iSituacao & "')")
                goCnxA.Execute(sSQL.ToString, , -1)
            Else
                ' The update is skipped only when both the stored code and the logged situation
                ' are 1. For example, stored "1" with logged 3 rewrites the end date and code, and
                ' stored "2" with logged 2 still rewrites the row.
                If Not (Trim(sSituacao) = "1" And SIT.iSituacao = 1) Then
                    sSQL.Clear()
                    sSQL.Append("UPDATE SITUACAO_PESSOA SET sitDataFim = " & oDll.CR_FormatDataEdit(SIT.dtFimSit, M_iClasseBD, "") & ",")
                    sSQL.Append(" sitCodSituacao = '" & SIT.iSituacao & "'")
                    sSQL.Append(" WHERE sitCodPessoa=" & SIT.lCodPess)
                    sSQL.Append(" AND sitDataInicio=" & oDll.CR_FormatData(SIT.dtIniSit, M_iClasseBD))
                    goCnxA.Execute(sSQL.ToString, , -1)
                End If
            End If

            ' Runs in the same transaction, so the person's situation row and the last-situation
            ' field commit or roll back together.
            sSQL.Clear()
            sSQL.Append("UPDATE MATRICULA_EXTERNA ")
            sSQL.Append(" SET mteUltSituacao = '" & SIT.iSituacao & "'")
            sSQL.Append(" WHERE mteCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
            sSQL.Append(" AND mteNroFilial = " & PES.iNroFilial & " and mteCodAgrupMatr = '" & Replace(Trim(PES.CdAgrupMatr), "'", "''") & "' and mteCandidato =0")
            sSQL.Append(" AND mteCodPessoa=" & SIT.lCodPess)
            goCnxA.Execute(sSQL.ToString, , -1)

            goCnxA.CommitTrans()
            bTrans = False

            M_fBuscaLogCalculo = True

        End If

Fim:

        ' rs is Nothing after the write path, so this close covers only the no-row path and errors
        ' raised during the reads.
        If rs Is Nothing = False Then
            rs.Close()
        End If
        rs = Nothing

        Exit Function

endErr:

        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErro, "Busca Log de Cálculo")
        If bTrans Then
            goCnxA.RollbackTrans()
            bTrans = False
        End If
        M_fBuscaLogCalculo = False
        ' Resume Fim reuses the normal cleanup, so the recordset is closed on failure too.
        Resume Fim

    End Function

    ''' <summary>
    ''' True when the person has an enjoyment row with exactly this start date and period number.
    ''' Any error gives False and leaves no error message.
    ''' </summary>
    Public Function M_fExisteGozoFerias(ByVal pPeriodo As Short, ByVal pInicio As Object) As Boolean
        Dim sSQL As New StringBuilder
        Dim rs As Recordset

        On Error GoTo endErr
        M_fExisteGozoFerias = False

        sSQL.Append("SELECT hfgCodPessoa FROM HIST_FERIAS_GOZO WHERE hfgCodPessoa=" & PES.lCodPess)
        sSQL.Append(" AND hfgInicUsofruicao = " & oDll.CR_FormatData(pInicio, M_iClasseBD))
        sSQL.Append(" AND hfgNroPeriodoGozo=" & pPeriodo)

        rs = goCnxA.Execute(sSQL.ToString, , 0)

        If rs.EOF = False Then
            M_fExisteGozoFerias = True
        End If

Fim:

        If rs Is Nothing = False Then
            rs.Close()
        End If

        rs = Nothing

        Exit Function

endErr:

        M_fExisteGozoFerias = False
        Resume Fim

    End Function

    ''' <summary>
    ''' Returns, as text, the end date of the enjoyment with the latest start date, or "" when the
    ''' person has none or the query fails.
    ''' </summary>
    Public Function M_fDtUldDiaGozoFerias() As Object
        Dim sSQL As String
        Dim rs As Recordset

        On Error GoTo endErr
        M_fDtUldDiaGozoFerias = ""

        sSQL = "SELECT * FROM HIST_FERIAS_GOZO WHERE hfgCodPessoa=" & PES.lCodPess
        ' Descending order makes the first row the latest enjoyment, and that is the only row
        ' read.
        sSQL = sSQL & " ORDER BY hfgInicUsofruicao DESC"
        rs = goCnxA.Execute(sSQL, , 0)

        If rs.EOF = False Then
            M_fDtUldDiaGozoFerias = "" & rs.Fields("hfgFimUsofruicao").Value
        End If

Fim:

        If rs Is Nothing = False Then
            rs.Close()
        End If
        rs = Nothing

        Exit Function

endErr:

        M_fDtUldDiaGozoFerias = ""
        Resume Fim

    End Function

    ''' <summary>
    ''' Unlike M_fExisteGozoFerias, this matches on the acquisition period start. It answers whether
    ''' period number pPeriodo was already recorded for that acquisition period; errors give False.
    ''' </summary>
    Public Function M_fExisteSegPerFerias(ByVal pPeriodo As Short, ByVal pInicio As Object) As Boolean
        Dim sSQL As New StringBuilder
        Dim rs As Recordset

        On Error GoTo endErr
        M_fExisteSegPerFerias = False

        sSQL.Append("SELECT hfgCodPessoa FROM HIST_FERIAS_GOZO  ")
        sSQL.Append(" WHERE hfgCodPessoa=" & PES.lCodPess)
        sSQL.Append(" AND hfgInicPerAquisitivo = " & oDll.CR_FormatData(pInicio, M_iClasseBD))
        sSQL.Append(" AND hfgNroPeriodoGozo=" & pPeriodo)

        rs = goCnxA.Execute(sSQL.ToString, , 0)

        If rs.EOF = False Then
            M_fExisteSegPerFerias = True
        End If

Fim:

        If rs Is Nothing = False Then
            rs.Close()
        End If

        rs = Nothing

        Exit Function

endErr:

        M_fExisteSegPerFerias = False
        Resume Fim

    End Function

    ''' <summary>
    ''' True when period 1 or 2 of the same acquisition period was recorded with a different
    ''' enjoyment start. For example, a row for that acquisition start that began on another date
    ''' makes it True, while the row for pInicioGozo itself never counts.
    ''' </summary>
    Public Function M_fExistePrimPerFerias(ByVal pInicioPA As Object, ByVal pInicioGozo As Object) As Boolean
        Dim sSQL As New StringBuilder
        Dim rs As Recordset

        On Error GoTo endErr
        M_fExistePrimPerFerias = False

        sSQL.Append("SELECT hfgCodPessoa FROM HIST_FERIAS_GOZO  ")
        sSQL.Append(" WHERE hfgCodPessoa=" & PES.lCodPess)
        sSQL.Append(" AND hfgInicPerAquisitivo = " & oDll.CR_FormatData(pInicioPA, M_iClasseBD))
        sSQL.Append(" AND hfgInicUsoFruicao <> " & oDll.CR_FormatData(pInicioGozo, M_iClasseBD))
        sSQL.Append(" AND (hfgNroPeriodoGozo=1 or hfgNroPeriodoGozo=2)")

        rs = goCnxA.Execute(sSQL.ToString, , 0)

        If rs.EOF = False Then
            M_fExistePrimPerFerias = True
        End If

Fim:

        If rs Is Nothing = False Then
            rs.Close()
        End If

        rs = Nothing

        Exit Function

endErr:

        M_fExistePrimPerFerias = False
        Resume Fim

    End Function

    ''' <summary>
    ''' Sums the movement reference and value for one person, competence, vigency start, secondary
    ''' sheet type, rubric and launch-date range. P8 chooses which of the two sums is returned.
    ''' </summary>
    Public Function M_fBuscaRubAcumMov(ByVal P9 As Integer, ByVal P8 As Short, ByVal P7 As Short, ByVal P6 As Short, ByVal P5 As Object, ByVal P4 As Object, ByVal P3 As String, ByVal P2 As Object, ByVal P1 As Object) As Double

        Dim rs As Recordset = Nothing

        On Error GoTo GestErr

        Dim sSQL As New StringBuilder
        Dim dValor As Double

        M_fMsgErro(0, "", crEnumTipoErro.crErro, "")

        ' P1, P2 and P4 must be dates; any one that is not raises warning 22 and returns 0 before
        ' any query runs.
        If IsDate(P1) = False Then
            M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Busca Rubr. Acum. Movimento")
            'ERRO. DATA INVALIDA.
            M_fBuscaRubAcumMov = 0
            Exit Function
        End If
        If IsDate(P2) = False Then
            M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Busca Rubr. Acum. Movimento")
            'ERRO. DATA INVALIDA.
            M_fBuscaRubAcumMov = 0
            Exit Function
        End If
        If IsDate(P4) = False Then
            M_fMsgErro(22, "", crEnumTipoErro.crAviso, "Busca Rubr. Acum. Movimento")
            'ERRO. DATA INVALIDA.
            M_fBuscaRubAcumMov = 0
            Exit Function
        End If


        sSQL.Append("SELECT Sum(movReferencia) AS REF,Sum(movValor) AS VLR")
        sSQL.Append(" FROM MOVIMENTO")
        sSQL.Append(" WHERE movCodPessoa=" & P9)
        ' P5 is appended as it stands, so it must already be in the form the database expects for
        ' the competence.
        sSQL.Append(" AND movDataCompetencia=" & P5)
        sSQL.Append(" AND movDtInicVigencial =" & oDll.CR_FormatData(P4, M_iClasseBD))
        sSQL.Append(" AND movTipoFolhaSecund='" & Replace(P3, "'", "''") & "'")
        ' Both ends are inclusive, so the range covers launches dated P2 through P1.
        sSQL.Append(" AND movDtLancamento >= " & oDll.CR_FormatData(P2, M_iClasseBD))
        sSQL.Append(" AND movDtLancamento <= " & oDll.CR_FormatData(P1, M_iClasseBD))
        sSQL.Append(" AND movCodRubrica=" & P7)

        rs = goCnxA.Execute(sSQL.ToString, , 0)

        dValor = 0

        ' An aggregate without GROUP BY yields one row even when nothing matches, so this test
        ' does not tell an empty result from a filled one. In the empty case the NULL sums go
        ' through CR_fFormataValor.
        If rs.EOF = False Then
            'Se P8(X) Retorna Referência
            If P8 = 0 Then
                dValor = oDll.CR_fFormataValor(rs.Fields("Ref").Value)
            Else    'Caso Contrário, Retorna o Valor
                dValor = oDll.CR_fFormataValor(rs.Fields("Vlr").Value)
            End If
        End If

        ' On error the handler resumes at Fim, past this line, so the function returns the Double
        ' default of 0.
        M_fBuscaRubAcumMov = dValor

Fim:

        If rs Is Nothing = False Then
            rs.Close()
        End If

        rs = Nothing

        Exit Function

GestErr:

        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErro, "Função: Busca Rub. Acum. Mov.(Data)")
        Resume Fim

    End Function

    ''' <summary>
    ''' Returns the lotação code of the person's first movement in this sheet's original competence
    ''' and vigency. It also sets pCodMO to the lmoCodMaoObra linked to that lotação. Both are ""
    ''' when nothing is found.
    ''' </summary>
    Public Function M_f77BuscaMovLotMO(ByRef pCodMO As String) As String

        On Error GoTo endErr

        Dim rs As Recordset
        Dim sSQL As New StringBuilder
        Dim sCodLotac As String

        M_f77BuscaMovLotMO = ""
        sCodLotac = ""

        ' Cleared up front so a caller never keeps a code from an earlier call when no link is
        ' found.
        pCodMO = ""

        sSQL.Append("SELECT * FROM MOVIMENTO WHERE movCodPessoa=" & PES.lCodPess & " AND movDataCompetencia=" & FPG.CompetOriginal)
        sSQL.Append(" AND movDtInicVigencial =" & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD))
        sSQL.Append(" AND movTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")

        rs = goCnxA.Execute(sSQL.ToString, , 0)

        ' Only the first movement row is used. Its lotação may be null, in which case the second
        ' query searches for an empty code.
        If rs.EOF = False Then
            If IsDBNull(rs.Fields("movCodLotacao").Value) = False Then
                sCodLotac = rs.Fields("movCodLotacao").Value
            End If
            rs.Close()
            rs = Nothing

            sSQL.Clear()

            ' The join ties the lotação to its MAOOBRA entry and to the company whose descriptor
            ' names the lotação company for FPG.CodEmpresa.
            sSQL.Append("SELECT * FROM LOTACAO_MDO, MAOOBRA, EMPRESA_DESCRITOR")
            sSQL.Append(" WHERE lmoCodMaoObra = MAOOBRA.cadCodDetAssunto AND lmoCodEmpresa = dcrCodEmpLotac")
            sSQL.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "' AND lmoCodLotacao = '" & Replace(sCodLotac, "'", "''") & "'")

            rs = goCnxA.Execute(sSQL.ToString, , 0)

            If rs.EOF = False Then
                'Existe Cod. da Lotação no Movimento
                If IsDBNull(rs.Fields("lmoCodMaoObra").Value) = False Then
                    pCodMO = rs.Fields("lmoCodMaoObra").Value
                End If
            End If
        End If

Fim:

        If rs Is Nothing = False Then
            rs.Close()
        End If

        rs = Nothing

        ' Set at Fim, so even after an error the caller gets whatever lotação was read before the
        ' failure.
        M_f77BuscaMovLotMO = sCodLotac

        Exit Function

endErr:

        M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErro, "Função: Busca Lotação Movimento e MO Vinculada")
        Resume Fim

    End Function

End Module
