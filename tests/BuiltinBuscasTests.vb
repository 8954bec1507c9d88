Imports ZENLERIO

''' <summary>
''' The numeric built-ins of table lookups and history (5010 Oper1=1) run from compiled rules of
''' builtin_buscas.sql, for person 7 after the loads a calculation makes for a person.
''' </summary>
Public Class BuiltinBuscasTests

    Private Shared Sub Inicializa()
        Banco.InicializaRegras("builtin_buscas.sql")
        M_PdrLib.PES.lCodPess = 7
        M_PdrLib.PES.sTpPessoa = "E"
        M_PdrLib.PES.iSituacao = 1
        ReDim M_PdrLib.M_vSituacao(1)
        M_PdrLib.M_vSituacao(1) = -1
        M_PdrLib.FPG.CodEmpresa = "001"
        M_PdrLib.FPG.CodFolhaApr = "F1"
        M_PdrLib.FPG.CompetOriginal = 202403
        M_PdrLib.FPG.DtFimVig = "31/03/2024"
        M_PdrLib.FPG.DtFimVigOrig = "31/03/2024"
        M_PdrLib.M_dDtIniVig = New Date(2024, 3, 1)
        M_PdrLib.M_dDtFimVig = New Date(2024, 3, 31)
        M_PdrLib.BRD(29).Data = "01/03/2024"
        M_PdrLib.BRD(79).Data = "01/03/2024"
        M_PdrLib.BRD(10).Str = "E"
        M_PdrLib.BRD(25).Str = "M"
        M_PdrLib.BRD(26).Str = "C"
        Assert.Equal(0, M_PdrLib.M_fCarregaRubTotaliza(7))
        Assert.Equal(0, M_PdrLib.M_fCarregaTbFxValores("001", "31/03/2024"))
        Assert.True(M_PdrLib.M_fMontaCmpUsr())
    End Sub

    Private Shared Sub Roda(ByVal pRegra As String)
        Assert.Equal(0, M_PdrLib.M_f76SoftCalc(pRegra))
        Assert.False(M_PdrLib.M_fMaqRTErro, pRegra & ": " & M_PdrLib.Erro.Descricao)
    End Sub

    <Fact>
    Public Sub HistoricoDaFichaFinanceira()
        Inicializa()
        ' The loader registered R500, the rubrica of the four calls, once for the preload.
        Assert.Equal(New Short() {500}, M_PdrLib.BRHdr)

        Roda("B014")
        Assert.Equal(1500, M_PdrLib.BRB(114).Campo(1))
        ' 01/12/2021 is before the preloaded 01/01/2022-30/04/2024: read from FICHAFINANC_DETALHE.
        Roda("B014A")
        Assert.Equal(900, M_PdrLib.BRB(116).Campo(1))
        Roda("B015")
        Assert.Equal(3700, M_PdrLib.BRB(115).Campo(1))
        ' CST0004, sheet "@01/12/2023": every sheet of 12/2023 to 02/2024 from memory.
        M_PdrLib.M_CSTGLB = "CST0004"
        Roda("B015A")
        Assert.Equal(4050, M_PdrLib.BRB(117).Campo(1))
        M_PdrLib.M_CSTGLB = ""
        Roda("B020")
        Assert.Equal(1850, M_PdrLib.BRB(120).Campo(1))
        ' March of 2023 (memory) and of 2021 (table) end on their own month's last day, not on 31/03/2024.
        Roda("B020A")
        Assert.Equal(0, M_PdrLib.BRB(122).Campo(1))
        Roda("B020B")
        Assert.Equal(0, M_PdrLib.BRB(123).Campo(1))
        ' The latest earlier folha of F2 does not define R500; the F1 one of 02/2024 is read.
        Roda("B021")
        Assert.Equal(30, M_PdrLib.BRB(121).Campo(0))

        ' (1000 + 1200 + 1500 + 350) / 3, one memory row per month.
        M_PdrLib.BRD(56).Num = 129
        Roda("B029")
        Assert.Equal(1350, M_PdrLib.BRB(129).Campo(1))
        Assert.Equal("202312:1000:1000,202401:1200:1200,202402:1850:1850",
            CStr(Banco.Valor("SELECT string_agg(memCol10 || ':' || memCol12 || ':' || memCol13, ',' ORDER BY memCol10) FROM MEMORIA_CALCULO" &
                             " WHERE memCodPessoa=7 AND memTipoFolha='F1' AND memDataCompet=202403 AND memCol08=129 AND memCol09=500 AND memCol11=10003")))
    End Sub

    <Fact>
    Public Sub TabelasDeFaixaIndicesECampoDeUsuario()
        Inicializa()
        ' Band 2 of the 01/2024 vigência: 2800 x 7,5 / 100 - 150.
        Roda("B018")
        Assert.Equal(60, M_PdrLib.BRB(118).Campo(1))
        Roda("B092")
        Assert.Equal(15, M_PdrLib.BRB(192).Campo(0))
        ' 1,5 x 100 / 10.
        Roda("B035")
        Assert.Equal(15, M_PdrLib.BRB(135).Campo(1))
        ' No UFIR row on 01/01/2024: the default factor 1,5.
        Roda("B035A")
        Assert.Equal(1.5, M_PdrLib.BRB(136).Campo(1))
        Roda("B038")
        Assert.Equal(12.5, M_PdrLib.BRB(138).Campo(1))
    End Sub

    <Fact>
    Public Sub DiasDeAfastamentoSituacaoEEscala()
        Inicializa()
        ' 01/01 to 10/01 and 15/02 to 20/03.
        Roda("B039")
        Assert.Equal(45, M_PdrLib.BRB(139).Campo(0))
        ' P1 01/03 to 05/03 and P2 (open) 20/03 to 31/03.
        Roda("B047")
        Assert.Equal(17, M_PdrLib.BRB(147).Campo(0))
        Roda("B054")
        Assert.Equal(3, M_PdrLib.BRB(154).Campo(0))
        ' 2h40 + 1h50.
        Roda("B093")
        Assert.Equal(4.5, M_PdrLib.BRB(193).Campo(0))
        ' Four days scheduled in 03/2024, 04/03 and 18/03 inside a situation.
        Roda("B082")
        Assert.Equal(2, M_PdrLib.BRB(182).Campo(0))
        ' By competência 04/2024, closing day 31, period ending 30/04: from 01/04, so the situation of
        ' 31/03 is outside and the one of code 1 on 01/04 is not an absence; 31/03 and 01/04 count.
        Banco.Executa("INSERT INTO CPA_PARAMETRO VALUES ('000', 3, '31')")
        M_PdrLib.FPG.DtFimVigOrig = "30/04/2024"
        Roda("B082A")
        Assert.Equal(2, M_PdrLib.BRB(183).Campo(0))
        ' The parameter would otherwise stay for the later tests.
        Banco.Executa("DELETE FROM CPA_PARAMETRO")
        M_PdrLib.M_DiaFechaApurFaltas = 0
    End Sub

    <Fact>
    Public Sub ValeTransporte()
        Inicializa()
        ' 2 trips x 20 days x (4,00 of L1 + 4,50 of L2), prices on 01/03.
        Roda("B033")
        Assert.Equal(340, M_PdrLib.BRB(133).Campo(1))
        ' L2 of supplier P2: 2 x 20 x the rise 5,00 - 4,50 within the period.
        Roda("B080")
        Assert.Equal(20, M_PdrLib.BRB(180).Campo(1))
    End Sub

    <Fact>
    Public Sub FeriasAvaliacaoEConsignado()
        Inicializa()
        Roda("B085")
        Assert.Equal(1, M_PdrLib.BRB(185).Campo(0))
        ' Deducted in 03, 04 and 05/2024.
        Roda("B088")
        Assert.Equal(1, M_PdrLib.BRB(188).Campo(0))
        ' Three instalments from 11/2023: 11/2023, 12/2023 and 01/2024.
        Roda("B088A")
        Assert.Equal(1, M_PdrLib.BRB(189).Campo(0))
        ' Item I1 (8 and 6) x 50% averaged, plus item I2 10 x 50%.
        Roda("B095")
        Assert.Equal(8.5, M_PdrLib.BRB(195).Campo(1))

        Roda("B099")
        Assert.Equal(0, M_PdrLib.BRB(199).Campo(1))
        Assert.Equal(1, M_PdrLib.BRB(199).Proc)
        Assert.Equal("P1:1:300,P2:2:150,P3:3:0",
            CStr(Banco.Valor("SELECT string_agg(ipdIdParcela || ':' || ipdStatusDesconto || ':' || ipdValorIncluidoNaFolha, ',' ORDER BY ipdIdParcela) FROM CONSIGALINX_INFORME_DETALHE")))
        Assert.Equal("P2:5:0,P3:5:0",
            CStr(Banco.Valor("SELECT string_agg(ipnIdParcela || ':' || ipnStatus || ':' || ipnEnviado, ',' ORDER BY ipnIdParcela) FROM CONSIGALINX_INFORME_NOTIFICA")))
    End Sub

    <Fact>
    Public Sub CargaRecusaBuscaSemRubrica()
        For Each iFuncao As Integer In {14, 15, 20, 29}
            Banco.CarregaDados("builtin_buscas.sql")
            Banco.Executa("UPDATE SIS_CODEXEC SET Constante='' WHERE CodOp=5010 AND Oper2=" & iFuncao)
            Dim oPdr As CRProcessadorLDR = Banco.NovoProcessador()
            Assert.False(oPdr.CR_Inicializa())
            Assert.Equal(1013, oPdr.CR_oCodErro)
            Assert.Equal("Código executável inválido! Traduza todas as regras!", oPdr.CR_oMsgErro)
        Next
    End Sub

End Class
