Imports ZENLERIO

''' <summary>
''' Commands of the rule language (CALL with Oper1 = 3) and the numeric function 99, each run from
''' a compiled rule of tests/data/builtin_comandos2.sql on the person state a calculation of
''' folha F1, company 001, competência 03/2024 would have set.
''' </summary>
Public Class BuiltinComandos2Tests

    Private Shared Sub Inicializa()
        Banco.InicializaRegras("builtin_comandos2.sql")
        M_PdrLib.PES.lCodPess = 7
        M_PdrLib.PES.iNroFilial = 1
        M_PdrLib.PES.dtAdmissao = "15/01/2023"
        M_PdrLib.PES.dtIniAqs = "20/01/2023"
        M_PdrLib.PES.TpBenef = "T"
        M_PdrLib.PES.DtNasc = "10/05/1990"
        M_PdrLib.PES.CPFNumeroDigito = "98765432100"
        M_PdrLib.FPG.CodEmpresa = "001"
        M_PdrLib.FPG.CodFolhaApr = "F1"
        M_PdrLib.FPG.CompetOriginal = 202403
        M_PdrLib.FPG.DtIniVigOrig = "01/03/2024"
        M_PdrLib.FPG.DtFimVigOrig = "31/03/2024"
        M_PdrLib.FPG.DtFimVig = "31/03/2024"
        M_PdrLib.M_dDtIniVig = #3/1/2024#
        M_PdrLib.M_dDtFimVig = #3/31/2024#
        M_PdrLib.M_dDtFimVigOrig = #3/31/2024#
        M_PdrLib.F_dIniPesq = #3/1/2024#
        M_PdrLib.F_dFimPesq = #3/31/2024#
        M_PdrLib.BRD(17).Str = "H1"
        M_PdrLib.M_BuscaPerApurFaltas = False
    End Sub

    Private Shared Sub Executa(ByVal pRegra As String, ByVal pRubrica As Integer)
        M_PdrLib.BRD(56).Num = pRubrica
        Assert.Equal(0, M_PdrLib.M_f76SoftCalc(pRegra))
    End Sub

    <Fact>
    Public Sub EstabilidadeEAfastamentos()
        Inicializa()
        ' Indemnified notice of 30 days from 01/03: protection counted from 30/03 to 10/09/2024.
        M_PdrLib.RSC.DiasAviso = 30
        M_PdrLib.RSC.AvInden = 1
        M_PdrLib.RSC.dtIniAvi = "01/03/2024"
        Executa("B072", 720)
        Assert.Equal(164, M_PdrLib.BRB(720).Campo(0))
        Assert.Equal(6, M_PdrLib.BRB(720).Campo(1))
        Assert.Equal(5, M_PdrLib.BRB(721).Campo(0))
        Assert.Equal("10/09/2024", M_PdrLib.BRG(20).Data)
        ' Acquisition day 31: the anniversary before the base date 30/03 falls on 29/02.
        M_PdrLib.PES.dtIniAqs = "31/01/2023"
        Executa("B072", 720)
        Assert.Equal(5, M_PdrLib.BRB(720).Campo(1))

        ' Absences "X5" clipped to March: 01-05 and 25-31; the latest starts on 25/03.
        Executa("B073", 730)
        Assert.Equal(12, M_PdrLib.BRB(730).Campo(0))
        Assert.Equal("25/03/2024", M_PdrLib.BRG(21).Data)

        ' Absence "01" on 12-15/03 over workdays 12, 15, type-4 day 13 and the filial holiday 14.
        Executa("B075", 750)
        Assert.Equal(3, M_PdrLib.BRB(750).Campo(0))
        Assert.Equal(1, M_PdrLib.BRB(750).Campo(1))
        Assert.Equal(2, M_PdrLib.BRB(751).Campo(0))
    End Sub

    <Fact>
    Public Sub OcorrenciasDePonto()
        Inicializa()
        ' Week 0 is 18-24/02; each Sunday of March closes a week and takes the next week's holidays.
        Executa("B078", 780)
        Assert.Equal(1, M_PdrLib.BRB(780).Campo(0))
        Assert.Equal(1, M_PdrLib.BRB(780).Campo(1))
        Assert.Equal(2, M_PdrLib.BRB(781).Campo(0))
        Assert.Equal(1, M_PdrLib.BRB(781).Campo(1))
        Assert.Equal(2, M_PdrLib.BRB(782).Campo(0))
        Assert.Equal(1, M_PdrLib.BRB(782).Campo(1))
        Assert.Equal(1, M_PdrLib.BRB(783).Campo(0))
        Assert.Equal(3, M_PdrLib.BRB(783).Campo(1))

        ' Distinct days per week with code 6 or 3 (12/03 has both and counts once).
        Executa("B081", 810)
        Assert.Equal(1, M_PdrLib.BRB(810).Campo(0))
        Assert.Equal(2, M_PdrLib.BRB(810).Campo(1))
        Assert.Equal(2, M_PdrLib.BRB(811).Campo(0))
        Assert.Equal(1, M_PdrLib.BRB(811).Campo(1))

        Executa("B087", 870)
        Assert.Equal(4, M_PdrLib.BRB(870).Campo(0))

        Executa("B090", 900)
        Assert.Equal(10, M_PdrLib.BRB(900).Campo(0))

        ' Code 50 on exactly five days only in the week of 17-23/03 (week 4, second variable).
        Executa("B097", 970)
        Assert.Equal(1, M_PdrLib.BRB(970).Campo(0))
        Assert.Equal(0, M_PdrLib.BRB(970).Campo(1))
    End Sub

    <Fact>
    Public Sub OcorrenciasDePontoComFechamentoNoDia31()
        Inicializa()
        ' Closing day 31 with the pay period ending 30/04: the time-clock period is 01/04 to 30/04.
        Banco.Executa("INSERT INTO CPA_PARAMETRO VALUES ('000', 3, '31')")
        M_PdrLib.FPG.DtIniVigOrig = "01/04/2024"
        M_PdrLib.FPG.DtFimVigOrig = "30/04/2024"
        ReDim M_PdrLib.M_iVetor(1, 31)
        Assert.True(M_PdrLib.M_f76GetJornada("H1"))
        Assert.Equal(30, M_PdrLib.M_DJ.TrabPadraoPerPonto)
        ' Monday 01/04 opens the period, so 24-30/03 is week 0: the lates of 26/03 and that one day.
        Executa("B078", 780)
        Assert.Equal(3, M_PdrLib.BVR(2).Num)
        Executa("B081", 810)
        Assert.Equal(1, M_PdrLib.BRB(810).Campo(0))
        ' Code 24 (2) on 02/04; B097 runs without error.
        Executa("B087", 870)
        Assert.Equal(1, M_PdrLib.BRB(870).Campo(0))
        Executa("B090", 900)
        Assert.Equal(2, M_PdrLib.BRB(900).Campo(0))
        Executa("B097", 970)
        ' The parameter would otherwise stay for the later tests.
        Banco.Executa("DELETE FROM CPA_PARAMETRO")
        M_PdrLib.M_DiaFechaApurFaltas = 0
    End Sub

    <Fact>
    Public Sub Beneficios()
        Inicializa()
        Assert.True(M_PdrLib.M_fCarregaBenefEstend())
        ' Holder 300 at 80% and a dependant aged 13 in the 0-17 band, 100 at 60%.
        Executa("B079", 790)
        Assert.Equal(1, M_PdrLib.BRB(790).Campo(0))
        Assert.Equal(1, M_PdrLib.BRB(791).Campo(0))
        Assert.Equal(60, M_PdrLib.BRB(790).Campo(1))
        Assert.Equal(40, M_PdrLib.BRB(791).Campo(1))
        Assert.Equal(240, M_PdrLib.BRB(792).Campo(1))
        Assert.Equal(60, M_PdrLib.BRB(793).Campo(1))
        Assert.Equal("0:60.00;1:40.00", Banco.Valor("SELECT string_agg(finNroDependente || ':' || finValorMonetario::numeric(9,2), ';' ORDER BY finNroDependente) FROM FICHAFINANC_DETALHE_BENEF WHERE finCodigoRubrica = 790"))

        ' 100 shared by three dependants of R960; the last takes the rest.
        Executa("B096", 960)
        Assert.Equal("33.33;33.33;33.34;55", Banco.Valor("SELECT string_agg(finValorMonetario::text, ';' ORDER BY finCodigoRubrica, finNroDependente) FROM FICHAFINANC_DETALHE_BENEF WHERE finCodigoRubrica IN (960, 961)"))
    End Sub

    <Fact>
    Public Sub FuncaoFeriasELicencas()
        Inicializa()
        ' Substitute of person 8 for 7 days of absence plus 10 days of vacation: 3000 / 30 * 17.
        Executa("B083", 830)
        Assert.Equal(0, M_PdrLib.BRB(830).Campo(0))
        Assert.Equal(1700, M_PdrLib.BRB(830).Campo(1))
        ' Incorporations begun by the period end: 100 from 01/05/2023 and 450 from 10/03/2024.
        Assert.Equal(550, M_PdrLib.BRB(831).Campo(1))

        ' Advance starting 02/2024 in 3 installments: 03/2024 is inside.
        Executa("B084", 840)
        Assert.Equal(3, M_PdrLib.BRB(840).Campo(0))
        ' 05/2024 is past the last of them (04/2024).
        M_PdrLib.FPG.CompetOriginal = 202405
        Executa("B084", 840)
        Assert.Equal(0, M_PdrLib.BRB(840).Campo(0))
        M_PdrLib.FPG.CompetOriginal = 202403

        Executa("B086", 860)
        Assert.Equal(15, M_PdrLib.BRB(860).Campo(0))

        Executa("B094", 940)
        Assert.Equal(25, M_PdrLib.BRB(940).Campo(0))

        ' Acquisition from 10/06/2021: two full years, 9 months of the third; notice of 60 days.
        M_PdrLib.PES.lCodPess = 9
        M_PdrLib.RSC.DiasAviso = 60
        M_PdrLib.RSC.AvInden = 1
        Executa("B091", 910)
        Assert.Equal("10/06/2021", M_PdrLib.BRG(22).Data)
        Assert.Equal(9, M_PdrLib.BRB(910).Campo(0))
        Assert.Equal(24, M_PdrLib.BRB(910).Campo(1))
        Assert.Equal(2, M_PdrLib.BRB(911).Campo(0))
    End Sub

    <Fact>
    Public Sub ParcelasConsigaLinx()
        Inicializa()
        Executa("B098", 980)
        Assert.Equal(850, M_PdrLib.BRB(980).Campo(1))

        ' Limit 500 at 50%: 300 in full, 150 of the second, nothing of the third.
        Executa("B099", 990)
        Assert.Equal(0, M_PdrLib.BRB(990).Campo(1))
        Assert.Equal("P1:1:300;P2:2:150;P3:3:0", Banco.Valor("SELECT string_agg(ipdIdParcela || ':' || ipdStatusDesconto || ':' || ipdValorIncluidoNaFolha::numeric(9,0), ';' ORDER BY ipdIdParcela) FROM CONSIGALINX_INFORME_DETALHE WHERE ipdCompetencia = 202403"))
        Assert.Equal("P2:5:0;P3:5:0", Banco.Valor("SELECT string_agg(ipnIdParcela || ':' || ipnStatus || ':' || ipnEnviado, ';' ORDER BY ipnIdParcela) FROM CONSIGALINX_INFORME_NOTIFICA"))
    End Sub

    <Fact>
    Public Sub ListaEm()
        Inicializa()
        Executa("B100", 1000)
        Assert.Equal(1, M_PdrLib.BRB(1000).Campo(0))
    End Sub

    <Fact>
    Public Sub Comando92TerminaRegra()
        Inicializa()
        Assert.Equal(-1, M_PdrLib.M_f76SoftCalc("B092"))
        Assert.Equal(2, M_PdrLib.Erro.Codigo)
        Assert.Equal("B092", M_PdrLib.Erro.CodRegra)
    End Sub

End Class
