Option Strict Off
Option Explicit On

Imports ADODB
Imports CRLib80
Imports System.Text
Imports VBLibrary

Partial Module M_PdrLib

  Public Function f0033() As Double
    'ROTINA DA TABELA : TABELA DE MANUTENCAO DA LINHA_INDIV_DATA
    'M_SArg.Data : data final da competencia
    'M_SArg.Str : linha complementar do precalculo
    'M_SArg.Num : resultado numerico ( " " ou "0" ignora campo reserva
    'PES do PAI: TD_ParamPessoaPDR
    '   Seleciona Pessoa
    '   PES.lCodPess
    '   PES.sRET_CodPess
    '       cod pessoa de retorno para o MSG.ERRO 36 e 37

    Dim rs As Recordset
    Dim Reserva As Short
    Dim soma, preco, precoLinha, valor As Double
    Dim vUBalocado As Short
    Dim lidDataCompet As ADODB.Field
    Dim lidReserva As ADODB.Field
    Dim lidNroPassagDia As ADODB.Field
    Dim lidCodLinha As ADODB.Field
    Dim Stack As New Stack(Of Int32)

    On Error GoTo Erro_BuscaVT

    Dim passagem() As TD_Passagem
    Dim strSQL As New System.Text.StringBuilder

    'limpa erro
    M_fMsgErro(0, "", cr_ok, "")
    Dim s76Dia As String = ""
    Dim qtd As Short
    Dim Linha As String = ""
    Dim DataPreco As String = ""
    Dim vUBpassagem, x, VtReserva As Short
    Dim DtFin As String = ""
    Dim DtInic As String = ""
    Dim LinCompl As String = ""
    Dim lprCodlinha As ADODB.Field
    Dim lprDataPreco As ADODB.Field
    Dim lprValorPassagem As ADODB.Field

    ' Arguments are popped in reverse of the order the caller pushed them: reserva, end date,
    ' start date, route, mode.
    M_s76Pop(1) 'VT.reserva
    VtReserva = M_SArg.Num
    M_s76Pop(0) 'data fim
    DtFin = M_SArg.Data
    M_s76Pop(0) 'data inicio
    DtInic = M_SArg.Data
    M_s76Pop(2) 'linha
    LinCompl = M_SArg.Str
    M_s76Pop(1) 'vt total
    Dim TpVale As Short = M_SArg.Num
    ReDim passagem(0)

    'VT nao pode ser chamado sem parametro linha complementar
    If Val(TpVale) = 1 And Len(LinCompl) = 0 Then
      ' Mode 1 prices a single route, so it cannot run without LinCompl.
      M_fMsgErro(231, "", cr_erro, "Função: BuscaVT")
      GoTo Falha_BuscaVT
    End If

    If Val(VtReserva) <> 0 Then
      Reserva = Val(VtReserva)
    End If
    'guarda argumentos
    M_VT.dtInicio = DtInic
    M_VT.dtFim = DtFin
    ' TpVale 0 selects proportional mode (M_VT.TpVale -1). Any other value selects total mode,
    ' which prices LinCompl only.
    M_VT.TpVale = If(TpVale = 0, -1, 0)
    M_VT.LinCompl = LinCompl

    'Busca Linhas em que a pessoa haja trabalhado e pegue os preços sempre
    'seguindo a mesma data de admissão
    Stack.Push(1)
    GoTo CarregaPassagens
Ret_CarregaPassagens:

    ' No priced route for the period gives a result of 0 and skips the LINHA_INDIV_DATA scan. rs
    ' is already Nothing here, which is why Saida_BuscaVT tests it.
    If vUBpassagem = -1 Then
      soma = 0
      GoTo Saida_BuscaVT
    End If
    'Para cada preco de passagem efetua busca de data e reserva correspondente
    'Busca de Precos
    strSQL.Clear()
    strSQL.Append("SELECT lidDataCompet, lidReserva, lidNroPassagDia, lidCodLinha FROM LINHA_INDIV_DATA")
    strSQL.Append(" WHERE lidCodPessoa=" & PES.lCodPess)
    strSQL.Append(" ORDER BY lidCodLinha")
    rs = goCnxA.Execute(strSQL.ToString)

    lidDataCompet = rs.Fields(0)
    lidReserva = rs.Fields(1)
    lidNroPassagDia = rs.Fields(2)
    lidCodLinha = rs.Fields(3)

    soma = 0

    Do While Not rs.EOF

      ' Rows with a null date are always counted. "F" rows count only when the date is on or after
      ' the start, and "I" rows only when it is on or before the end date.
      If Not IsDBNull(lidDataCompet.Value) Then
        If Trim(lidReserva.Value) = "F" Then
          If CDate(lidDataCompet.Value).ToString("yyyy/MM/dd") >= VB6Methods.Format6(DtInic, "yyyy/mm/dd", 0, 0) Then
          Else
            GoTo Proximo_VT
          End If
        ElseIf Trim(lidReserva.Value) = "I" Then
          If CDate(lidDataCompet.Value).ToString("yyyy/MM/dd") > VB6Methods.Format6(DtFin, "yyyy/mm/dd", 0, 0) Then
            GoTo Proximo_VT
          End If
        End If
      End If

      Stack.Push(2)
      GoTo BuscaPrecoLinha
Ret_BuscaPreco:

      ' Days are computed per route only when no fixed count was passed and iCadNorRed is 1.
      ' Otherwise Reserva keeps the passed value, or 0 when none was passed, which makes every
      ' term 0.
      If PES.iCadNorRed = 1 And Val(VtReserva) = 0 Then
        Dim Codigo As String = BRD(17).Str 'calcula reserva cadnorred
        ' Proportional mode counts days from the later of BRD(6).Data and the start date.
        If TpVale = 0 Then
          'Testa se a data do no final da competencia eh menor que a data de movimentacao.
          If VB6Methods.Format6(CDate(BRD(6).Data), "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(DtInic, "yyyy/mm/dd", 0, 0) Then
            s76Dia = BRD(6).Data
          Else
            s76Dia = DtInic
          End If
        Else
          ' In total mode s76Dia holds the route's price date from BuscaPrecoLinha, so days count
          ' from the later of that date and BRD(6).Data.
          If VB6Methods.Format6(CDate(BRD(6).Data), "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(s76Dia, "yyyy/mm/dd", 0, 0) Then
            s76Dia = BRD(6).Data
          End If
        End If

        Reserva = M_f76DiasValeTransporte(Codigo, s76Dia, DtFin)

        ' A day count of -1 aborts the whole calculation with result 0 and the error flag set.
        If Reserva = -1 Then
          GoTo Falha_BuscaVT
        End If

      End If

      'Calcula o VT para a data de fim de competencia (DtPesq)
      soma = soma + lidNroPassagDia.Value * Reserva * preco

Proximo_VT:

      rs.MoveNext()
      ' DoEvents lets the form process pending messages during long scans.
      System.Windows.Forms.Application.DoEvents()

    Loop

    ' Sum over counted rows of trips per day × days × fare, e.g. 2 × 22 × 4.40 = 193.60.
    f0033 = soma

Saida_BuscaVT:
    If rs IsNot Nothing Then
      rs.Close()
    End If
    rs = Nothing
    passagem = Nothing
    Exit Function

Erro_BuscaVT:

    ' Reported with cr_ok severity; M_fMaqRTErro is what marks the failure to the caller.
    M_fMsgErro(Err.Number, Err.Description, cr_ok, "Função: BuscaVT")
    M_fMaqRTErro = True
    Resume Saida_BuscaVT

Falha_BuscaVT:
    f0033 = 0
    M_fMaqRTErro = True
    GoTo Saida_BuscaVT

CarregaPassagens:

    'Entra no LOOP com os valores de LOCAL e de PASSAGEM desde que estejam zerados
    '>>>>>>Incia Select para o VALE TRANSPORTE PROPORCIONAL <<<<<<<<
    If M_VT.TpVale = -1 Then
      strSQL.Clear()
      strSQL.Append("SELECT lprCodLinha, lprDataPreco, lprValorPassagem FROM LINHA, LINHA_PRECO, LINHA_INDIV_DATA ")
      strSQL.Append(" WHERE LINHA.linCodLinha = LINHA_PRECO.lprCodLinha ")

      'Testa condições para quando for sub precalculo de forma livre(Secao 20)
      If Trim(LinCompl) <> "" Then
        strSQL.Append(" AND linCodLinha = '" & Replace(M_VT.LinCompl, "'", "''") & "'")
      End If

      ' Proportional mode prices at the start date. Total mode prices at the end date and only
      ' lines with linTipoPassagem '3'.
      strSQL.Append(" AND lprDataPreco <= " & oDll.CR_FormatData(M_VT.dtInicio, M_iClasseBD))

      'Insere a condição logica para lidCodLinha = a lprCodLinha
      strSQL.Append(" AND linCodLinha = lidCodLinha")
      strSQL.Append(" AND lidCodPessoa=" & PES.lCodPess)
      strSQL.Append(" ORDER BY lprCodLinha ASC, lprDataPreco DESC")

    Else
      'modificado em 18/08/2010
      '>>>>>>Incia Select para o VALE TRANSPORTE TOTAL <<<<<<<<
      strSQL.Append("SELECT lprCodLinha, lprDataPreco, lprValorPassagem FROM LINHA, LINHA_PRECO ")
      strSQL.Append(" WHERE LINHA.linCodLinha = LINHA_PRECO.lprCodLinha ")
      strSQL.Append(" AND lprDataPreco <= " & oDll.CR_FormatData(M_VT.dtFim, M_iClasseBD))
      strSQL.Append(" AND linTipoPassagem = '3' ")
      strSQL.Append(" AND linCodLinha = '" & Replace(M_VT.LinCompl, "'", "''") & "'")

      strSQL.Append(" ORDER BY lprCodLinha ASC, lprDataPreco DESC")

    End If

    rs = goCnxA.Execute(strSQL.ToString)

    'inicializar tabela precos
    qtd = 0 'qtd DE PRECOS PARA CADA PESSOA
    vUBpassagem = -1 'UBOUND DA TABELA
    lprCodlinha = rs.Fields(0)
    lprDataPreco = rs.Fields(1)
    lprValorPassagem = rs.Fields(2)
    If M_VT.TpVale = -1 Then

      'Busca local na LINHA da data maxima que seja menor ou igual á data de admissão
      Do While Not rs.EOF()
        Linha = lprCodlinha.Value
        ' The inner loop exits on EOF before reading the field again, and the outer test then ends
        ' the scan.
        Do While lprCodlinha.Value = Linha
          ' Rows are ordered by route, then price date descending. The first row of each route is
          ' therefore its latest price on or before the start date, and the rest of that route's
          ' rows are skipped. This also absorbs repeated rows produced by the join with
          ' LINHA_INDIV_DATA.
          If qtd = 0 Then
            Stack.Push(3)
            GoTo IncrementaPassagem
Ret_Incrementa1:
            passagem(vUBpassagem).Linha = lprCodlinha.Value
            passagem(vUBpassagem).vData = lprDataPreco.Value
            passagem(vUBpassagem).Preco = oDll.CR_fFormataValor((lprValorPassagem.Value))
            qtd = 1
          End If
          'Vai para o proximo registro de LINHA-PRECO
          rs.MoveNext()

          If rs.EOF Then
            Exit Do
          Else
            System.Windows.Forms.Application.DoEvents()
            'VT.Preco carrega  última passagem valida menor ou igual data admissão
          End If
        Loop
        qtd = 0

        System.Windows.Forms.Application.DoEvents()
      Loop

    Else

      'versao de 30/10/2003
      'Busca local na LINHA da menor data que seja maior ou igual á data de início
      Do While Not rs.EOF()
        Linha = CStr(lprCodlinha.Value)
        Do While lprCodlinha.Value = Linha
          If qtd = 0 Then
            ' Rows come newest price first and are limited to prices on or before DtFin. If the
            ' newest price already applied on the start date, the fare did not change in the
            ' period and the route is skipped (qtd 3). Otherwise the newest price is kept and the
            ' next older one, if any, becomes the base. Both sides are formatted year/month/day,
            ' so the string comparison follows date order.
            If VB6Methods.Format6(CDate(lprDataPreco.Value), "yyyy/mm/dd", 0, 0) <= CDate(M_VT.dtInicio).ToString("yyyy/MM/dd") Then
              qtd = 3
            Else
              DataPreco = lprDataPreco.Value
              precoLinha = oDll.CR_fFormataValor((lprValorPassagem.Value))
              ' M_VT.DtPesq is left holding the newest price date of the last route read.
              M_VT.DtPesq = lprDataPreco.Value
              qtd = 1
            End If
          ElseIf qtd = 1 Then
            valor = oDll.CR_fFormataValor((lprValorPassagem.Value))
            qtd = 2
          End If
          'Vai para o proximo registro de passagem
          rs.MoveNext()

          'Antes da validacao do EOF
          If rs.EOF Then
            Exit Do
          Else
            'VT.Preco carrega o menor valor de passagem.
          End If

        Loop

        If qtd = 1 Or qtd = 2 Then
          Stack.Push(4)
          GoTo IncrementaPassagem
Ret_Incrementa2:
          ' Only the fare increase inside the period is paid. For example, 4.40 from mid-period
          ' over 4.00 before gives 0.40. A fare drop gives 0, and a route with no older price pays
          ' its full fare.
          passagem(vUBpassagem).Linha = Linha
          passagem(vUBpassagem).vData = DataPreco
          'TESTA SE VIAGEM>VALOR calcula diferenca e zera se preco<0
          passagem(vUBpassagem).Preco = If((precoLinha - valor) < 0, 0, precoLinha - valor)
        End If
        Linha = ""
        DataPreco = ""
        precoLinha = 0
        valor = 0
        qtd = 0

      Loop

    End If
    If rs IsNot Nothing Then
      rs.Close()
    End If
    rs = Nothing
    GoTo RetornoGoSub

IncrementaPassagem:
    ' vUBpassagem is the last filled slot and vUBalocado the allocated bound. passagem(0) already
    ' exists from the ReDim at the start, so the first entry needs no resize.
    vUBpassagem = vUBpassagem + 1
    If vUBpassagem > vUBalocado Then
      ReDim Preserve passagem(vUBpassagem)
      vUBalocado = vUBpassagem
    End If
    GoTo RetornoGoSub

' Falls through into RetornoGoSub. When the route has no loaded price, preco stays 0 and s76Dia
' stays empty, so that route adds nothing to the sum.
BuscaPrecoLinha:
    'busca data e preco da linha do registro corrente
    s76Dia = ""
    preco = 0
    For x = 0 To UBound(passagem)
      If Trim(passagem(x).Linha) = lidCodLinha.Value Then
        s76Dia = passagem(x).vData
        preco = passagem(x).Preco
        Exit For
      End If
    Next

' Emulates GoSub/Return. Every jump into CarregaPassagens, IncrementaPassagem or BuscaPrecoLinha
' must push its return code first, and each code needs a matching Case here. An empty stack raises
' error 3, which the handler reports as a failed result.
RetornoGoSub:
    If Stack.Count = 0 Then
      Err.Raise(3)
    End If
    Select Case Stack.Pop
      Case 1
        GoTo Ret_CarregaPassagens
      Case 2
        GoTo Ret_BuscaPreco
      Case 3
        GoTo Ret_Incrementa1
      Case 4
        GoTo Ret_Incrementa2
    End Select

  End Function

  Public Function f0080() As Double
    'ROTINA DE TABELA : TABELA DE MANUTENCAO DA LINHA_INDIV_DATA POR FORNECEDOR
    'M_SArg.Str : linha complementar
    'M_SArg.Num : resultado numerico ( " " ou "0" ignora campo reserva
    'M_SArg.Data : data final da competencia
    'PES.lCodPess : cod pessoa
    'PES.sRET_CodPess : cod pessoa de retorno para o MSG.ERRO 36 e 37

    Dim rs As Recordset
    Dim Reserva As Short
    Dim soma, preco, precoLinha, valor As Double
    Dim vUBalocado As Short
    Dim lidDataCompet As ADODB.Field
    Dim lidReserva As ADODB.Field
    Dim lidNroPassagDia As ADODB.Field
    Dim lidCodLinha As ADODB.Field
    Dim Stack As New Stack(Of Int32)

    On Error GoTo Erro_BuscaVTFornecedor

    Dim passagem() As TD_Passagem
    Dim strSQL As New System.Text.StringBuilder

    'limpa erro
    M_fMsgErro(0, "", cr_ok, "")

    Dim s76Dia As String = ""
    Dim qtd As Short
    Dim Linha As String = ""
    Dim DataPreco As String = ""
    Dim vUBpassagem, x As Short
    Dim CodPrestador As String = ""
    Dim VtReserva As Short
    Dim DtFin As String = ""
    Dim DtInic As String = ""
    Dim LinCompl As String = ""
    Dim lprCodlinha As ADODB.Field
    Dim lprDataPreco As ADODB.Field
    Dim lprValorPassagem As ADODB.Field

    ' Same arguments as f0033 plus a supplier code. It is popped first, so the caller pushes it
    ' last.
    M_s76Pop(2) 'cod prestador
    CodPrestador = M_SArg.Str
    M_s76Pop(1) 'VT.reserva
    VtReserva = M_SArg.Num
    M_s76Pop(0) 'data fim
    DtFin = M_SArg.Data
    M_s76Pop(0) 'data inicio
    DtInic = M_SArg.Data
    M_s76Pop(2) 'linha
    LinCompl = M_SArg.Str
    M_s76Pop(1) 'vt tipo
    Dim TpVale As Short = M_SArg.Num
    ReDim passagem(0)

    'VT nao pode ser chamado sem parametro linha complementar
    If Val(TpVale) = 1 And Len(LinCompl) = 0 Then
      M_fMsgErro(231, "", cr_erro, "Função: BuscaVTFornecedor")
      GoTo Falha_BuscaVTFornecedor
    End If

    If Val(VtReserva) <> 0 Then
      Reserva = Val(VtReserva)
    End If
    'guarda argumentos
    M_VT.dtInicio = DtInic
    M_VT.dtFim = DtFin
    M_VT.TpVale = If(TpVale = 0, -1, 0)
    M_VT.LinCompl = LinCompl

    'Busca Linhas em que a pessoa haja trabalhado e pegue os preços sempre
    'seguindo a mesma data de admissão
    Stack.Push(1)
    GoTo CarregaPassagens
Ret_CarregaPassagens:

    If vUBpassagem = -1 Then
      soma = 0
      GoTo Saida_BuscaVTFornecedor
    End If

    'Para cada preco de passagem efetua busca de data e reserva correspondente
    'Busca de Precos
    strSQL.Clear()
    strSQL.Append("SELECT lidDataCompet, lidReserva, lidNroPassagDia, lidCodLinha FROM LINHA_INDIV_DATA, LINHA")
    strSQL.Append(" WHERE lidCodPessoa=" & PES.lCodPess)
    strSQL.Append(" And lidCodLinha = linCodLinha")
    ' An empty supplier code applies no supplier filter. The same filter is used in
    ' CarregaPassagens, so the price table and the route rows cover the same lines.
    If Trim(CodPrestador) <> "" Then
      strSQL.Append(" AND linCodPrestador = '" & Replace(CodPrestador, "'", "''") & "'")
    End If
    strSQL.Append(" ORDER BY lidCodLinha")
    rs = goCnxA.Execute(strSQL.ToString)

    lidDataCompet = rs.Fields(0)
    lidReserva = rs.Fields(1)
    lidNroPassagDia = rs.Fields(2)
    lidCodLinha = rs.Fields(3)

    soma = 0

    Do While Not rs.EOF

      If Not IsDBNull(lidDataCompet.Value) Then
        If Trim(lidReserva.Value) = "F" Then
          If CDate(lidDataCompet.Value).ToString("yyyy/MM/dd") >= VB6Methods.Format6(DtInic, "yyyy/mm/dd", 0, 0) Then

          Else
            GoTo Proximo_VT
          End If
        ElseIf Trim(lidReserva.Value) = "I" Then
          If CDate(lidDataCompet.Value).ToString("yyyy/MM/dd") > VB6Methods.Format6(DtFin, "yyyy/mm/dd", 0, 0) Then
            GoTo Proximo_VT
          End If
        End If
      End If

      Stack.Push(2)
      GoTo BuscaPrecoLinha
Ret_BuscaPreco:

      ' Same day-count rule as in f0033. Without a passed count and with iCadNorRed other than 1,
      ' every term is 0.
      If PES.iCadNorRed = 1 And Val(VtReserva) = 0 Then
        Dim Codigo As String = BRD(17).Str 'calcula reserva cadnorred
        If TpVale = 0 Then
          'Testa se a data do no final da competencia eh menor que a data de movimentacao.
          If VB6Methods.Format6(CDate(BRD(6).Data), "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(DtInic, "yyyy/mm/dd", 0, 0) Then
            s76Dia = BRD(6).Data
          Else
            s76Dia = DtInic
          End If
        Else
          If VB6Methods.Format6(CDate(BRD(6).Data), "yyyy/mm/dd", 0, 0) > VB6Methods.Format6(s76Dia, "yyyy/mm/dd", 0, 0) Then
            s76Dia = BRD(6).Data
          End If
        End If

        Reserva = M_f76DiasValeTransporte(Codigo, s76Dia, DtFin)

        If Reserva = -1 Then
          GoTo Falha_BuscaVTFornecedor
        End If

      End If
      'Calcula o VT para a data de fim de competencia (DtPesq)
      soma = soma + lidNroPassagDia.Value * Reserva * preco

Proximo_VT:

      rs.MoveNext()
      System.Windows.Forms.Application.DoEvents()

    Loop

    f0080 = soma

Saida_BuscaVTFornecedor:
    If rs IsNot Nothing Then
      rs.Close()
    End If
    rs = Nothing
    passagem = Nothing
    Exit Function

Erro_BuscaVTFornecedor:

    M_fMsgErro(Err.Number, Err.Description, cr_ok, "Função: BuscaVTFornecedor")
    M_fMaqRTErro = True
    Resume Saida_BuscaVTFornecedor

Falha_BuscaVTFornecedor:
    f0080 = 0
    M_fMaqRTErro = True
    GoTo Saida_BuscaVTFornecedor

CarregaPassagens:

    If M_VT.TpVale = -1 Then
      strSQL.Clear()
      strSQL.Append("SELECT lprCodLinha, lprDataPreco, lprValorPassagem FROM LINHA, LINHA_PRECO,LINHA_INDIV_DATA ")
      strSQL.Append(" WHERE LINHA.linCodLinha = LINHA_PRECO.lprCodLinha ")
      'Testa condições para quando for sub precalculo de forma livre(Secao 20)
      If Trim(LinCompl) <> "" Then
        strSQL.Append(" AND linCodLinha = '" & Replace(M_VT.LinCompl, "'", "''") & "'")
      End If

      strSQL.Append(" AND lprDataPreco <= " & oDll.CR_FormatData(M_VT.dtInicio, M_iClasseBD))
      If Trim(CodPrestador) <> "" Then
        strSQL.Append(" AND linCodPrestador = '" & Replace(CodPrestador, "'", "''") & "'")
      End If

      'Insere a condição logica para lidCodLinha = a lprCodLinha
      strSQL.Append(" AND linCodLinha = lidCodLinha")
      strSQL.Append(" AND lidCodPessoa=" & PES.lCodPess)
      strSQL.Append(" ORDER BY lprCodLinha ASC, lprDataPreco DESC")
    Else
      strSQL.Clear()
      strSQL.Append("SELECT lprCodLinha, lprDataPreco, lprValorPassagem  FROM LINHA, LINHA_PRECO ")
      strSQL.Append(" WHERE LINHA.linCodLinha = LINHA_PRECO.lprCodLinha ")


      strSQL.Append(" AND lprDataPreco <= " & oDll.CR_FormatData(M_VT.dtFim, M_iClasseBD))
      strSQL.Append(" AND linTipoPassagem = '3' ")
      strSQL.Append(" AND linCodLinha = '" & Replace(M_VT.LinCompl, "'", "''") & "'")

      If Trim(CodPrestador) <> "" Then
        strSQL.Append(" AND linCodPrestador = '" & Replace(CodPrestador, "'", "''") & "'")
      End If

      strSQL.Append(" ORDER BY lprCodLinha ASC, lprDataPreco DESC")
    End If

    rs = goCnxA.Execute(strSQL.ToString)

    lprCodlinha = rs.Fields(0)
    lprDataPreco = rs.Fields(1)
    lprValorPassagem = rs.Fields(2)
    'inicializar tabela precos
    qtd = 0 'qtd DE PRECOS PARA CADA PESSOA
    vUBpassagem = -1 'UBOUND DA TABELA

    If M_VT.TpVale = -1 Then

      'Busca local na LINHA da data maxima que seja menor ou igual á data de admissão
      Do While Not rs.EOF()
        Linha = lprCodlinha.Value
        Do While lprCodlinha.Value = Linha
          If qtd = 0 Then
            Stack.Push(3)
            GoTo IncrementaPassagem
Ret_Incrementa1:
            passagem(vUBpassagem).Linha = lprCodlinha.Value
            passagem(vUBpassagem).vData = lprDataPreco.Value
            passagem(vUBpassagem).Preco = oDll.CR_fFormataValor((lprValorPassagem.Value))
            qtd = 1
          End If
          'Vai para o proximo registro de LINHA-PRECO
          rs.MoveNext()

          If rs.EOF Then
            Exit Do
          Else
            System.Windows.Forms.Application.DoEvents()
            'VT.Preco carrega  última passagem valida menor ou igual data admissão
          End If
        Loop
        qtd = 0

        System.Windows.Forms.Application.DoEvents()
      Loop

    Else

      'Busca local na LINHA da menor data que seja maior ou igual á data de início
      Do While Not rs.EOF()
        Linha = CStr(lprCodlinha.Value)
        Do While lprCodlinha.Value = Linha
          If qtd = 0 Then
            If CDate(lprDataPreco.Value).ToString("yyyy/MM/dd") <= CDate(M_VT.dtInicio).ToString("yyyy/MM/dd") Then
              qtd = 3
            Else
              DataPreco = lprDataPreco.Value
              precoLinha = oDll.CR_fFormataValor((lprValorPassagem.Value))
              M_VT.DtPesq = lprDataPreco.Value
              qtd = 1
            End If
          ElseIf qtd = 1 Then
            valor = oDll.CR_fFormataValor((lprValorPassagem.Value))
            qtd = 2
          End If

          'Vai para o proximo registro de passagem
          rs.MoveNext()

          If rs.EOF Then
            Exit Do
          Else
            'VT.Preco carrega o menor valor de passagem.
          End If

        Loop
        If qtd = 1 Or qtd = 2 Then
          Stack.Push(4)
          GoTo IncrementaPassagem
Ret_Incrementa2:
          passagem(vUBpassagem).Linha = Linha
          passagem(vUBpassagem).vData = DataPreco
          ' Pays only the fare increase inside the period, never less than 0, as in f0033.
          passagem(vUBpassagem).Preco = If((precoLinha - valor) < 0, 0, precoLinha - valor)
        End If


        Linha = ""
        DataPreco = ""
        precoLinha = 0
        valor = 0
        qtd = 0

      Loop

    End If
    If rs IsNot Nothing Then
      rs.Close()
    End If
    rs = Nothing
    GoTo RetornoGoSub

IncrementaPassagem:
    vUBpassagem = vUBpassagem + 1
    If vUBpassagem > vUBalocado Then
      ReDim Preserve passagem(vUBpassagem)
      vUBalocado = vUBpassagem
    End If
    GoTo RetornoGoSub

BuscaPrecoLinha:
    'busca data e preco da linha do registro corrente
    s76Dia = ""
    preco = 0
    For x = 0 To UBound(passagem)
      If Trim(passagem(x).Linha) = lidCodLinha.Value Then
        s76Dia = passagem(x).vData
        preco = passagem(x).Preco
        Exit For
      End If
    Next

' Same GoSub emulation as in f0033. Push a return code before each jump, and add a Case for each
' new one.
RetornoGoSub:
    If Stack.Count = 0 Then
      Err.Raise(3)
    End If
    Select Case Stack.Pop
      Case 1
        GoTo Ret_CarregaPassagens
      Case 2
        GoTo Ret_BuscaPreco
      Case 3
        GoTo Ret_Incrementa1
      Case 4
        GoTo Ret_Incrementa2
    End Select

  End Function

End Module
