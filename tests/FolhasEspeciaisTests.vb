Imports System.Reflection
Imports System.Windows.Forms
Imports ZENLERIO

''' <summary>
''' Jobs J4-J6: CR_Calcula on the vacation folha FER, on the termination folha RES and on the
''' complementary F1 (CR_iCaracFolha = 1), and CR_CancelaCalculo undoing the first two, on
''' example/data/sample.sql + ferias_rescisao.sql, run as the host runs them. The processor asks
''' through message boxes; as the host's user, a timer presses the buttons queued in mBotoes.
''' </summary>
Public Class FolhasEspeciaisTests
    Implements IDisposable

    Private mRespostas As New List(Of Boolean)
    Private mBotoes As New Queue(Of String)
    Private mCaixas As New List(Of String)

    Public Sub New()
        Banco.CarregaDados("sample.sql")
        Banco.CarregaDados("ferias_rescisao.sql")
    End Sub

    ''' <summary>Empties the tables ferias_rescisao.sql and the tests fill and sample.sql leaves, for the next tests.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Banco.Executa("TRUNCATE PROGRAMACAO_FERIAS, SELECAO_RESCISAO, HIST_FERIAS_AQS, HIST_FERIAS_GOZO, SITUACAO_PESSOA," &
                      " LOG_CALCULO, CST_PONTO_MOVEL, SAU_CIPA_MEMBRO, LOTACAO, PARAM_FERIAS, HIST_AFASTAMENTO, HIST_LIC_PREMIO_GOZO")
    End Sub

    ''' <summary>A processor on folha pFolha of 03/2024 with the host's settings (and pAjuste's), initialised.</summary>
    Private Function NovoProcessador(ByVal pFolha As String, Optional ByVal pCaracFolha As Short = 0,
                                     Optional ByVal pAjuste As Action(Of CRProcessadorLDR) = Nothing) As CRProcessadorLDR
        Dim oPdr As CRProcessadorLDR = Banco.NovoProcessador()
        AddHandler oPdr.Resposta, Sub(s) mRespostas.Add(s)
        oPdr.CR_iCodFolha = pFolha
        oPdr.CR_iCaracFolha = pCaracFolha
        If pAjuste IsNot Nothing Then pAjuste(oPdr)
        Assert.True(oPdr.CR_Inicializa(), oPdr.CR_oMsgErro)
        oPdr.CR_iCodEmpresa = "001"
        oPdr.CR_iInterrompe = False
        oPdr.CR_aMatricula = 0
        Return oPdr
    End Function

    ''' <summary>Runs a job while a timer answers its message boxes.</summary>
    Private Sub Roda(ByVal pJob As Action)
        Using oTimer As New Timer With {.Interval = 50}
            AddHandler oTimer.Tick, AddressOf Responde
            oTimer.Start()
            pJob()
            oTimer.Stop()
        End Using
    End Sub

    ' Notes the text of an open message box (Mono keeps it in msgbox_text) and presses the next
    ' queued button ("Yes", "No"), or the first one.
    Private Sub Responde(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms
            If f.GetType().Name = "MessageBoxForm" Then
                mCaixas.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                Dim vBotao As List(Of Button) = f.Controls.OfType(Of Button)().ToList()
                Dim sBotao As String = If(mBotoes.Count > 0, mBotoes.Dequeue(), vBotao(0).Text)
                vBotao.Find(Function(b) b.Text = sBotao).PerformClick()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>The pay slip of a person in one folha, "rubrica:valor ...".</summary>
    Private Shared Function Ficha(ByVal pCodPessoa As Integer, ByVal pFolha As String, Optional ByVal pCaracFolha As Integer = 0) As String
        Return "" & Banco.Valor("SELECT string_agg(finCodigoRubrica || ':' || trim_scale(finValorMonetario), ' ' ORDER BY finCodigoRubrica)" &
                                " FROM FICHAFINANC_DETALHE WHERE finCodPessoa=" & pCodPessoa & " AND finTipoFolhaSecund='" & pFolha & "'" &
                                " AND finCaracFolha=" & pCaracFolha)
    End Function

    ''' <summary>The rows of a query as text: columns joined by " ", rows by ";".</summary>
    Private Shared Function Linhas(ByVal pColunas As String, ByVal pResto As String) As String
        Return "" & Banco.Valor("SELECT string_agg(concat_ws(' ', " & pColunas & "), ';') FROM " & pResto)
    End Function

    Private Shared Function Situacoes() As String
        Return Linhas("sitCodPessoa, to_char(sitDataInicio, 'DD/MM/YYYY'), to_char(sitDataFim, 'DD/MM/YYYY'), sitCodSituacao", "SITUACAO_PESSOA")
    End Function

    <Fact>
    Public Sub FeriasGravamReciboEHistoricosEOCancelamentoOsRestaura()
        Roda(Sub() NovoProcessador("FER").CR_Calcula(0))

        Assert.Equal({False}, mRespostas)
        Assert.Empty(mCaixas)
        ' Ana, 30 days from 11/03/2024: 3000 / 30 x 30, a third of it, INSS band 3 on 4000.
        Assert.Equal("50:378.82 100:3000 101:1000 900:4000 990:3621.18", Ficha(1, "FER"))
        Assert.Equal("11/03/2024 09/04/2024 08/03/2024", Linhas("to_char(fihDtInicVigencia, 'DD/MM/YYYY'), to_char(fihDtFimVigencia, 'DD/MM/YYYY'), to_char(fihDataPagto, 'DD/MM/YYYY')",
                                                              "FICHAFINANC_HEADER WHERE fihTipoFolhaSecund='FER'"))
        Assert.Equal("15/03/2023 14/03/2024 30 0", Linhas("to_char(hfaInicPerAquisitivo, 'DD/MM/YYYY'), to_char(hfaFimPerAquisitivo, 'DD/MM/YYYY'), hfaQtdeDiasDireito, hfaDiasSaldo", "HIST_FERIAS_AQS"))
        Assert.Equal("1 11/03/2024 09/04/2024 10/04/2024 30", Linhas("hfgNroPeriodoGozo, to_char(hfgInicUsoFruicao, 'DD/MM/YYYY'), to_char(hfgFimUsofruicao, 'DD/MM/YYYY'), to_char(hfgDataRetorno, 'DD/MM/YYYY'), hfgDiasGozados", "HIST_FERIAS_GOZO"))
        Assert.Equal("1 11/03/2024 09/04/2024 2", Situacoes())
        Assert.Equal("FER 11/03/2024 1 15/03/2023", Linhas("logTpFolha, to_char(logDataInicio, 'DD/MM/YYYY'), logSitAnterior, to_char(logDtIniPerAqsAnt, 'DD/MM/YYYY')", "LOG_CALCULO"))
        ' The next acquisition period begins; the last situation is "vacation".
        Assert.Equal("15/03/2024 2", Linhas("to_char(pffPerAquisitivo, 'DD/MM/YYYY'), mteUltSituacao", "PESSOA_FIS_FUNC, MATRICULA_EXTERNA WHERE pffCodPessoa=1 AND mteCodPessoa=1"))

        mRespostas.Clear()
        Roda(Sub() NovoProcessador("FER").CR_CancelaCalculo(0))

        Assert.Equal({False}, mRespostas)
        Assert.Equal("", Ficha(1, "FER"))
        Assert.Equal(0L, CLng(Banco.Valor("SELECT (SELECT count(*) FROM HIST_FERIAS_AQS) + (SELECT count(*) FROM HIST_FERIAS_GOZO) + (SELECT count(*) FROM LOG_CALCULO) + (SELECT count(*) FROM FICHAFINANC_HEADER WHERE fihTipoFolhaSecund='FER')")))
        Assert.Equal("1 11/03/2024 09/04/2024 1", Situacoes())
        Assert.Equal("15/03/2023 1", Linhas("to_char(pffPerAquisitivo, 'DD/MM/YYYY'), mteUltSituacao", "PESSOA_FIS_FUNC, MATRICULA_EXTERNA WHERE pffCodPessoa=1 AND mteCodPessoa=1"))
        Assert.Contains("Nro. de pessoas canceladas.: 1", Log())

        ' On a part-time schedule, with the 12 days of absence of ferias_faltas.sql: past 7 days
        ' the 18 days of entitlement lose half (parameter 12), so 9 days.
        Banco.CarregaDados("ferias_faltas.sql")
        Banco.Executa("UPDATE RGL_HORARIO SET TipoJornada=1")
        Roda(Sub() NovoProcessador("FER").CR_Calcula(0))
        Assert.Equal("50:90 100:900 101:300 900:1200 990:1110", Ficha(1, "FER"))

        ' Collective vacation (FolhaComplem 4) of 01-30/03 for Ana admitted 01/05/2023: 10 months, 25
        ' days; with restricted leave (parameter 7) 5 days of leave in March, RI(162): 3000 / 30 x 5.
        Banco.CarregaDados("sample.sql") : Banco.CarregaDados("ferias_rescisao.sql")
        Banco.Executa("INSERT INTO PARAMCALC (pclCodEmpresa, pclCodFolha, pclDtInicVigencia, pclDataCompetencia, pclCaracFolha, pclValidFolha, pclDtFimVigencia, pclDataPagto, pclReserva)" &
                      " VALUES ('001', 'FER', '2024-03-01', 202403, 4, 0, '2024-03-30', '2024-02-28', '0FER'); INSERT INTO PARAM_FERIAS VALUES (7, 1, 1, 0);" &
                      " UPDATE PESSOA_FUNC SET pfuDtInicioContrato='2023-05-01' WHERE pfuCodPessoa=1; UPDATE SIS_CODEXEC SET Oper1=162 WHERE CodRegra='FERIAS' AND Oper1=35")
        Roda(Sub() NovoProcessador("FER", 4).CR_Calcula(0))
        Assert.Equal("50:49.99 100:500 101:166.66 900:666.66 990:616.67", Ficha(1, "FER", 4))
        ' Bruno and Carla, after her, have no leave, so none to pay.
        Assert.Equal("", Ficha(2, "FER", 4) & Ficha(3, "FER", 4))
    End Sub

    <Fact>
    Public Sub ProvisaoDeFeriasDescontaAsFaltasDoPeriodoAquisitivo()
        Banco.CarregaDados("ferias_faltas.sql")
        Roda(Sub() NovoProcessador("F1", 0, Sub(p)
                                                p.CR_iCodCustom = "CST0218"
                                                p.CR_iDeducPAFeriasPerdido = True
                                            End Sub).CR_Calcula(0))

        Assert.Equal({False}, mRespostas)
        ' Ana's vested period: 60 + 40 - 20 h of absence in 03/2023-02/2024, 80 / (200 / 30) = 12
        ' days, band "up to 14": 6 days lost, 12 - 6 / 2,5 = 9,6 twelfths; 3000 / 12 x 9,6. Bruno
        ' and Carla have no vested period.
        Dim sProvisao As Func(Of String) = Function() Linhas("finCodPessoa, trim_scale(finValorReferencia), trim_scale(finValorMonetario)",
                                                              "FICHAFINANC_DETALHE WHERE finCodigoRubrica=130")
        Assert.Equal("1 9.6 2400", sProvisao())

        ' Without the deduction of forfeited periods: none is forfeited here, the same provision.
        Roda(Sub() NovoProcessador("F1", 0, Sub(p) p.CR_iCodCustom = "CST0218").CR_Calcula(0))
        Assert.Equal("1 9.6 2400", sProvisao())

        ' The period's only enjoyment on record, its third, begins after the payroll end: the
        ' provision stands, with CST0218 and with the default calculation (no absences taken off).
        Banco.Executa("INSERT INTO HIST_FERIAS_AQS (hfaCodPessoa, hfaInicPerAquisitivo, hfaFimPerAquisitivo, hfaQtdeDiasDireito, hfaDiasSaldo, hfaDiasAntecipacao) VALUES (1, '2023-03-15', '2024-03-14', 30, 10, 0);" &
                      " INSERT INTO HIST_FERIAS_GOZO (hfgCodPessoa, hfgInicPerAquisitivo, hfgNroPeriodoGozo, hfgInicUsoFruicao, hfgFimUsofruicao, hfgAbonoPecuniario, hfgDiasGozados) VALUES (1, '2023-03-15', 3, '2024-04-15', '2024-04-24', 0, 10)")
        Roda(Sub() NovoProcessador("F1", 0, Sub(p) p.CR_iCodCustom = "CST0218").CR_Calcula(0))
        Assert.Equal("1 9.6 2400", sProvisao())
        Roda(Sub() NovoProcessador("F1").CR_Calcula(0))
        Assert.Equal("1 12 3000", sProvisao())

        ' A part-time schedule: past 7 days of absence the period loses half its twelfths.
        Banco.Executa("UPDATE RGL_HORARIO SET TipoJornada=1")
        Roda(Sub() NovoProcessador("F1", 0, Sub(p) p.CR_iCodCustom = "CST0218").CR_Calcula(0))
        Assert.Equal("1 6 1500", sProvisao())

        ' The current period's schedule is open (its end is not a year on) with no enjoyment yet:
        ' the same provision.
        Banco.Executa("DELETE FROM HIST_FERIAS_GOZO; UPDATE HIST_FERIAS_AQS SET hfaFimPerAquisitivo='2024-03-10'")
        Roda(Sub() NovoProcessador("F1", 0, Sub(p) p.CR_iCodCustom = "CST0218").CR_Calcula(0))
        Assert.Equal("1 6 1500", sProvisao())
    End Sub

    <Fact>
    Public Sub RescisaoGravaReciboCadastroEPontoMovelEOCancelamentoDesfaz()
        Const sRescisao As String = "to_char(pffDtRescisao, 'DD/MM/YYYY'), pffCodMotivoSaida, pffRAISCausaResc, pffFGTSCausaResc, pffCAGEDCausaResc, pffCausaResc, pffAvisoIndenizado"
        Const sPontoMovel As String = "Tipo, to_char(DataProc, 'DD/MM/YYYY'), Email, DepName, ApiKey"
        ' Bruno, member of the CIPA: the user goes on with his termination.
        mBotoes.Enqueue("Yes")
        Roda(Sub() NovoProcessador("RES").CR_Calcula(0))

        Assert.Equal({"Colaborador tem estabilidade! Continua?"}, mCaixas)
        Assert.Equal({False}, mRespostas)
        ' 20 days of 5500 / 30, 10/12 of 5500 of vacation, INSS band 3 on the 20 days.
        Assert.Equal("50:338.81 110:3666.66 111:4583.33 900:3666.66 990:7911.18", Ficha(2, "RES"))
        Assert.Equal("2 20/03/2024 20/03/2024 3", Situacoes())
        Assert.Equal("20/03/2024 02 11 01 31 SJC 0", Linhas(sRescisao, "PESSOA_FIS_FUNC WHERE pffCodPessoa=2"))
        Assert.Equal("RES 20/03/2024 1 3", Linhas("logTpFolha, to_char(logDataInicio, 'DD/MM/YYYY'), logSitAnterior, mteUltSituacao", "LOG_CALCULO, MATRICULA_EXTERNA WHERE mteCodPessoa=2"))
        ' Ponto Móvel: his record since admission, and now the termination (Tipo 5).
        Assert.Equal("1 01/06/2021;5 20/03/2024 bruno.lima@consultoria.example Produção PM-001-1", Linhas(sPontoMovel, "(SELECT * FROM CST_PONTO_MOVEL ORDER BY Tipo) p"))

        mCaixas.Clear()
        mRespostas.Clear()
        Roda(Sub() NovoProcessador("RES").CR_CancelaCalculo(0))

        Assert.Empty(mCaixas)
        Assert.Equal({False}, mRespostas)
        Assert.Equal("", Ficha(2, "RES"))
        Assert.Equal("2 20/03/2024 20/03/2024 1", Situacoes())
        ' The termination fields are NULL again, the notice flag 0.
        Assert.Equal("0", Linhas(sRescisao, "PESSOA_FIS_FUNC WHERE pffCodPessoa=2"))
        Assert.Equal("0 1", Linhas("(SELECT count(*) FROM LOG_CALCULO), mteUltSituacao", "MATRICULA_EXTERNA WHERE mteCodPessoa=2"))
        Assert.Equal("6 20/03/2024 bruno.lima@consultoria.example Produção PM-001-1", Linhas(sPontoMovel, "CST_PONTO_MOVEL WHERE Tipo=6"))

        ' With the agents' integration on (module 9, option 20), his blank CPF fails its last step:
        ' the writes before it are undone too.
        Banco.Executa("INSERT INTO LIB_OPCAO_MODULO VALUES (9, 20, '1'); UPDATE PESSOA_FISICA SET pfiCPFNumeroDigito = '' WHERE pfiCodPessoa = 2")
        mBotoes.Enqueue("Yes")
        Roda(Sub() NovoProcessador("RES").CR_Calcula(0))
        Assert.Equal("2 20/03/2024 20/03/2024 1", Situacoes())
        Assert.Equal("0", Linhas(sRescisao, "PESSOA_FIS_FUNC WHERE pffCodPessoa=2"))
        Assert.Equal("0 1", Linhas("(SELECT count(*) FROM LOG_CALCULO), mteUltSituacao", "MATRICULA_EXTERNA WHERE mteCodPessoa=2"))
        Banco.Executa("DELETE FROM LIB_OPCAO_MODULO; UPDATE PESSOA_FISICA SET pfiCPFNumeroDigito = '12345678909' WHERE pfiCodPessoa = 2")

        ' CST0139 records the licença-prêmio of the period from 25/01/2024 to the notice end on
        ' 20/03/2024: one month, less the two of a paid leave in it, gives no days, not fewer.
        Banco.Executa("UPDATE SELECAO_RESCISAO SET rscFimAvisoPrevio='2024-03-20'; UPDATE PESSOA_FIS_FUNC SET pffPerAquisitivoLP='2024-01-25' WHERE pffCodPessoa=2;" &
                      " INSERT INTO HIST_AFASTAMENTO (hafCodPessoa, hafTipoAfastamento, hafDataInicioAfast, hafDataRetorno) VALUES (2, '05', '2024-01-26', '2024-03-01')")
        mBotoes.Enqueue("Yes")
        Roda(Sub() NovoProcessador("RES", 0, Sub(p) p.CR_iCodCustom = "CST0139").CR_Calcula(0))
        Assert.Equal("25/01/2024 0", Linhas("to_char(hlgInicPerAquisitivo, 'DD/MM/YYYY'), trim_scale(hlgNroDias)", "HIST_LIC_PREMIO_GOZO"))
    End Sub

    <Fact>
    Public Sub RescisaoPerguntaAoUsuario()
        Dim oPdr As CRProcessadorLDR = Nothing

        ' Stability, No: Bruno is skipped and nothing of his termination is written.
        mBotoes.Enqueue("No")
        Roda(Sub() NovoProcessador("RES").CR_Calcula(0))
        Assert.Equal({"Colaborador tem estabilidade! Continua?"}, mCaixas)
        Assert.Contains("** Cancelada: Colab. tem estabilidade!", Log())
        Assert.Equal("", Ficha(2, "RES"))
        Assert.Equal("", Situacoes())
        Assert.Equal(1L, CLng(Banco.Valor("SELECT count(*) FROM CST_PONTO_MOVEL")))

        ' The termination on 20/03/2024 is Ana's instead, during her vacation calculated in this
        ' competência.
        Roda(Sub() NovoProcessador("FER").CR_Calcula(0))
        Banco.Executa("UPDATE SELECAO_RESCISAO SET rscCodPessoa=1")
        Dim vAna As Action = Sub()
                                 oPdr = NovoProcessador("RES")
                                 oPdr.CR_Calcula(0)
                             End Sub
        ' "Interrompe?" Yes: the job ends at her.
        mCaixas.Clear()
        mBotoes.Enqueue("Yes")
        Roda(vAna)
        Assert.Equal({"Há Férias calculadas nesta competência! Interrompe?"}, mCaixas)
        Assert.Contains("** Cancelada: Férias calculadas na competência!", Log())
        Assert.Contains("** Cálculo interrompido por erro!", Log())
        Assert.Equal(101, oPdr.CR_aMatricula)
        ' No, and then "Rescisão para Colaborador em Férias! Continua?" Yes: her termination is
        ' calculated, 20 days of 3000 / 30 and 10/12 of 3000 of vacation, INSS on the 20 days.
        mCaixas.Clear()
        mBotoes.Enqueue("No") : mBotoes.Enqueue("Yes")
        Roda(vAna)
        Assert.Equal({"Há Férias calculadas nesta competência! Interrompe?", "Rescisão para Colaborador em Férias! Continua?"}, mCaixas)
        Assert.Contains("** Rescisão para Colaborador em férias - Matricula: 101", Log())
        Assert.Equal("50:158.82 110:2000 111:2500 900:2000 990:4341.18", Ficha(1, "RES"))
        Assert.Equal("1 11/03/2024 09/04/2024 2;1 20/03/2024 20/03/2024 3", Situacoes())
    End Sub

    <Fact>
    Public Sub ComplementarGravaADiferencaAoOriginal()
        Roda(Sub() NovoProcessador("F1", 1).CR_Calcula(0))

        Assert.Equal({False}, mRespostas)
        ' Ana: raise from 2800 to 3000 and its 5% ATS; overtime corrected from 20 to 10 hours, so
        ' 420 - 225 paid too much goes to DESCPGMA (800); the absence day since cancelled (93,33)
        ' comes back through DEVDESC (801); INSS on the difference of its base, 210 x 7,5%.
        Assert.Equal("1:200 50:15.75 60:10 800:195 801:93.33 900:210 990:194.25", Ficha(1, "F1", 1))
        ' Bruno and Carla: nothing changed; the original stays.
        Assert.Equal("", Ficha(2, "F1", 1) & Ficha(3, "F1", 1))
        Assert.Equal("1:2800 20:420 45:93.33 50:290.82 60:140 900:3266.67 990:2975.85", Ficha(1, "F1"))

        ' Without a DESCPGMA rubrica in the folha: 251 at Ana, and the job ends.
        Banco.Executa("DELETE FROM TIPOFOLHA_RUBRICA WHERE ttrCodigoRubrica=800")
        mRespostas.Clear()
        Dim oPdr As CRProcessadorLDR = NovoProcessador("F1", 1)
        oPdr.CR_Calcula(0)
        Assert.Equal({True}, mRespostas)
        Assert.Equal(251, oPdr.CR_oCodErro)
        Assert.Equal("DESCPGMA", oPdr.CR_oOndeOcorreu)
        Assert.Equal(101, oPdr.CR_aMatricula)
        Assert.Contains("** Vinculo: DESCPGMA sem rubrica!", Log())
        Assert.Equal("", Ficha(1, "F1", 1))
    End Sub

End Class
