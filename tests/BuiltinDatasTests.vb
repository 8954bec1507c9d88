Imports ZENLERIO

''' <summary>
''' Built-ins of the rule language returning a date, a number or a string (CALL 5010 with
''' Oper1 0, 1, 2), each run from a compiled rule of tests/data/builtin_datas.sql for person 7.
''' </summary>
Public Class BuiltinDatasTests

    Private Shared Sub Inicializa()
        Banco.InicializaRegras("builtin_datas.sql")
        M_PdrLib.PES.lCodPess = 7
        M_PdrLib.PES.sTpPessoa = "E"
        Assert.True(M_PdrLib.M_fMontaCmpUsr())
    End Sub

    Private Shared Sub Roda(ByVal ParamArray pRegras() As String)
        For Each sRegra As String In pRegras
            Assert.True(M_PdrLib.M_f76SoftCalc(sRegra) = 0, sRegra & ": " & M_PdrLib.Erro.Descricao)
        Next
    End Sub

    <Fact>
    Public Sub FuncoesDeData()
        Inicializa()
        M_PdrLib.PES.sCodSindicato = "S01"
        M_PdrLib.FPG.DtFimVigOrig = "31/03/2024"
        Roda("B1024", "B1030", "B1038", "B1043", "B1050", "B1052", "B1053", "B1100", "B1101")
        Assert.Equal("29/02/2024", M_PdrLib.BRG(1).Data)  ' CALCDATA: one month after 31/01 in a leap year
        Assert.Equal("05/03/2024", M_PdrLib.BRG(2).Data)  ' MONTADATA
        Assert.Equal("10/06/2020", M_PdrLib.BRG(3).Data)  ' CAMPODEUSUARIO, date field
        Assert.Equal("15/09/2023", M_PdrLib.BRG(4).Data)  ' DATATRANSFERENCIA: latest "T" of person 7
        Assert.Equal("01/05/2023", M_PdrLib.BRG(5).Data)  ' DATAULTIMODISSIDIO of S01
        Assert.Equal("05/02/2024", M_PdrLib.BRG(6).Data)  ' DATAULTIMOAFASTAMENTO: latest T1 by 31/03/2024
        Assert.Equal("01/02/2024", M_PdrLib.BRG(7).Data)  ' DATAULTIMAALTSALARIAL
        Assert.Equal("27/01/2024", M_PdrLib.BRG(8).Data)  ' DATAULTIMOFINALFERIAS
        Assert.Equal("20/02/2024", M_PdrLib.BRG(9).Data)  ' DATARETORNOULTIMOAFASTAMENTO
    End Sub

    <Fact>
    Public Sub FuncoesNumericas()
        Inicializa()
        M_PdrLib.BRD(17).Str = "H1"
        M_PdrLib.FPG.CodEmpresa = "001"
        M_PdrLib.PES.iNroFilial = 1
        M_PdrLib.FPG.FolhaComplem = 1
        ReDim M_PdrLib.BRBX(5000)
        M_PdrLib.BRBX(150).Ref = 10
        M_PdrLib.BRBX(150).Vlr = 1234.5
        M_PdrLib.BRB(150).Proc = 3
        M_PdrLib.BRB(2031).Campo(1) = 9
        Roda("B2022", "B2025", "B2026", "B2027", "B2031", "B2032", "B2037", "B2038", "B2042", "B2076")
        Assert.Equal(2.35, M_PdrLib.BRB(2022).Campo(1))    ' ARREDONDA
        Assert.Equal(1, M_PdrLib.BRB(2025).Campo(0))       ' TEMDATA: 1 for a non-date
        Assert.Equal(0, M_PdrLib.BRB(2025).Campo(1))       ' and 0 for a date
        Assert.Equal(2, M_PdrLib.BRB(2026).Campo(0))       ' PARTEDATA "M"
        Assert.Equal(28, M_PdrLib.BRB(2027).Campo(0))      ' ULTDIAMES
        Assert.Equal(0, M_PdrLib.BRB(2031).Campo(1))       ' NROBENEFICIARIOS
        Assert.Equal(3, M_PdrLib.BRB(2032).Campo(0))       ' TEMMOVIMENTO: Proc of R150
        Assert.Equal(1234.5, M_PdrLib.BRB(2037).Campo(1))  ' VALORFOLHAORIGEM: Valor of R150
        Assert.Equal(1234.56, M_PdrLib.BRB(2038).Campo(1)) ' CAMPODEUSUARIO, numeric field
        Assert.Equal(5, M_PdrLib.BRB(2042).Campo(0))       ' DIASCALENDARIO: 10 days - 4 schedule - 1 filial (10/03 in both)
        Assert.Equal(3, M_PdrLib.BRB(2042).Campo(1))       ' and type 2: 2 schedule + 2 filial, 10/03 once
        Assert.Equal(1234.5, M_PdrLib.BRB(2076).Campo(1))  ' CONVERTETEXTONUMERO
    End Sub

    <Fact>
    Public Sub FuncoesDeTexto()
        Inicializa()
        Roda("B3038", "B3044", "B3059", "B3061", "B3074", "B3077", "B3089")
        Assert.Equal("NORTE", M_PdrLib.BRG(11).Str) ' CAMPODEUSUARIO, text field cut to 5
        Assert.Equal("QUI", M_PdrLib.BRG(12).Str)   ' DIADASEMANA
        Assert.Equal("MER", M_PdrLib.BRG(13).Str)   ' MOTIVOULTIMAALTSALARIAL
        Assert.Equal("ABC", M_PdrLib.BRG(14).Str)   ' PARTECAMPO
        Assert.Equal("SIM", M_PdrLib.BRG(15).Str)   ' BUSCAPARAMETRO
        Assert.Equal("BCD", M_PdrLib.BRG(16).Str)   ' PARTECAMPODEFINIDO
        Assert.Equal("12,5", M_PdrLib.BRG(17).Str)  ' BUSCAPARAMETROSINDICATO
    End Sub

End Class
