Imports ZENLERIO

''' <summary>
''' Commands of the rule language (CALL 5010 with a return type other than 0/1/2) 34 to 68, each
''' run from a compiled rule of builtin_comandos1.sql: results in the VRs pushed as arguments or
''' in the tables the command writes.
''' </summary>
Public Class BuiltinComandos1Tests

    Private Shared Sub Inicializa()
        Banco.InicializaRegras("builtin_comandos1.sql")
        M_PdrLib.PES.lCodPess = 7
        M_PdrLib.FPG.CodEmpresa = "001"
        M_PdrLib.oFAD.CR_CodEmpresa = "001"
        M_PdrLib.FPG.DtIniVigOrig = "01/03/2024"
        M_PdrLib.M_dDtIniVig = #3/1/2024#
        M_PdrLib.M_dDtFimVig = #3/31/2024#
        M_PdrLib.M_dDtFimVigOrig = #3/31/2024#
        M_PdrLib.M_dDtPagto = "05/04/2024"
        M_PdrLib.PES.dtAdmissao = "01/01/2015"
    End Sub

    Private Shared Sub Roda(ByVal pRegra As String)
        Assert.True(M_PdrLib.M_f76SoftCalc(pRegra) = 0, pRegra & ": " & M_PdrLib.Erro.Descricao)
    End Sub

    ''' <summary>A termination on pResc, or with notice from pIni (indemnified) / ending pFim (worked).</summary>
    Private Shared Sub Rescisao(ByVal pResc As String, ByVal pDias As Single, ByVal pInden As Short, ByVal pIni As String, ByVal pFim As String)
        M_PdrLib.RSC.dtResc = pResc
        M_PdrLib.RSC.DiasAviso = pDias
        M_PdrLib.RSC.AvInden = pInden
        M_PdrLib.RSC.dtIniAvi = pIni
        M_PdrLib.RSC.dtFimAvi = pFim
    End Sub

    <Fact>
    Public Sub ComandosDeRubrica()
        Inicializa()
        ' SETDECIMAIS(340, Valor, 1): the later store of 12,3456 keeps one decimal.
        Roda("C034")
        Assert.Equal(1, M_PdrLib.BRB(340).Decim(1))
        Assert.Equal(12.3, M_PdrLib.BRB(340).Campo(1))

        ' SETPROCRFIXA(1) on fixed rubrica 360 (10 instalments, 3 paid): counter 4, old one logged.
        M_PdrLib.PES.sCodCargo = "C1" : M_PdrLib.PES.sCodLotacao = "L1" : M_PdrLib.PES.sCodSindicato = "S1"
        Assert.True(M_PdrLib.M_fMontaRFixa())
        Assert.True(M_PdrLib.M_f76GetRFixa(360))
        M_PdrLib.BRD(56).Num = 360
        Roda("C036")
        Assert.Equal(4, CInt(Banco.Valor("SELECT rfxContDesc FROM RUBRICA_FIXA WHERE rfxCodigoRubrica=360")))
        Assert.Equal(3, CInt(Banco.Valor("SELECT lrfContDescAnt FROM LOG_RUBFIXA WHERE lrfCodRubrica=360 AND lrfCriCodPessoa=7 AND lrfCodFolha='F1' AND lrfDtInicioVigencia='2024-03-01'")))
    End Sub

    <Fact>
    Public Sub ComandosDeBeneficio()
        Inicializa()
        ' CALCBENEFICIO("MED"): holder 300 at 40% to the employer, dependant 100 at 50%.
        Assert.True(M_PdrLib.M_fCarregaBenefEstend())
        M_PdrLib.PES.TpBenef = "T" : M_PdrLib.PES.DtNasc = "01/01/1980" : M_PdrLib.PES.CPFNumeroDigito = "99988877766"
        M_PdrLib.FPG.CodFolhaApr = "FN"
        M_PdrLib.BRD(56).Num = 410
        Roda("C041")
        Assert.Equal(170, M_PdrLib.BVR(1).Num)
        Assert.Equal(230, M_PdrLib.BVR(2).Num)
        Assert.Equal(2, CInt(Banco.Valor("SELECT count(*) FROM FICHAFINANC_DETALHE_BENEF WHERE finCodPessoa=7 AND finCodigoRubrica=410 AND finCodBeneficio='MED' AND finCodFornecedor='PRE1' AND finTipoFolha='FN' AND finTipoFolhaSecund='F1' AND finDataCompet=202403 AND finDtInicVigencia='2024-03-01' AND finDtFimVigencia='2024-03-31' AND finDataPagto='2024-04-05' AND finBenefCPFTitular='99988877766'")))
        Assert.Equal(180D, CDec(Banco.Valor("SELECT finValorMonetario FROM FICHAFINANC_DETALHE_BENEF WHERE finNroDependente=0 AND finBenefCPF='99988877766' AND finBenefDataNascimento='1980-01-01'")))
        Assert.Equal(50D, CDec(Banco.Valor("SELECT finValorMonetario FROM FICHAFINANC_DETALHE_BENEF WHERE finNroDependente=1 AND finBenefCPF='11122233344' AND finBenefDataNascimento='2015-06-10'")))

        ' ENQUADRABENEF("VT", 01/03/2024, base 800, valor 200): band 2 of 2024, 200*8/100+10-4 = 22, ceiling 20.
        Roda("C060")
        Assert.Equal(20, M_PdrLib.BVR(14).Num)
        Assert.Equal(21, M_PdrLib.BVR(15).Num)
        ' Base 1200 is above every band of 2024; the older 2023 band does not apply.
        Roda("C060A")
        Assert.Equal(0, M_PdrLib.BVR(14).Num)
        Assert.Equal(0, M_PdrLib.BVR(15).Num)

        ' CALCBENEFICIO("MED%T"): no band of table T reaches 110 months of service, so the employer pays nothing.
        M_PdrLib.FPG.DtFimVig = "31/03/2024"
        Roda("C041A")
        Assert.Equal(0, M_PdrLib.BVR(1).Num)
        Assert.Equal(400, M_PdrLib.BVR(2).Num)
    End Sub

    <Fact>
    Public Sub ComandosDeDados()
        Inicializa()
        ' BUSCAMOVIMENTO: March movements of the rubricas of base 900 (101, 102) summed.
        Roda("C046")
        Assert.Equal(15, M_PdrLib.BVR(3).Num)
        Assert.Equal(120.75, M_PdrLib.BVR(4).Num)

        ' GRAVASTATUS(5, 2,5, 15/02/2024, "ATIVO") inserts the status row.
        Roda("C048")
        Assert.Equal("2.5|ATIVO|2024-02-15", Banco.Valor("SELECT pstValorNumerico || '|' || pstValorString || '|' || pstValorData FROM PESSOA_STATUS WHERE pstCodPessoa=7 AND pstNroParametro=5"))

        ' BUSCASTATUS(8): the person's row, not person 8's.
        Roda("C049")
        Assert.Equal(42.75, M_PdrLib.BVR(5).Num)
        Assert.Equal("20/11/2023", M_PdrLib.BVR(6).Data)
        Assert.Equal("XYZ", M_PdrLib.BVR(7).Str)

        ' SALVADADOS: a new REM_LOG_DADOS row of competência 202403.
        Roda("C055")
        Assert.Equal("202403|F1|0|2024-03-01|12.5|OK|2024-03-10", Banco.Valor("SELECT Competencia || '|' || CodFolha || '|' || CaracFolha || '|' || DataInicioVigencia || '|' || ValorNumerico || '|' || ValorTexto || '|' || ValorData FROM REM_LOG_DADOS WHERE CodPessoa=7 AND Identificador='BONUS'"))

        ' BUSCADADOS(…, "meta"): the identifier is looked up upper-cased.
        Roda("C056")
        Assert.Equal(77.25, M_PdrLib.BVR(8).Num)
        Assert.Equal("15/02/2024", M_PdrLib.BVR(9).Data)
        Assert.Equal("ALTO", M_PdrLib.BVR(10).Str)

        ' BUSCAGRADE (custom CST0007): latest change in 01/01-31/03/2024 (05/03: 4, 6), last before it 01/06/2023.
        M_PdrLib.M_CSTGLB = "CST0007"
        Roda("C058")
        Assert.Equal(4, M_PdrLib.BVR(11).Num)
        Assert.Equal("6", M_PdrLib.BVR(12).Str)
        Assert.Equal("01/06/2023", M_PdrLib.BVR(13).Data)
        M_PdrLib.M_CSTGLB = ""
    End Sub

    <Fact>
    Public Sub ComandosDeEstabilidadeComAfastamento()
        Inicializa()
        ' ESTSERVMILITAR("SM"): termination 10/03/2024, stability to 18/05/2024, periods from day 5.
        Rescisao("10/03/2024", 0, 0, "", "")
        M_PdrLib.PES.dtIniAqs = "05/02/2020"
        Roda("C062")
        Assert.Equal("18/05/2024", M_PdrLib.BVR(1).Data)
        Assert.Equal("SM", M_PdrLib.BVR(2).Str)
        Assert.Equal(3, M_PdrLib.BVR(3).Num)
        Assert.Equal(2, M_PdrLib.BVR(4).Num)
        Assert.Equal(69, M_PdrLib.BVR(5).Num)
        ' Acquisition day 31 is taken as 29/02 in February.
        M_PdrLib.PES.dtIniAqs = "31/01/2020"
        Roda("C062")
        Assert.Equal(3, M_PdrLib.BVR(4).Num)

        ' ESTGESTANTE("GE"): 30 days of indemnified notice from 01/03/2024 (to 30/03), stability to 10/06/2024, day 20.
        Rescisao("01/03/2024", 30, 1, "01/03/2024", "")
        M_PdrLib.PES.dtIniAqs = "20/01/2020"
        Roda("C063")
        Assert.Equal("S", M_PdrLib.BVR(1).Str)
        Assert.Equal("01/12/2023", M_PdrLib.BVR(2).Data)
        Assert.Equal("10/06/2024", M_PdrLib.BVR(3).Data)
        Assert.Equal("GE", M_PdrLib.BVR(4).Str)
        Assert.Equal(2, M_PdrLib.BVR(5).Num)
        Assert.Equal(3, M_PdrLib.BVR(6).Num)
        Assert.Equal(72, M_PdrLib.BVR(7).Num)
        M_PdrLib.PES.dtIniAqs = "31/01/2020"
        Roda("C063")
        Assert.Equal(2, M_PdrLib.BVR(6).Num)

        ' ESTACIDTRABPREV("AT"): worked notice ending 15/04/2024, stability to 05/08/2024, day 10.
        Rescisao("15/03/2024", 30, 0, "16/03/2024", "15/04/2024")
        M_PdrLib.PES.dtIniAqs = "10/06/2019"
        Roda("C064")
        Assert.Equal("05/08/2024", M_PdrLib.BVR(1).Data)
        Assert.Equal("AT", M_PdrLib.BVR(2).Str)
        Assert.Equal(3, M_PdrLib.BVR(3).Num)
        Assert.Equal(4, M_PdrLib.BVR(4).Num)
        Assert.Equal(112, M_PdrLib.BVR(5).Num)
        ' Notice ending 15/05 with acquisition day 31: the last anniversary is 30/04.
        Rescisao("15/04/2024", 30, 0, "16/04/2024", "15/05/2024")
        M_PdrLib.PES.dtIniAqs = "31/01/2020"
        Roda("C064")
        Assert.Equal(2, M_PdrLib.BVR(4).Num)
    End Sub

    <Fact>
    Public Sub ComandosDeEstabilidadePorParametro()
        Inicializa()
        M_PdrLib.PES.DtNasc = "01/01/1970"
        ReDim M_PdrLib.Cmp(2)
        M_PdrLib.Cmp(0).NroCmp = 12 : M_PdrLib.Cmp(0).Valor = "12/09/2024"
        M_PdrLib.Cmp(1).NroCmp = 13 : M_PdrLib.Cmp(1).Valor = "N"
        M_PdrLib.Cmp(2).NroCmp = 14 : M_PdrLib.Cmp(2).Valor = "05/03/2024"

        ' ESTAPOSENTADORIA(1): termination 20/03/2024, admission 01/02/2010, planned retirement 12/09/2024 (user field 12), day 25.
        M_PdrLib.PES.dtAdmissao = "01/02/2010"
        Rescisao("20/03/2024", 0, 0, "", "")
        M_PdrLib.PES.dtIniAqs = "25/07/2018"
        Roda("C065")
        Assert.Equal(176, M_PdrLib.BVR(4).Num)
        Assert.Equal(6, M_PdrLib.BVR(5).Num)
        Assert.Equal(5, M_PdrLib.BVR(6).Num)
        Assert.Equal("12/09/2024", M_PdrLib.BVR(7).Data)
        Assert.Equal("N", M_PdrLib.BVR(8).Str)
        ' Acquisition day 31 is taken as 29/02 and 30/04 in the shorter months.
        M_PdrLib.PES.dtIniAqs = "31/01/2020"
        Roda("C065")
        Assert.Equal(5, M_PdrLib.BVR(5).Num)

        ' ESTELEICOESDIRETORIA(1): termination 10/04/2024, grace 165 days from 01/02/2024 (15/07/2024), day 5.
        Rescisao("10/04/2024", 0, 0, "", "")
        M_PdrLib.PES.dtIniAqs = "05/03/2017"
        Roda("C066")
        Assert.Equal(96, M_PdrLib.BVR(5).Num)
        Assert.Equal(3, M_PdrLib.BVR(6).Num)
        Assert.Equal(4, M_PdrLib.BVR(7).Num)
        Assert.Equal("01/02/2024", M_PdrLib.BVR(8).Str)
        ' Termination 10/03 with acquisition day 31: the anniversaries fall on 29/02 and 30/04.
        Rescisao("10/03/2024", 0, 0, "", "")
        M_PdrLib.PES.dtIniAqs = "31/01/2020"
        Roda("C066")
        Assert.Equal(5, M_PdrLib.BVR(6).Num)

        ' ESTRETORNOFERIAS(1): last vacation ended 01/03/2024, + 60 days = 30/04/2024; termination 20/03/2024, day 12.
        Rescisao("20/03/2024", 0, 0, "", "")
        M_PdrLib.PES.dtIniAqs = "12/08/2016"
        Roda("C067")
        Assert.Equal(41, M_PdrLib.BVR(1).Num)
        Assert.Equal(2, M_PdrLib.BVR(2).Num)
        Assert.Equal(1, M_PdrLib.BVR(3).Num)
        Assert.Equal("01/03/2024", M_PdrLib.BVR(4).Data)
        M_PdrLib.PES.dtIniAqs = "31/01/2020"
        Roda("C067")
        Assert.Equal(1, M_PdrLib.BVR(2).Num)

        ' ESTLICCASAMENTO: wedding 05/03/2024 (user field 14) + 90 days = 03/06/2024; termination 25/03/2024, day 18.
        Rescisao("25/03/2024", 0, 0, "", "")
        M_PdrLib.PES.dtIniAqs = "18/04/2017"
        Roda("C068")
        Assert.Equal("05/03/2024", M_PdrLib.BVR(1).Data)
        Assert.Equal(2, M_PdrLib.BVR(2).Num)
        Assert.Equal(3, M_PdrLib.BVR(3).Num)
        Assert.Equal(70, M_PdrLib.BVR(4).Num)
        M_PdrLib.PES.dtIniAqs = "31/01/2020"
        Roda("C068")
        Assert.Equal(2, M_PdrLib.BVR(3).Num)
    End Sub

End Class
