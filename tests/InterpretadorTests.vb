Imports ZENLERIO

''' <summary>
''' The rule interpreter (M_f76SoftCalc) on rules loaded by CR_Inicializa: arguments pushed and
''' popped through the stack, built-in functions, results stored in rubricas.
''' </summary>
Public Class InterpretadorTests

    Private Shared Sub Inicializa()
        Banco.InicializaRegras("interpretador.sql")
        M_PdrLib.PES.lCodPess = 7
    End Sub

    <Fact>
    Public Sub FuncoesRecebemArgumentosDaPilha()
        Inicializa()
        M_PdrLib.BRD(6).Data = "15/01/2023"
        M_PdrLib.BRD(79).Data = "01/03/2024"
        Assert.Equal(0, M_PdrLib.M_f76SoftCalc("TST003"))
        Assert.Equal(14, M_PdrLib.BRB(100).Campo(0))

        ' A joined built-in: the latest occurrence of the person's benefit.
        Assert.Equal(0, M_PdrLib.M_f76SoftCalc("TST004"))
        Assert.Equal(42, M_PdrLib.BRB(200).Campo(1))
    End Sub

    <Fact>
    Public Sub PilhaVaziaTerminaComErro()
        Inicializa()
        Assert.Equal(-1, M_PdrLib.M_f76SoftCalc("TST005"))
        Assert.Equal(5, M_PdrLib.M_iCodErro)
        Assert.Equal("TST005", M_PdrLib.Erro.CodRegra)
        Assert.True(M_PdrLib.M_fMaqRTErro)

        ' A division by zero after the called rule returns is placed on the caller's own line.
        Assert.Equal(-1, M_PdrLib.M_f76SoftCalc("TST006"))
        Assert.Equal(3, M_PdrLib.Erro.Codigo)
        Assert.Equal(3, M_PdrLib.Erro.NroLinha)
    End Sub

End Class
