' Reads payroll and vacation data from the database for the person and competence held in shared
' module state (PES, FER, FPG), and places the results in shared structures (HPF, HPA, BRB) or in
' return values. The absence routine reads its absence-deduction parameters once and caches them
' in module fields. It then totals absence hours through the M_SArg/M_s76Push argument stack and
' BuscaAcm, and converts those hours to days with the person's monthly hours. The vacation lookups
' fill HPF and HPA and return 1 when a row is found, 0 when none is, and -1 on error.
' M_fCarregaOcorrAprop preloads existing financial entries into BRB and the accumulators, and
' M_fLimpaMemCalc deletes stored calculation memory. The small lookups return an empty string when
' nothing is found or any step fails.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports VBLibrary
Imports CRLib80
Imports CRLibFAD80
Imports CRAudit80
Imports CRSql80
Imports System.Text

Partial Module M_PdrLib

    ''' <summary>
    ''' Returns whole absence days for the competence date. It returns 0 when deduction is switched
    ''' off, when no absence rubric is configured, or when an error occurs.
    ''' </summary>
    Public Function M_f77BuscaFaltasCompetencia(pDataCompetencia) As Short
        'faz a busca dos parametros da competencia
        On Error GoTo L1

        Dim oParamFerias As New oParamFerias
        oParamFerias.Cnx = goCnxA

        Dim dFaltas As Double
        Dim dResfa As Double
        Dim iAnoMesComp As Integer
        Dim dQHMes As Double

        'Verificar parametros do relatorio de ferias, definidos pelo cliente
        'referente ao abatimento de faltas do 13 salario
        If Not M_bParamFaltas13 Then

            With oParamFerias
                'verifica se deve abater faltas para o 13
                .NroParametro = 5
                ' Parameter 5 turns deduction on when it is found (Retorno 0) and its value is
                ' nonzero. A failed read counts as off.
                .NroOcorPar = 1
                .TotalSet = False
                .MontaSet()
                If .Retorno <> 0 Then
                    M_bDedFaltas13 = False
                Else
                    If .Valor = 0 Then
                        M_bDedFaltas13 = False
                    Else
                        M_bDedFaltas13 = True
                    End If
                End If
                'verifica codigo da rubrica para faltas
                .NroParametro = 4
                .NroOcorPar = 1
                .MontaSet()
                If .Retorno <> 0 Then
                    M_iRubFaltas13 = 0
                Else
                    ' With Option Strict Off, a parameter value that does not convert to an
                    ' integer raises an error and goes to L1.
                    M_iRubFaltas13 = .Valor
                End If
                'verifica codigo da rubrica para deducao de faltas
                .NroParametro = 13
                .NroOcorPar = 1
                .MontaSet()
                If .Retorno <> 0 Then
                    M_iRubDedFaltas13 = 0
                Else
                    M_iRubDedFaltas13 = .Valor
                End If
            End With

            ' The flag makes the three parameter reads happen only once. Later calls reuse the
            ' cached M_bDedFaltas13, M_iRubFaltas13 and M_iRubDedFaltas13 until something else
            ' resets the flag.
            M_bParamFaltas13 = True
        End If

        'nao utiliza reducao de faltas
        If Not M_bDedFaltas13 Then
            M_f77BuscaFaltasCompetencia = 0
            Exit Function
        End If

        'nao utiliza reducao de faltas
        If M_iRubFaltas13 = 0 Then
            M_f77BuscaFaltasCompetencia = 0
            Exit Function
        End If

        'buscar total de faltas na competencia
        M_SArg.Data = pDataCompetencia
        ' Six values are pushed in a fixed sequence. Each push code matches the field just set: 0
        ' after Data, 2 after Str, 1 after Num. BuscaAcm is called right after, and the same
        ' sequence is repeated below with only the rubric changed.
        M_s76Push(0)
        M_SArg.Str = ""
        M_s76Push(2)
        M_SArg.Str = ""
        M_s76Push(2)
        M_SArg.Num = M_iRubFaltas13
        M_s76Push(1)
        M_SArg.Num = 0
        M_s76Push(1)
        M_SArg.Num = 1 'sempre o ultimo registro
        M_s76Push(1)
        dFaltas = BuscaAcm()

        ' When the deduction rubric is 0, nothing is subtracted from the absence total.
        If M_iRubDedFaltas13 <> 0 Then
            'buscar total de ausencia acima de 15 dias
            M_SArg.Data = pDataCompetencia
            M_s76Push(0)
            M_SArg.Str = ""
            M_s76Push(2)
            M_SArg.Str = ""
            M_s76Push(2)
            M_SArg.Num = M_iRubDedFaltas13
            M_s76Push(1)
            M_SArg.Num = 0
            M_s76Push(1)
            M_SArg.Num = 1 'sempre o ultimo registro
            M_s76Push(1)
            dResfa = BuscaAcm()
        Else
            dResfa = 0
        End If

        'diminui cumulatividade e falta
        dFaltas = dFaltas - dResfa

        ' Negative results are clamped. For example, 10 absence hours minus 12 deduction hours
        ' gives 0, not -2.
        If dFaltas < 0 Then dFaltas = 0

        'verifica se esta buscando faltas na mesma competencia referente a original
        'nesse caso nao tem porque dividir as faltas pela qthmes, seria anular o pagamento
        If FPG.FolhaComplem = 0 Then
            ' Builds a year-and-month number: the year followed by the month padded to two digits
            ' (month 3 gives the suffix 03). Option Strict Off converts the concatenated text to
            ' Integer.
            iAnoMesComp = Year(pDataCompetencia) & _
                              VB6Methods.Format6(Month(pDataCompetencia), "0#", 0, 0)
            If FPG.CompetOriginal = iAnoMesComp Then
                ' In a non-complementary sheet whose original competence is this month, the
                ' absence rubric's Campo(0) already held in BRB is added to the accumulated total.
                dFaltas = dFaltas + BRB(Val(M_iRubFaltas13)).Campo(Val(0))
            End If
        End If

        If dFaltas > 0 Then
            'divisao proporcional ao horario do pssoal
            dQHMes = PES.Horario.QHMes
            If dQHMes > 0 Then
                'Para esta empresa, retirar 8 horas mensais do colaborador no exercicio de 2016
                'devido não terem Domingos e Feriados remunerados neste período
                If M_CSTGLB = "SELVENO0016" Then
                    ' With the 240 divisor, a day counts as 8 hours instead of 7.333. For example,
                    ' 44 hours becomes 5.5 days rather than 6.0.
                    If dQHMes = 220 Then
                        dQHMes = 240
                    End If
                End If
                ' Hours become days by dividing by hours per day (QHMes/30). For example, 44 hours
                ' with QHMes 220 gives 44/7.333 = 6.0. Format6 rounds to one decimal, and that
                ' text is assigned back to the Double.
                dFaltas = VB6Methods.Format6(dFaltas / (dQHMes / 30), "##0.0", 0, 0)
            End If
        End If

        ' The value passes through CR_fTrunca with 0 before it is returned, and is narrowed to
        ' Short on return.
        dFaltas = oDll.CR_fTrunca(dFaltas, 0)

        M_f77BuscaFaltasCompetencia = dFaltas

L0:
        oParamFerias = Nothing

        Exit Function
L1:
        ' On error, the message is reported and 0 is returned. Resume L0 still releases the
        ' parameter object.
        M_fMsgErro(Err.Number, Err.Description, 0, "Busca Faltas Competência")
        M_f77BuscaFaltasCompetencia = 0
        Resume L0
    End Function

    ''' <summary>
    ''' Looks up bcoCodBanco for an agency code, with single quotes doubled so they stay inside the
    ''' SQL literal. Under On Error Resume Next, any failure leaves the empty result set at the
    ''' start.
    ''' </summary>
    Public Function M_fGetNroBanco(pCodBanco) As String
        Dim ObsReg2 As ADODB.Recordset
        On Error Resume Next
        M_fGetNroBanco = ""
        ObsReg2 = goCnxA.Execute("SELECT * FROM BANCO_AGENCIA WHERE bcoCodBancoAgencia = '" & Replace("" & pCodBanco, "'", "''") & "'")
        If ObsReg2.EOF Then
            M_fGetNroBanco = ""
            ObsReg2.Close()
            ObsReg2 = Nothing
            Exit Function
        End If
        ' Only the first matching row is read.
        M_fGetNroBanco = ObsReg2.Fields("bcoCodBanco").Value
        ObsReg2.Close()
        ObsReg2 = Nothing
    End Function

    ''' <summary>
    ''' Same lookup pattern as the bank function. A DBNull column or a missing row both give an
    ''' empty string.
    ''' </summary>
    Public Function M_f77GetTipoSalESocial(ByVal pCodTipoSAl As String) As String
        Dim ObsReg As ADODB.Recordset
        On Error Resume Next
        M_f77GetTipoSalESocial = ""
        ObsReg = goCnxA.Execute("SELECT * FROM TIPOSAL WHERE cadCodDetAssunto = '" & Replace("" & pCodTipoSAl, "'", "''") & "'")
        If Not ObsReg.EOF Then
            If IsDBNull(ObsReg.Fields("cadTipoSalESocial").Value) Then
                M_f77GetTipoSalESocial = ""
            Else
                M_f77GetTipoSalESocial = ObsReg.Fields("cadTipoSalESocial").Value
            End If
        End If
        ObsReg.Close()
        ObsReg = Nothing
    End Function
    ''' <summary>
    ''' Fills HPF from the vacation schedule for the person in PES and the acquisition start in
    ''' FER.dtIniAqs. It returns 1 when a row is found, 0 when none is, and -1 on error.
    ''' </summary>
    Public Function M_fBuscaProgFer(ByVal pPeriodo As Short) As Short
        ' O Parametro pPeriodo contem qual é o periodo a ser levantado.

        Dim ObsReg As ADODB.Recordset
        On Error GoTo L1
        Dim Sql As New StringBuilder

        ' Each lookup calls M_fMsgErro with code 0 before doing its work.
        M_fMsgErro(0, "", 0, "")

        M_fBuscaProgFer = 0

        Sql.Append("SELECT prfInicPerAquisitivo,prfFimPerAquisitivo,prfInicUsoFruicao,")
        Sql.Append(" prfDiasGozados,prfDiasAbono,prfDiasSaldo,prfDiasAntecipacao ")
        Sql.Append(" FROM PROGRAMACAO_FERIAS ")
        Sql.Append(" WHERE prfCodPessoa=" & PES.lCodPess)
        Sql.Append(" AND prfInicPerAquisitivo = " & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD))
        Sql.Append(" AND prfNroPeriodoGozo=" & pPeriodo)
        ' The descending order makes the first row the one with the latest start of use when
        ' several rows match.
        Sql.Append(" ORDER BY prfInicPerAquisitivo DESC, prfInicUsoFruicao DESC")

        ObsReg = goCnxA.Execute(Sql.ToString())
        If Not ObsReg.EOF Then

            ' Dates are stored in HPF as dd/MM/yyyy text, not as Date values.
            HPF.dtIniAqs = CDate(ObsReg.Fields("prfInicPerAquisitivo").Value).ToString("dd/MM/yyyy")
            HPF.dtFimAqs = CDate(ObsReg.Fields("prfFimPerAquisitivo").Value).ToString("dd/MM/yyyy")

            HPF.DGozo = oDll.CR_fFormataValor(ObsReg.Fields("prfDiasGozados").Value)
            HPF.Abono = oDll.CR_fFormataValor(ObsReg.Fields("prfDiasAbono").Value)
            HPF.Saldo = oDll.CR_fFormataValor(ObsReg.Fields("prfDiasSaldo").Value)
            HPF.Antecip = oDll.CR_fFormataValor(ObsReg.Fields("prfDiasAntecipacao").Value)

            ' Se caso for o periodo 2  carregar dias gozados do perido 1 que caiu na competencia            
            If pPeriodo = 2 Then

                ' For period 2, the period-1 figures of the same acquisition period are added on
                ' top, so HPF covers both periods.
                Sql.Clear()

                Sql.Append("SELECT prfInicPerAquisitivo,prfFimPerAquisitivo,prfInicUsoFruicao,")
                Sql.Append(" prfDiasGozados,prfDiasAbono,prfDiasSaldo,prfDiasAntecipacao ")
                Sql.Append(" FROM PROGRAMACAO_FERIAS ")
                Sql.Append(" WHERE prfCodPessoa=" & PES.lCodPess)
                Sql.Append(" AND prfInicPerAquisitivo = " & oDll.CR_FormatData(FER.dtIniAqs, M_iClasseBD))
                Sql.Append(" AND prfNroPeriodoGozo=" & 1)
                Sql.Append(" ORDER BY prfInicPerAquisitivo DESC, prfInicUsoFruicao DESC")

                ' The recordset is closed before the variable is reused, so only one stays open at
                ' a time.
                ObsReg.Close()
                ObsReg = Nothing
                ObsReg = goCnxA.Execute(Sql.ToString())
                If Not ObsReg.EOF Then
                    HPF.DGozo += oDll.CR_fFormataValor(ObsReg.Fields("prfDiasGozados").Value)
                    HPF.Abono += oDll.CR_fFormataValor(ObsReg.Fields("prfDiasAbono").Value)
                Else
                    ' Caso não ache, ir no histórico da ferias gozo
                    Sql.Clear()
                    ' This history query filters only by person and period 1, not by acquisition
                    ' start. Its descending order takes the most recent period-1 record. Only the
                    ' days used are added here; abono is not.
                    Sql.Append("SELECT * FROM HIST_FERIAS_GOZO  ")
                    Sql.Append(" WHERE hfgCodPessoa=" & PES.lCodPess)
                    Sql.Append(" AND hfgNroPeriodoGozo = " & 1)
                    Sql.Append(" ORDER BY hfgInicPerAquisitivo DESC, hfgInicUsofruicao DESC")
                    ObsReg.Close()
                    ObsReg = Nothing
                    ObsReg = goCnxA.Execute(Sql.ToString())
                    If Not ObsReg.EOF Then
                        HPF.DGozo += oDll.CR_fFormataValor(ObsReg.Fields("hfgDiasGozados").Value)
                    End If
                End If

            End If

            ' The result is 1 whenever the first query found a row, whatever the period-1 lookups
            ' return.
            M_fBuscaProgFer = 1
        End If
L0:
        ' L0 runs on both the normal and the error path. The Nothing check covers an Execute that
        ' failed before the recordset was assigned.
        If Not ObsReg Is Nothing Then ObsReg.Close()
        ObsReg = Nothing
        Exit Function
L1:
        M_fMsgErro(Err.Number, Err.Description, 0, "Busca Programação de Férias")
        M_fBuscaProgFer = -1
        Resume L0
    End Function
    ''' <summary>
    ''' Returns prfDiasAbono for the given person, acquisition start and period. The error path does
    ''' not change the result, so an error and a missing row both return 0.
    ''' </summary>
    Public Function M_fBuscaProgFerDiasAbono(pCodPess As Int32, pInicPerAquisitivo As String, ByVal pPeriodo As Short) As Double
        ' O Parametro pPeriodo contem qual é o periodo a ser levantado.
        ' OBJETIVO: SE RETORNA É PORQUE TEM UM LANÇAMENTO VERIFICADO PARA AQUELE PERIO AQUISITIVO ESPECÍFICO, CASO CONTRÁRIO TODOS OS DIAS SERÃO CALCULADOS 

        Dim ObsReg As ADODB.Recordset
        On Error GoTo L1
        Dim Sql As New StringBuilder

        M_fMsgErro(0, "", 0, "")

        M_fBuscaProgFerDiasAbono = 0

        Sql.Append("SELECT * ")
        Sql.Append(" FROM PROGRAMACAO_FERIAS ")
        Sql.Append(" WHERE prfCodPessoa=" & pCodPess)
        Sql.Append(" AND prfInicPerAquisitivo = " & oDll.CR_FormatData(pInicPerAquisitivo, M_iClasseBD))
        Sql.Append(" AND prfNroPeriodoGozo=" & pPeriodo)

        ObsReg = goCnxA.Execute(Sql.ToString())
        If Not ObsReg.EOF Then
            M_fBuscaProgFerDiasAbono = oDll.CR_fFormataValor(ObsReg.Fields("prfDiasAbono").Value)
        End If
L0:
        If Not ObsReg Is Nothing Then ObsReg.Close()
        ObsReg = Nothing
        Exit Function
L1:
        M_fMsgErro(Err.Number, Err.Description, 0, "Busca Programação de Férias Específica")
        Resume L0
    End Function

    ''' <summary>
    ''' Loads the most recent acquisition history row of the person into HPA. The descending order
    ''' on hfaInicPerAquisitivo makes the first row the latest.
    ''' </summary>
    Public Function M_fBuscaHistAqs(ByVal pCodPess As Integer) As Short
        'faz a busca do historico do aquisitivo
        Dim ObsReg As ADODB.Recordset
        Dim Sql As New StringBuilder
        On Error GoTo L1

        M_fMsgErro(0, "", 0, "")

        M_fBuscaHistAqs = 0

        Sql.Append("SELECT hfaInicPerAquisitivo,hfaFimPerAquisitivo,hfaQtdeDiasDireito,hfaDiasSaldo,hfaDiasAntecipacao  ")
        Sql.Append(" FROM HIST_FERIAS_AQS WHERE ")
        Sql.Append(" hfaCodPessoa=" & pCodPess)
        Sql.Append(" ORDER BY hfaInicPerAquisitivo DESC")

        ObsReg = goCnxA.Execute(Sql.ToString())
        If Not ObsReg.EOF Then

            HPA.dtIniAqs = CDate(ObsReg.Fields("hfaInicPerAquisitivo").Value).ToString("dd/MM/yyyy")
            HPA.dtFimAqs = CDate(ObsReg.Fields("hfaFimPerAquisitivo").Value).ToString("dd/MM/yyyy")
            ' DirMax takes the raw column value without CR_fFormataValor, unlike Saldo and
            ' Antecip.
            HPA.DirMax = (ObsReg.Fields("hfaQtdeDiasDireito").Value)
            HPA.Saldo = oDll.CR_fFormataValor(ObsReg.Fields("hfaDiasSaldo").Value)
            HPA.Antecip = oDll.CR_fFormataValor(ObsReg.Fields("hfaDiasAntecipacao").Value)
            M_fBuscaHistAqs = 1
        End If
L0:
        If Not ObsReg Is Nothing Then ObsReg.Close()
        ObsReg = Nothing

        Exit Function
L1:
        M_fMsgErro(Err.Number, Err.Description, 0, "Busca Histórico de Férias")
        M_fBuscaHistAqs = -1

        Resume L0
    End Function

    ''' <summary>
    ''' Returns, as text, the end date of the acquisition period that starts on pInicPerAquisitivo.
    ''' It returns an empty string when no row is found or on error.
    ''' </summary>
    Public Function M_fBuscaFimProxAqs(ByVal pCodPessoa As Integer, pInicPerAquisitivo As String) As String
        Dim ObsReg As ADODB.Recordset
        Dim Sql As New StringBuilder

        M_fBuscaFimProxAqs = ""

        On Error GoTo L1

        M_fMsgErro(0, "", 0, "")

        Sql.Append("SELECT hfaFimPerAquisitivo FROM HIST_FERIAS_AQS WHERE ")
        Sql.Append(" hfaCodPessoa=" & pCodPessoa)
        Sql.Append(" AND hfaInicPerAquisitivo=" & oDll.CR_FormatData(pInicPerAquisitivo, M_iClasseBD))

        ObsReg = goCnxA.Execute(Sql.ToString())
        If Not ObsReg.EOF Then
            ' Concatenating with an empty string turns a DBNull column into an empty string
            ' instead of raising an error.
            M_fBuscaFimProxAqs = "" & ObsReg.Fields("hfaFimPerAquisitivo").Value
        End If
L0:
        If Not ObsReg Is Nothing Then ObsReg.Close()
        ObsReg = Nothing

        Exit Function
L1:
        M_fMsgErro(Err.Number, Err.Description, 0, "Busca Histórico Fim e Próximo Per. Aqs.")
        M_fBuscaFimProxAqs = ""
        Resume L0

    End Function

    ''' <summary>
    ''' Returns the company's legal name, or an empty string when no row is found or on any failure.
    ''' </summary>
    Public Function M_f77BuscaEmpNome(ByVal pCodEmp As String) As String
        Dim ObsReg As ADODB.Recordset

        'busca nome da empresa
        M_f77BuscaEmpNome = ""
        On Error Resume Next
        ObsReg = goCnxA.Execute("SELECT empRazaoSocial FROM EMPRESA WHERE empCodEmpresa = '" & Replace("" & pCodEmp, "'", "''") & "'")
        If Not ObsReg.EOF Then
            M_f77BuscaEmpNome = "" & ObsReg.Fields("empRazaoSocial").Value
        End If
        ObsReg.Close()
        ObsReg = Nothing

    End Function

    Public Function M_fCarregaOcorrAprop(ByVal pCodPessoa As Integer) As Boolean
        '/// carrega as ocorrencias existentes na apropriadora para
        '/// evitar que sejam calculadas novamente
        On Error GoTo L1

        M_fMsgErro(0, "", 0, "")
        Dim ObsReg As ADODB.Recordset
        Dim vBaseCalc, vValor As Double
        Dim vCampo0, vCampo1, vCampo2 As Field

        Dim Sql As New StringBuilder

        ' The rows are limited to the current competence, sheet code, complement flag and vigência
        ' start in FPG, so only this run's entries are loaded.
        Sql.Append("SELECT finCodigoRubrica, finValorReferencia, finValorMonetario")
        Sql.Append(" FROM FICHAFINANC_DETALHE ")
        Sql.Append(" WHERE finCodPessoa=" & pCodPessoa)
        Sql.Append(" AND finDataCompet=" & FPG.Competencia)
        Sql.Append(" AND finTipoFolha='" & FPG.CodFolhaApr & "'")
        Sql.Append(" AND finCaracFolha=" & FPG.FolhaComplem)
        Sql.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(FPG.DtIniVig, M_iClasseBD))
        Sql.Append(" ORDER BY finCodigoRubrica")
        ObsReg = goCnxA.Execute(Sql.ToString)

        'Passar a utilizar ponteiros para os campos para aumentar a performane da leitura de registros
        vCampo0 = ObsReg.Fields(0)
        vCampo1 = ObsReg.Fields(1)
        vCampo2 = ObsReg.Fields(2)

        Do Until ObsReg.EOF
            ' Proc is set to 0 for each rubric found. Campo(0) receives the reference value and
            ' Campo(1) the monetary value.
            BRB(vCampo0.Value).Proc = 0
            vValor = oDll.CR_fFormataValor(vCampo1.Value)
            vBaseCalc = oDll.CR_fFormataValor(vCampo2.Value)

            ' The accumulator call uses mode 2, and its return value is not checked.
            BRB(vCampo0.Value).Campo(0) = vValor
            BRB(vCampo0.Value).Campo(1) = vBaseCalc

            'grava acumulador
            Dim iRet As Short = M_fAcumulaBase(vCampo0.Value, vBaseCalc, vValor, 2)

            ObsReg.MoveNext()
        Loop

        M_fCarregaOcorrAprop = True

L0:
        If Not ObsReg Is Nothing Then ObsReg.Close()
        ObsReg = Nothing

        Exit Function
L1:
        M_fMsgErro(Err.Number, Err.Description, 0, "Carga Ocorr. da Apropriadora")
        M_fCarregaOcorrAprop = False
        Resume L0

    End Function


    ''' <summary>
    ''' Deletes calculation memory for the person, competence, primary and secondary sheet codes,
    ''' complement flag and the given vigência date. It returns True when done, False on error.
    ''' </summary>
    Public Function M_fLimpaMemCalc(ByVal pCodPessoa, pDtIniVig) As Boolean
        'limpa tabela MEMORIA_CALCULO
        'como a limpeza acontece antes de efetuar os calculos a gravacao do objeto
        'pode ser feito imediatamente para evitar problema de travamento
        On Error GoTo L0
        M_fMsgErro(0, "", 0, "")
        Dim Sql As New StringBuilder
        Sql.Append("DELETE FROM MEMORIA_CALCULO WHERE memCodPessoa=" & pCodPessoa)
        Sql.Append(" AND memDataCompet=" & FPG.Competencia)
        Sql.Append(" AND memTipoFolha='" & FPG.CodFolhaApr & "'")
        Sql.Append(" AND memTipoFolhaSecund='" & FPG.CodFolha & "'")
        Sql.Append(" AND memCaracFolha=" & FPG.FolhaComplem)
        Sql.Append(" AND memDtInicVigencia = " & oDll.CR_FormatData(pDtIniVig, M_iClasseBD))
        ' The statement is executed directly on the connection with options -1, and no recordset
        ' is kept.
        goCnxA.Execute(Sql.ToString, , -1)

        ' Returning here keeps a successful run from falling into the error handler at L0.
        Return True
L0:
        ' Any error jumps straight to this point, reports the message and returns False.
        M_fMsgErro(Err.Number, Err.Description, 0, "Limpa Memória de Cálculo")
        Return False
    End Function

End Module
