' Holds the global state of a payroll calculation module and a set of helper functions that read
' it or query the database through goCnxA. Each function runs a single query or a date computation
' and returns a scalar. Most begin by calling M_fMsgErro with a zero code and an empty message,
' and report failures through it. The three zero-argument functions read their only input by
' calling M_s76Pop(2) and then M_SArg.Str, so a value must be in place for that pop before they
' are called. The two notice-period functions need no database and work only on dates.
Imports VBLibrary.VB6Methods
Imports CRLib80.crEnumTipoErro
Imports Microsoft.VisualBasic.DateAndTime

Imports System.Text
Imports O77PontoMovelCS

Partial Module M_PdrLib

#Region "Local"

    ''' <summary>
    ''' Public fields of a Module are global to the whole program, so any caller may read or
    ''' overwrite them between calls to the functions below.
    ''' </summary>
    Public oAudit As CRAudit80.CRTrilhaAuditoria
    Public oFAD As CRLibFAD80.CRFncAccessoDados
    Public oSql As CRSql80.CRSql
    Public goCnxP As ADODB.Connection
    Public goCnxB As ADODB.Connection
    Public vRFix() As TD_RubFixa
    Public RBI() As TD_IncidBases
    Public RFIX As TD_ChRubFixa
    Public BRBX() As TD_RubFolCompl
    Public BRD() As TD_TipoDado
    Public BRDtit() As String
    Public M_STK() As TD_TipoDado
    Public M_iSP As Integer
    Public M_CSTK() As TD_ContextStack
    Public M_CXT As TD_Contexto
    Public M_iCP As Integer
    Public vMemExec() As TD_MemExec
    Public vMemExecSec() As TD_MemExec
    Public vMemExecTer() As TD_MemExec
    Public vMemExecQua() As TD_MemExec
    Public vMemExecQui() As TD_MemExec
    Public vMExecHdr() As TD_MemExecHdr
    Public M_iExPtr As Integer
    Public M_iNLinCod As Integer
    Public M_iCancelado As Boolean
    Public M_sMsgErro() As String
    Public M_iCodErro As Integer
    Public M_VtPriSec As Short
    Public M_iRubBrk As Short
    Public M_fModoExec As Short
    Public M_fSegue As Short
    Public M_fFimReg As Short
    Public M_fCtrMon As Short
    Public M_RSDLigado As Boolean
    Public FER As TD_ParamFerias
    Public RSC As TD_ParamResc
    Public SIT As TD_Situacao
    Public Cmp() As TD_CmpUsr
    Public HPA As TD_HistAqs
    Public HPF As TD_ParamFerias
    Public SEL As TD_Selecao
    Public REGTIME As TD_RegTempo
    Public BNF_E() As TD_BenefHdr
    Public BFX_E() As TD_BnfFaixas
    Public BRTot() As TD_RubTotDet
    Public BRHdr() As Short
    Public TFVHdr() As TD_FxValHeader
    Public TFVVlr() As TD_FxValValores
    Public M_dRTotDtInic As Date
    Public M_dRTotDtFim As Date
    Public M_IE As TD_IndEcon
    Public M_QH As TD_CargaHorariaPDR
    Public M_DP As TD_DepTrib
    Public M_VT As TD_ValeTransp
    Public OrdCalc() As Short
    Public M_iMaxRubOrd As Short
    Public M_iCalculando As Short
    Public M_fExecValido As Boolean
    Public M_hFF As Short
    Public M_hFolha As Short
    Public M_vSituacao() As Short
    ''' <summary>
    ''' Declared as Object rather than Date, so unlike the Date fields nearby it can hold a value
    ''' that is not a date, such as Nothing.
    ''' </summary>
    Public M_dDtVigTbSal As Object
    Public M_fStHdl As Short
    Public M_CnxString As String

    '   Para AtsPensaoPDR
    Public M_iBenefOK As Boolean


    Public M_dDtFimVig As Date              'Final de Vigencia para apuração
    Public M_dDtIniVigOrig As Date          'Inicio de Vigencia para apuração original
    Public M_dDtFimVigOrig As Date          'Final de Vigencia para apuração original

    'Para O77PontCS
    Public M_DesprezaMovOriginal As Boolean
    Public M_DeducPAFeriasPerdido As Boolean
    Public M_PermiteRescApropCalc As Boolean
    Public M_VectoContr As Object
    Public F_TipoRateioProjeto As Short
    Public F_MetodoRescComplem As Short
    Public F_AbrangFolhaComplem As Short
    Public F_GrpRubCalcMedia As Integer
    'Rotina totalização PDR
    Public M_vtCompPAIni() As Integer
    Public M_vtCompPAFim() As Integer

    'Data da ultima situação de pessoaFisica ou pessoaJuridica
    Public M_dDtSitPessoa As Date

    Public M_MovPessVincQdrVagas As Short

    Public F_ExclFeriadosFerNormal As Short

    'Calculo de complementar buscando valores na ficha financ de calculo principal
    Public F_IgnoraHorasFolhaCompl As Short
    Public F_IgnoraValorFolhaCompl As Short

    Public M_CargaCompleta As Boolean


    'Faltas no 13. salario
    Public M_bParamFaltas13 As Boolean
    Public M_bDedFaltas13 As Boolean
    Public M_iRubFaltas13 As Short
    Public M_iRubDedFaltas13 As Short

    Public M_dtPerAqsProporcional As Object


    '   Flag que define se utiliza a rotina de dedução irpf dependente falecido
    Public M_IdFalecDependente As Boolean

    'Flag que define se utiliza os informes do eSocial (Necessita atualizar os dados dos informes do eSocial)
    Public M_IdTpAcordo As Boolean
    '--- Campos eSocial para manter o cadastro de sindicato e acordo.
    Public M_ESTpAcordo As Short
    Public M_ESDtAcordo As Object
    Public M_ESDtEfAcConv As Object
    Public M_ESDtLei As Object
    Public M_ESDtEfLei As Object
    Public M_ESremunSuc As Short
    Public M_ESTpAcordo1 As Short
    Public M_ESDtAcordo1 As Object
    Public M_ESDtEfAcConv1 As Object
    Public M_ESDtLei1 As Object
    Public M_ESDtEfLei1 As Object
    Public M_ESremunSuc1 As Short
    Public M_ESTpAcordo2 As Short
    Public M_ESDtAcordo2 As Object
    Public M_ESDtEfAcConv2 As Object
    Public M_ESDtLei2 As Object
    Public M_ESDtEfLei2 As Object
    Public M_ESremunSuc2 As Short
    '---
    Public M_IdMatrESocial As Boolean
    Public M_IdMatrESocialTx As Boolean

    Public M_Avaliacao360SP2 As Boolean
    Public PTM As TD_DadosPessoa
    Public I_TpMatrESocial As Short

    ''' <summary>
    ''' These strings start as empty strings rather than Nothing.
    ''' </summary>
    Public M_sRegBrk As String = ""
    Public M_sCdTabSal As String = ""
    Public M_sClasse As String = ""
    Public M_sArqPrc As String = ""
    Public M_SqlNR As String = ""
    Public M_SqlG As String = ""
    Public M_SubSqlA As String = ""
    Public M_SubSqlB As String = ""
    Public M_dDtPagto As String = ""
    Public M_sCdSitPessoa As String = ""
    Public M_sUltSitPessoa As String = ""
    Public M_CodTipoContratoAnterior As String = ""
    Public M_CodTipoContratoNovo As String = ""
    Public M_ESDscAcConv As String = ""
    Public M_ESNrLei As String = ""
    Public M_EScompAcConv As String = ""
    Public M_ESSindAcordo As String = ""
    Public M_ESDscAcConv1 As String = ""
    Public M_ESNrLei1 As String = ""
    Public M_EScompAcConv1 As String = ""
    Public M_ESSindAcordo1 As String = ""
    Public M_ESDscAcConv2 As String = ""
    Public M_ESNrLei2 As String = ""
    Public M_EScompAcConv2 As String = ""
    Public M_ESSindAcordo2 As String = ""
    Public sUsaMegaADO As String = ""
    Public sOperacao As String = ""
    Public sFilMega As String = ""
    Public sUF As String = ""
    Public Owner As String = ""
    Public sUsaPontoMovel As String = ""
    ''' <summary>
    ''' Built with New as part of the module's own initialization, so the instance exists before any
    ''' code in the program uses the field.
    ''' </summary>
    Public oPontoMovel As New o77PontoMovel
    Public iRubCalcPDR As String = ""

#End Region

#Region "Funções auxiliares genéricas"

    '----------------------------------------------------------------------------------------------------------------
    '-- Descrição: Retorna parâmetro global do esocial.
    '-- Primeiro campo da parte comum do layout do SOC (Software de Comunicacao)
    '----------------------------------------------------------------------------------------------------------------
    Public Function M_fGetParamGlobalESocial(ByVal pNroParam As Short) As String
        On Error GoTo Erro_M_fGetParamGlobalESocial
        Dim RSP As ADODB.Recordset
        Dim SQL As New StringBuilder
        Dim retorno As String

        ' pNroParam is a Short and is joined into the SQL as a number. The result is the first
        ' row's content, trimmed, or an empty string when no row matches or any error occurs.
        SQL.Append("SELECT parGloConteudoParam FROM PARAMETRO_ESOCIAL_GLOBAL WHERE parGloNroSequencial=" & pNroParam)
        retorno = ""

        RSP = goCnxA.Execute(SQL.ToString)
        If RSP.EOF Then
            retorno = ""
        Else
            ' Joining "" with the field value turns a DBNull into an empty string before Trim
            ' runs.
            retorno = Trim("" & RSP.Fields("parGloConteudoParam").Value)
        End If

Sair_M_fGetParamGlobalESocial:
        ' Cleanup runs under Resume Next, so closing a recordset that was never assigned cannot
        ' jump back into the error handler.
        On Error Resume Next
        If Not RSP Is Nothing Then RSP.Close()
        RSP = Nothing
        M_fGetParamGlobalESocial = retorno
        Exit Function

Erro_M_fGetParamGlobalESocial:
        retorno = ""
        GoTo Sair_M_fGetParamGlobalESocial
        Resume Sair_M_fGetParamGlobalESocial
    End Function

    ''' <summary>
    ''' Counts the months touched by the notice period in which 14 days or fewer fall on or before
    ''' pDtRescisao and 15 or more fall after it. For rescission 10/03 with 30 days of notice, the
    ''' period ends on 08/04. March has 10 days up to the rescission and 21 after it, so it counts;
    ''' April has 0 and 8, so it does not; the result is 1.
    ''' </summary>
    Function M_f77AvosAvPrevio(ByVal pDtRescisao As Object, ByVal pNrDiasAviso As Integer) As Integer

        On Error GoTo ErroFuncao
        Dim i, j As Short
        Dim xFim As Object
        Dim vMesAno(12) As Short
        Dim vDiasMes(12) As Short

        M_fMsgErro(0, "")

        Dim vDtIniPeriodo As Object

        ' Counting starts on day 1 of the rescission month, so the rescission month's days before
        ' the rescission also go into its "on or before" total.
        vDtIniPeriodo = CDate("01" & "/" & Format6(Month(CDate(pDtRescisao)), "0#") & "/" & Year(CDate(pDtRescisao))).ToString("dd/MM/yyyy")

        ' Subtracting one makes the last notice day inclusive: a 30-day notice starting 10/03 ends
        ' 08/04, not 09/04.
        xFim = DateAdd("d", pNrDiasAviso - 1, pDtRescisao)

        For i = 0 To 12
            vMesAno(i) = 0
            vDiasMes(i) = 0
        Next i

        M_f77AvosAvPrevio = 0

        Dim Ant As Short

        Ant = 0

        j = 0

        Dim nSem15 As Short

        ' The loop walks one day at a time until it passes xFim. Each change of month moves j to
        ' the next slot, so slot 1 is the rescission month. A span reaching a 13th month would
        ' index past the arrays, and the error handler then returns 0.
        While DateDiff("d", vDtIniPeriodo, xFim) >= 0

            If Month(CDate(vDtIniPeriodo)) <> Ant Then
                Ant = Month(CDate(vDtIniPeriodo))
                j = j + 1
            End If

            ' Days up to and including pDtRescisao go to vDiasMes; later days go to vMesAno.
            If DateDiff("d", vDtIniPeriodo, pDtRescisao) >= 0 Then
                vDiasMes(j) += 1
            Else
                vMesAno(j) += 1
            End If

            vDtIniPeriodo = DateAdd("d", 1, vDtIniPeriodo)

        End While

        nSem15 = 0

        For i = 1 To 12

            ' A month counts only when both rules hold, so a month with exactly 15 days after the
            ' rescission and 14 before it still counts.
            If vDiasMes(i) < 15 Then
                If vMesAno(i) >= 15 Then
                    nSem15 = nSem15 + 1
                End If
            End If

        Next i

        M_f77AvosAvPrevio = nSem15

        Exit Function

SairFuncao:
        Exit Function

ErroFuncao:
        ' Any runtime error yields 0 and is passed to M_fMsgErro with this function's label.
        M_f77AvosAvPrevio = 0
        M_fMsgErro(Err.Number, Err.Description, , "Avos Av.Prévio")
        Resume SairFuncao

    End Function

    ''' <summary>
    ''' Counts notice-period months for vacation purposes, using windows that start on the day of
    ''' month of pDtPerAqs instead of calendar months. The first window counts when it holds fewer
    ''' than 15 days before the rescission. Each later window counts when its part within the notice
    ''' period is 15 days or more. Example: pDtPerAqs day 5, rescission 20/03, 33 days of notice.
    ''' The windows start on 05/03 and xFim is 21/04. The first window has 15 days up to the
    ''' rescission, so it does not count. The next window, 05/04 to 04/05, is cut to end at 21/04,
    ''' giving 17 days, so it counts. The result is 1.
    ''' </summary>
    Function M_f77AvosAvPrevioFerias(ByVal pDtRescisao As Object, ByVal pDtPerAqs As Object, ByVal pNrDiasAviso As Object) As Integer

        On Error GoTo ErroFuncao

        M_fMsgErro(0, "")

        Dim vDtIniPeriodo As Object
        Dim xFim As Object

        Dim vDtFimAquisit As Object

        ' PE 22.33
        ' Tratamento efetivado para apuração de feriaes, quando dia da rescisão, possuir dia maior que dia de fechamento de periodo de aquisição
        ' Com base em tratamento efetivado em férias normais, utilizando dia de aquisição do periodo aquisitivo (f08107PercentFeriasPerdido), 
        ' tratamento será efetivado para obter o periodo cheio  ( 01 a ultimo dia do mês ), com base em dia de fechamento de periodo de aquisição.
        If Day(CDate(pDtRescisao)) - Day(CDate(pDtPerAqs)) >= 0 Then
            ' The rescission day is on or after the acquisition day, so the first window starts on
            ' that acquisition day in the rescission month.
            vDtIniPeriodo = CDate(Format6(Day(CDate(pDtPerAqs)), "0#") & "/" & Format6(Month(CDate(pDtRescisao)), "0#") & "/" & Year(CDate(pDtRescisao))).ToString("dd/MM/yyyy")
        Else
            ' Otherwise the window starts in the previous month. The day is capped at that month's
            ' length, so acquisition day 31 with a rescission on 10/03 gives 28/02 in a non-leap
            ' year.
            vDtIniPeriodo = DateSerial(Year(DateAdd("m", -1, pDtRescisao)), Month(DateAdd("m", -1, pDtRescisao)), Math.Min(Day(CDate(pDtPerAqs)), Date.DaysInMonth(Year(DateAdd("m", -1, pDtRescisao)), Month(DateAdd("m", -1, pDtRescisao))))).ToString("dd/MM/yyyy")
        End If

        ' Inclusive last day of the notice period, as in M_f77AvosAvPrevio.
        xFim = DateAdd("d", pNrDiasAviso - 1, pDtRescisao)

        ' Adding a month and then subtracting a day gives the window's last day, one day before
        ' the same day of the next month.
        vDtFimAquisit = DateAdd("m", 1, vDtIniPeriodo)
        vDtFimAquisit = DateAdd("d", -1, vDtFimAquisit)

        M_f77AvosAvPrevioFerias = 0

        Dim nSem15 As Integer
        nSem15 = 0

        Dim avos As Integer
        avos = 0

        ' Each pass handles one window. The loop stops once a window starts after xFim.
        While DateDiff("d", vDtIniPeriodo, xFim) >= 0

            avos = avos + 1

            ' The last window is cut at xFim, so only days inside the notice period are measured.
            If DateDiff("d", vDtFimAquisit, xFim) < 0 Then
                vDtFimAquisit = xFim
            End If

            If avos = 1 Then
                ' On the first window this measures the gap from the window start to the
                ' rescission, not the window length.
                If DateDiff("d", vDtIniPeriodo, pDtRescisao) < 15 Then nSem15 += 1

            Else
                ' The +1 makes the length inclusive: 05/04 to 21/04 is 17 days.
                If DateDiff("d", vDtIniPeriodo, vDtFimAquisit) + 1 >= 15 Then nSem15 += 1

            End If

            ' Both bounds are rebuilt from the new start, so a window shortened by xFim does not
            ' carry its shorter end into the next pass.
            vDtIniPeriodo = DateAdd("m", 1, vDtIniPeriodo)
            vDtFimAquisit = DateAdd("d", -1, DateAdd("m", 1, vDtIniPeriodo))

        End While

        M_f77AvosAvPrevioFerias = nSem15

        Exit Function

SairFuncao:
        Exit Function

ErroFuncao:
        M_f77AvosAvPrevioFerias = 0
        M_fMsgErro(Err.Number, Err.Description, , "Avos Av.Prévio Férias")
        Resume SairFuncao

    End Function

    ''' <summary>
    ''' Returns True only when the header row matching this person, FPG's Competencia, CodFolha,
    ''' FolhaComplem and M_dDtIniVig holds a value in fihDataInicioATS that IsDate accepts. A
    ''' missing row, a null or non-date value, or any error gives False.
    ''' </summary>
    Function M_fBuscaProcAnterior(ByVal pCodPessoa As Integer) As Boolean

        Dim SQL As New StringBuilder
        Dim RSP As ADODB.Recordset

        On Error GoTo Erro_M_fBuscaProcAnterior
        M_fMsgErro(0, "")
        M_fBuscaProcAnterior = False

        SQL.Append("SELECT fihDataInicioATS")
        SQL.Append(" FROM FICHAFINANC_HEADER ")
        SQL.Append(" WHERE fihCodPessoa=" & pCodPessoa)
        SQL.Append(" AND fihDataCompet=" & FPG.Competencia)
        ' Single quotes in CodFolha are doubled so that the value stays inside the SQL string
        ' literal.
        SQL.Append(" AND fihTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
        SQL.Append(" AND fihDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
        SQL.Append(" AND fihCaracFolha=" & FPG.FolhaComplem)

        RSP = goCnxA.Execute(SQL.ToString)

        If RSP.EOF = False Then
            ' Only the first returned row is examined.
            If Not IsDBNull(RSP.Fields("fihDataInicioATS").Value) AndAlso IsDate(RSP.Fields("fihDataInicioATS").Value) Then
                M_fBuscaProcAnterior = True
            End If
        End If

Sair_M_fBuscaProcAnterior:

        On Error Resume Next
        If Not RSP Is Nothing Then RSP.Close()
        RSP = Nothing

        Exit Function

Erro_M_fBuscaProcAnterior:
        ' The error is reported with this function's label, and the recordset is still closed on
        ' the shared exit path.
        M_fMsgErro(Err.Number, Err.Description, , "Busca Processamento Anterior")
        M_fBuscaProcAnterior = False
        GoTo Sair_M_fBuscaProcAnterior
        Resume Sair_M_fBuscaProcAnterior

    End Function

    '--- Função Auxiliar: DataUltimoAfastamento
    '    Retorna a data de inicio do último afastamento
    ' Texto para apresentar na data de retorno de licença maternidade expirada (zoom em revisar)
    Public Function f0052() As String
        ' Returns a date from the person's most recent absence that starts on or before
        ' FPG.DtFimVigOrig, as a string, or an empty string when there is none or an error occurs.
        On Error GoTo Erro_F0052

        M_fMsgErro(0, "")

        Dim rs As ADODB.Recordset
        Dim sTpAfast As String = ""

        ' The absence type comes from the argument popped here, not from a parameter.
        M_s76Pop(2)
        sTpAfast = M_SArg.Str

        Dim SQL As New StringBuilder
        SQL.Append("SELECT hafDataInicioAfast, hafDataRetorno ")
        SQL.Append(" FROM HIST_AFASTAMENTO")
        SQL.Append(" WHERE hafCodPessoa=" & PES.lCodPess)
        SQL.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(FPG.DtFimVigOrig, M_iClasseBD))
        ' A blank type or "99" applies no type filter, so the latest absence of any type is used.
        If Trim(sTpAfast) <> "" And Trim(sTpAfast) <> "99" Then SQL.Append(" AND hafTipoAfastamento = '" & Replace(sTpAfast, "'", "''") & "'")
        ' Descending order puts the latest absence in the first row, which is the only row read.
        SQL.Append(" ORDER BY hafDataInicioAfast DESC")

        rs = goCnxA.Execute(SQL.ToString)

        If rs.EOF Then
            f0052 = ""
        Else
            ' With "99" the function returns the return date of that absence, or an empty string
            ' while it has none. Any other type returns its start date.
            If Trim(sTpAfast) = "99" Then
                If IsDBNull(rs.Fields("hafDataRetorno").value) Then
                    f0052 = ""
                Else
                    ' The field value is converted to String on assignment, so its text follows
                    ' the current culture's date format.
                    f0052 = rs.Fields("hafDataRetorno").value
                End If
            Else
                f0052 = rs.Fields("hafDataInicioAfast").value
            End If
        End If

Sair_F0052:
        On Error Resume Next
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function

Erro_F0052:

        M_fMsgErro(Err.Number, Err.Description, , "Função: DataUltimoAfastamento")
        f0052 = ""
        ' Besides the message, errors set M_fMaqRTErro so the failure is visible outside this
        ' function.
        M_fMaqRTErro = True
        GoTo Sair_F0052
        Resume Sair_F0052

    End Function

    'Texto para apresentar na data de retorno de licença maternidade expirada (zoom em revisar)
    Public Function f0101() As String
        ' Returns the return date of the person's latest absence starting on or before
        ' FPG.DtFimVigOrig, or an empty string when there is none, the date is null, or an error
        ' occurs.
        On Error GoTo Erro_F0101

        M_fMsgErro(0, "")

        Dim rs As ADODB.Recordset
        Dim sTpAfast As String = ""

        M_s76Pop(2)
        sTpAfast = M_SArg.Str

        Dim SQL As New StringBuilder
        SQL.Append("SELECT  hafDataRetorno ")
        SQL.Append(" FROM HIST_AFASTAMENTO")
        SQL.Append(" WHERE hafCodPessoa=" & PES.lCodPess)
        SQL.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(FPG.DtFimVigOrig, M_iClasseBD))
        ' Unlike f0052, only a blank type skips the filter; "99" is compared as an ordinary type
        ' code.
        If Trim(sTpAfast) <> "" Then SQL.Append(" AND hafTipoAfastamento = '" & Replace(sTpAfast, "'", "''") & "'")
        SQL.Append(" ORDER BY hafDataInicioAfast DESC")

        rs = goCnxA.Execute(SQL.ToString)

        If rs.EOF Then
            f0101 = ""
        Else
            If IsDBNull(rs.Fields("hafDataRetorno").value) Then
                f0101 = ""
            Else
                f0101 = rs.Fields("hafDataRetorno").value
            End If
        End If

Sair_F0101:
        On Error Resume Next
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function

Erro_F0101:

        M_fMsgErro(Err.Number, Err.Description, , "Função: DataRetornoUltimoAfastamento")
        f0101 = ""
        M_fMaqRTErro = True
        GoTo Sair_F0101
        Resume Sair_F0101

    End Function

    '--- Função Auxiliar: DataUltimaAltSalarial
    '    Retorna a data da última alteração salarial
    Public Function f0053() As String

        ' Returns the latest DataAlteracao for the person as a string, with no date limit, or an
        ' empty string when there is no history or an error occurs.
        On Error GoTo Erro_F0053

        M_fMsgErro(0, "")

        Dim rs As ADODB.Recordset

        Dim SQL As New StringBuilder
        SQL.Append("SELECT DataAlteracao ")
        SQL.Append(" FROM RGL_HISTORICO_SALARIAL")
        SQL.Append(" WHERE CodPessoa=" & PES.lCodPess)
        ' The first row is the most recent change and is the only one read.
        SQL.Append(" ORDER BY DataAlteracao DESC")    'descendente por data

        rs = goCnxA.Execute(SQL.ToString)

        If rs.EOF Then
            f0053 = ""
        Else
            f0053 = rs.Fields("DataAlteracao").value
        End If

Sair_F0053:
        On Error Resume Next
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function

Erro_F0053:

        M_fMsgErro(Err.Number, Err.Description, , "Função: DataUltimaAltSalarial")
        f0053 = ""
        ' Errors set M_fMaqRTErro in the same way as f0052 and f0101.
        M_fMaqRTErro = True
        GoTo Sair_F0053
        Resume Sair_F0053

    End Function

    Public M_CSTGLB As String = ""

#End Region

End Module
