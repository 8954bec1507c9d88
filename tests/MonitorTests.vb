Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports ZENLERIO

''' <summary>
''' Job J9, Monitor: CR_Calcula(0) with CR_iMonitoracao for one person (Ana, matrícula 101 of
''' branch 1) on the sample data of example/data/sample.sql, run as the host runs it. The test is
''' the user at the screen: a WinForms timer started before the call finds fMonitor among the open
''' forms while the interpreter waits in it, notes the stop and clicks the window's buttons.
''' </summary>
Public Class MonitorTests

    Private mRespostas As New List(Of Boolean)
    Private mProgresso As New List(Of String)
    ' Each stop as the user saw it: "rule line: selected source line | txInstr".
    Private mParadas As New List(Of String)

    ' Ana's stops when Passo is pressed at each: one per source line, each showing the store of the
    ' line before.
    Private Shared ReadOnly ParadasDaAna As String() = {
        "SAL 1: R1V = RI0001 | ", "SAL 2: R1R = 30 | R1V= 3000", "SAL 3: FIM | R1R= 30",
        "HE50 1: SE R20R > 0 | Fim", "HE50 2:   R20V = R20R * RI0003 * 3 / 2 | ", "HE50 3: FIM | R20V= 225",
        "ATS 1: SE RI0006 < 01/01/2020 | Fim", "ATS 2:   R60V = RI0001 * 5 / 100 | ", "ATS 3:   R60R = 5 | R60V= 150",
        "ATS 4: FIM | R60R= 5",
        "INSS 1: R50V = ENQUADRA(""INSS"", RI0079, 0, R900V, R900V) | Fim", "INSS 2: FIM | R50V= 303,82"}

    Private Function NovoProcessador(ByVal pMatriculas As String, ByVal pMonitor As Boolean) As CRProcessadorLDR
        Dim oPdr As CRProcessadorLDR = Banco.NovoProcessador()
        AddHandler oPdr.Resposta, Sub(s) mRespostas.Add(s)
        AddHandler oPdr.Progresso, Sub(f, p, n, g) mProgresso.Add(f & "|" & p)
        Assert.True(oPdr.CR_Inicializa(), oPdr.CR_oMsgErro)
        oPdr.CR_iCodEmpresa = "001"
        oPdr.CR_iCodAgrupMatricula = "01"
        oPdr.CR_iNroFilial = 1
        oPdr.CR_sSelMatriculas = pMatriculas
        oPdr.CR_iMonitoracao = pMonitor
        oPdr.CR_iRSDStatus = True
        oPdr.CR_iInterrompe = False
        oPdr.CR_aMatricula = 0
        Return oPdr
    End Function

    ''' <summary>
    ''' Calculates with the monitor. At each stop pUsuario gets the window and the stop's number
    ''' (from 1). A stop is where the interpreter waits (M_fSegue = 0) and the window shows the same
    ''' line twice running; the handler must not throw (it runs inside the interpreter's DoEvents).
    ''' </summary>
    Private Function CalculaComMonitor(ByVal pUsuario As Action(Of fMonitor, Integer), Optional ByVal pMatriculas As String = "101") As CRProcessadorLDR
        Dim oPdr As CRProcessadorLDR = NovoProcessador(pMatriculas, True)
        Dim sVisto As String = Nothing
        Dim oRelogio As New Timer With {.Interval = 20}
        AddHandler oRelogio.Tick,
            Sub()
                Dim f As fMonitor = Application.OpenForms.OfType(Of fMonitor)().FirstOrDefault()
                ' Once a rule's FIM has run ("FIM" selected, "Fim" shown) the processor goes on
                ' without waiting, however long the screen stays.
                If f Is Nothing OrElse Not f.Visible OrElse M_PdrLib.M_fSegue <> 0 OrElse M_PdrLib.M_iCancelado OrElse f.txLinha.Text = "" OrElse
                   (f.txInstr.Text = "Fim" AndAlso RTrim(CStr(f.List2.SelectedItem)) = "FIM") Then
                    sVisto = Nothing
                    Return
                End If
                Dim sParada As String = f.txRegra.Text & " " & f.txLinha.Text & ": " & RTrim(CStr(f.List2.SelectedItem)) & " | " & f.txInstr.Text
                If sParada <> sVisto Then
                    sVisto = sParada
                    Return
                End If
                sVisto = Nothing
                mParadas.Add(sParada)
                oRelogio.Enabled = False
                pUsuario(f, mParadas.Count)
                oRelogio.Enabled = True
            End Sub
        oRelogio.Start()
        oPdr.CR_Calcula(0)
        oRelogio.Stop()
        Return oPdr
    End Function

    ''' <summary>Ana's pay-slip rows, "rubrica referência valor; …".</summary>
    Private Shared Function FichaDaAna() As String
        Return "" & Banco.Valor("SELECT string_agg(finCodigoRubrica || ' ' || finValorReferencia || ' ' || finValorMonetario, '; '" &
                                " ORDER BY finCodigoRubrica) FROM FICHAFINANC_DETALHE WHERE finCodPessoa=1")
    End Function

    Private Shared Function MonitorAberto() As Boolean
        Return Application.OpenForms.OfType(Of fMonitor)().Any()
    End Function

    ' A list's lines; the source's last line keeps the blanks of its 250-character segment.
    Private Shared Function Itens(ByVal pLista As ListBox) As String()
        Return pLista.Items.Cast(Of Object)().Select(Function(o) RTrim(CStr(o))).ToArray()
    End Function

    <Fact>
    Public Sub PassoAPassoPelasRegrasDeUmaPessoa()
        Banco.CarregaDados("sample.sql")
        NovoProcessador("101", False).CR_Calcula(0)
        Dim sSemMonitor As String = FichaDaAna()
        mRespostas.Clear()
        mProgresso.Clear()
        Dim vTela As String() = Nothing

        Dim oPdr As CRProcessadorLDR = CalculaComMonitor(
            Sub(f, n)
                If n = 1 Then vTela = {f.Caption, f.lblTitulo.Caption, f.lblProc.Caption, f.txRub.Text, CStr(f.List2.Visible),
                                       CStr(f.List1.Visible), CStr(f.cmdMemExec.Visible), String.Join("|", Itens(f.List2))}
                f.cmdSegue.PerformClick()
            End Sub)

        ' The window replaces Progresso: title, phase and person, the rubrica, the rule's source
        ' (from REM_REGRA_FONTE, after its "{…}" header) with the current line selected.
        Assert.Equal({"Monitor do Cálculo", "Calculando...", "Matrícula: 101", "1", "True", "False", "True", "R1V = RI0001|R1R = 30|FIM|"}, vTela)
        Assert.Equal(ParadasDaAna, mParadas)
        Assert.Empty(mProgresso)
        Assert.Equal({False}, mRespostas)
        Assert.Equal(0, oPdr.CR_oCodErro)
        Assert.False(MonitorAberto())
        Assert.Equal("1 30 3000; 20 10 225; 50 0 303.82; 60 5 150; 900 0 3375; 990 0 3071.18", sSemMonitor)
        Assert.Equal(sSemMonitor, FichaDaAna())

        ' Two people: the setting is dropped and the calculation runs with Progresso, no window.
        mParadas.Clear()
        mRespostas.Clear()
        CalculaComMonitor(Sub(f, n) f.cmdConclui.PerformClick(), "101;102")
        Assert.Empty(mParadas)
        Assert.Contains("Calculando...|Matrícula: 102", mProgresso)
        Assert.Equal({False}, mRespostas)
    End Sub

    <Fact>
    Public Sub RegraConcluiEPontosDeParada()
        Banco.CarregaDados("sample.sql")
        NovoProcessador("101", False).CR_Calcula(0)
        Dim sSemMonitor As String = FichaDaAna()
        mRespostas.Clear()

        CalculaComMonitor(
            Sub(f, n)
                Select Case n
                    Case 1
                        ' Regra: SAL to its end, then a stop on entering HE50.
                        f.cmdRegra.PerformClick()
                    Case 2
                        ' Pare na Regra (typed in lower case) and Conclui: runs free into ATS. A
                        ' rubrica beyond the field's range sets no breakpoint.
                        f.txRegBrk.Text = "ats"
                        f.txRubBrk.Text = "40000"
                        f.cmdConclui.PerformClick()
                    Case 3
                        ' Pare na Rubrica 50 and Conclui: stops after the store into R50.
                        f.txRegBrk.Text = ""
                        f.txRubBrk.Text = "50"
                        f.cmdConclui.PerformClick()
                    Case Else
                        f.cmdConclui.PerformClick()
                End Select
            End Sub)

        Assert.Equal({"SAL 1: R1V = RI0001 | ", "HE50 1: SE R20R > 0 | Fim", "ATS 1: SE RI0006 < 01/01/2020 | Fim",
                      "INSS 2: FIM | R50V= 303,82"}, mParadas)
        Assert.Equal({False}, mRespostas)
        Assert.Equal(sSemMonitor, FichaDaAna())
    End Sub

    <Fact>
    Public Sub ListasDeValoresECodigo()
        Banco.CarregaDados("sample.sql")
        Banco.CarregaDados("monitor.sql")
        Dim vListas As New List(Of String())
        Dim sFonteVisivel As String = ""

        CalculaComMonitor(
            Sub(f, n)
                If f.txRegra.Text = "VAR" And f.txLinha.Text = "3" Then
                    For Each b As Button In {f.cmdVar, f.cmdRub, f.cmdRI, f.cmdRGlobais, f.cmdRegras}
                        b.PerformClick()
                        vListas.Add(Itens(f.List1))
                    Next
                    f.cmdMemExec.PerformClick()
                    Dim m As fMemExec = Application.OpenForms.OfType(Of fMemExec)().FirstOrDefault()
                    If m IsNot Nothing Then
                        vListas.Add(Itens(m.List1))
                        m.Close()
                    End If
                    f.cmdFonte.PerformClick()
                    sFonteVisivel = f.List2.Visible & " " & f.List1.Visible
                    f.cmdConclui.PerformClick()
                Else
                    f.cmdSegue.PerformClick()
                End If
            End Sub)

        Assert.Equal({"VAR 1: NUM PERC = 5 | Fim", "VAR 2: RG01 = PERC | PERC= 5", "VAR 3: FIM | RG01= 5,000000"}, mParadas.Skip(10))
        Assert.Equal(6, vListas.Count)
        Assert.Equal({"*** Variáveis ***", "PERC = 5,000000"}, vListas(0))
        ' Rubricas with Proc > 0: reference and value of each.
        Assert.Equal("*** Rubricas ***", vListas(1)(0))
        Assert.Contains("001V = 3000", vListas(1))
        Assert.Contains("060R = 5", vListas(1))
        ' Internal registers named from REGINTERNO, dot-padded to the list's middle.
        Dim vRI As String() = vListas(2)
        Assert.Equal("*** Registradores Internos ***", vRI(0))
        Assert.Equal(7, vRI.Length)
        Assert.Matches("^RI0001 - Salário Mensal\.* = 3\.000,000000$", vRI(1))
        Assert.Matches("^RI0005 - Reservado\.* = ", vRI(5))
        Assert.Matches("^RI0006 - Data de Admissão\.* = 15/03/2015$", vRI(6))
        Assert.Equal({"*** Registradores Globais ***", "RG01.Num = 5", "RG01.Str =", "RG01.Data =", ""}, vListas(3).Take(5))
        ' Regras: the loaded rules and their addresses; Código: the current rule's instructions.
        Dim iEnd As Integer = M_PdrLib.vMExecHdr.First(Function(h) h.CodRegra = "VAR").EndMem
        Assert.Equal("*** Regras ***", vListas(4)(0))
        Assert.Contains("VAR - " & iEnd, vListas(4))
        Assert.Equal({iEnd.ToString("00000") & "- DCLVAR PERC Tipo: Num  L=1", (iEnd + 1).ToString("00000") & "- MOVE Const. Num(5) -> VAR(0).Num",
                      (iEnd + 2).ToString("00000") & "- MOVE VAR(0).Num -> RG(1).Num  L=2", (iEnd + 3).ToString("00000") & "- STOP  L=3"}, vListas(5))
        Assert.Equal("True False", sFonteVisivel)
    End Sub

    <Fact>
    Public Sub CancelaOuFechaAJanela()
        Banco.CarregaDados("sample.sql")
        For Each bFecha As Boolean In {False, True}
            NovoProcessador("101", False).CR_Calcula(0)
            mRespostas.Clear()
            mParadas.Clear()

            Dim oPdr As CRProcessadorLDR = CalculaComMonitor(
                Sub(f, n)
                    If bFecha Then f.Close() Else f.cmdCancela.PerformClick()
                End Sub)

            ' The rule runs on to its end, the calculation stops at the next rubrica: 140, the
            ' person's old rows already deleted.
            Assert.Equal({"SAL 1: R1V = RI0001 | "}, mParadas)
            Assert.Equal({True}, mRespostas)
            Assert.Equal(140, oPdr.CR_oCodErro)
            Assert.Contains("** Cálculo interrompido pelo usuário!", Banco.Log())
            Assert.False(MonitorAberto())
            Assert.Equal("", FichaDaAna())
        Next
    End Sub

End Class
