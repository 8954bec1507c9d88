' Loads in-memory payroll caches from ADO queries on goCnxA. It fills the range-table headers and
' bands (TFVHdr, TFVVlr), one person's financial-record entries for the totalizer codes over a
' window of months (BRTot, reached through BRB().EndTot), and the header fields and values of the
' person's original sheet (PES, BRBX). Each function builds its SQL with a StringBuilder, binds
' ADODB.Field references once and walks the recordset, storing rows in flat arrays chained by Link
' indexes where -1 ends a chain. M_fCarregaTbFxValores needs TFVHdr already filled with the wanted
' table codes and rebuilds it. M_fCarregaRubTotaliza needs BRHdr filled with codes, or -1 in slot
' 0.
Option Strict Off
Option Explicit On

Imports System.Text
Imports CRLib80

Partial Module M_PdrLib

    '-------------------------------------------------------------------------------------------------
    'performance e relatório

    '-------------------------------------------------------------------------

    'NOVA FUNÇÃO PARA CARGA OTIMIZADA DA TABELA_FAIXA
    '-------------------------------------------------------------------------------------------------
    Public Function M_fCarregaTbFxValores(ByVal pCodEmp As String, ByVal pDataLimite As Object) As Short

        ' Return stack for the local GoTo subroutine: 1 is pushed before jumping to BuscaHdr,
        ' which pops it to jump back to RetBuscaHdr; an empty stack raises error 3 into
        ' ErrorHandler.
        Dim oStknota As New Stack(Of Integer)
        On Error GoTo ErrorHandler
        Dim rs As ADODB.Recordset
        Dim i As Short
        Dim hg As String
        Dim SQL As New StringBuilder

        ' An empty code in slot 0 means nothing to load, and ErrorHandler leaves exactly this
        ' state after a failure. The function then exits returning the Short default 0.
        If TFVHdr(0).CodTab = "" Then
            Exit Function
        End If
        'SQL simples porque não precisa do cabeçalho como referencial
        'Até porque pode haver outras tabelas "apensadas" na FAIXA_Header e/ou Valor
        Dim hg1 As String

        SQL.Append("SELECT DISTINCT tbfCodTabela,tbfCodEmpresa,tbfDtInicVigencia")
        SQL.Append(" FROM TABELA_FAIXA")
        ' Rows of company '000' compete with the caller's company. The descending company sort in
        ' the ORDER BY puts a company code that sorts above '000' ahead of the '000' rows.
        SQL.Append(" WHERE (tbfCodEmpresa='000' OR tbfCodEmpresa='" & Replace(pCodEmp, "'", "''") & "')")
        SQL.Append(" AND tbfDtInicVigencia <= " & oDll.CR_FormatData(pDataLimite, M_iClasseBD))
        SQL.Append(" AND (")
        hg1 = ""
        ' Adds one OR clause per requested code, so TFVHdr must hold at least one element here.
        For i = 0 To UBound(TFVHdr)
            SQL.Append(hg1 & "tbfCodTabela='" & Replace(TFVHdr(i).CodTab, "'", "''") & "'")
            hg1 = " OR "
        Next i
        ' The loop below keeps only the first row of each code, so this order chooses the version.
        ' For example, rows ('001', older date) and ('000', newer date) keep '001'; within one
        ' company the latest start date not after pDataLimite wins.
        SQL.Append(") ORDER BY tbfCodTabela ASC,tbfCodEmpresa DESC, tbfDtinicVigencia DESC")

        rs = goCnxA.Execute(SQL.ToString)

        Dim tbfCodTabel As ADODB.Field
        Dim tbfCodEmpresa As ADODB.Field
        Dim tbfDtInicVigencia As ADODB.Field

        tbfCodTabel = rs.Fields(0)
        tbfCodEmpresa = rs.Fields(1)
        tbfDtInicVigencia = rs.Fields(2)

        ' TFVHdr is rebuilt from the query, so requested codes with no effective version drop out.
        ' a1 ends as the count of distinct codes found.
        ReDim TFVHdr(0)
        Dim a1 As Short
        a1 = 0
        hg = ""
        Do While Not rs.EOF
            ' A new code starts a header; later rows of the same code are skipped. Slot 0 already
            ' exists after the ReDim, so only a1 > 0 grows the array.
            If hg <> tbfCodTabel.Value Then
                hg = tbfCodTabel.Value
                If a1 <> 0 Then
                    ReDim Preserve TFVHdr(a1)
                End If
                With TFVHdr(a1)
                    .CodTab = tbfCodTabel.Value
                    .CodEmp = tbfCodEmpresa.Value
                    .DataVig = tbfDtInicVigencia.Value
                    ' Stays -1 until the band pass points it at the code's first band.
                    .Link = -1
                End With
                a1 = a1 + 1
                'Sem participação de TABELA_FAIXA_HEADER
            End If
            rs.MoveNext()
        Loop
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        'agora carrega os valores
        'cada header pode ter VÁRIAS Faixas
        SQL.Clear()
        ' Fetches bands only for the exact (company, code, start date) chosen for each header, so
        ' other versions and the losing company's rows are excluded.
        SQL.Append("SELECT tbfCodTabela, tbfNroFaixa, tbfValorLimiteSup, tbfFatorMultiplic, tbfFatorDivisao, tbfValorSoma, tbfValorDeduzir, tbfTeto FROM TABELA_FAIXA")
        SQL.Append(" WHERE (")
        hg1 = ""
        For i = 0 To UBound(TFVHdr)
            SQL.Append(hg1 & "(tbfCodEmpresa='" & Replace(TFVHdr(i).CodEmp, "'", "''") & "'")
            SQL.Append(" AND tbfCodTabela='" & Replace(TFVHdr(i).CodTab, "'", "''") & "'")
            SQL.Append(" AND tbfDtInicVigencia=" & oDll.CR_FormatData(TFVHdr(i).DataVig, M_iClasseBD) & ")")
            hg1 = " OR "
        Next i
        ' Groups each code's bands together in band order; the chaining below depends on this
        ' contiguity.
        SQL.Append(") ORDER BY tbfCodTabela ASC,tbfNroFaixa ASC")

        rs = goCnxA.Execute(SQL.ToString)

        Dim TbfCodTabela As ADODB.Field
        Dim tbfNroFaixa1 As ADODB.Field
        Dim tbfValorlimiteSup1 As ADODB.Field
        Dim tbfFatorMultiplic1 As ADODB.Field
        Dim tbfFatorDivisao1 As ADODB.Field
        Dim tbfValorsoma1 As ADODB.Field
        Dim tbfvalorDeduzir1 As ADODB.Field
        Dim tbfTeto1 As ADODB.Field

        TbfCodTabela = rs.Fields(0)
        tbfNroFaixa1 = rs.Fields(1)
        tbfValorlimiteSup1 = rs.Fields(2)
        tbfFatorMultiplic1 = rs.Fields(3)
        tbfFatorDivisao1 = rs.Fields(4)
        tbfValorsoma1 = rs.Fields(5)
        tbfvalorDeduzir1 = rs.Fields(6)
        tbfTeto1 = rs.Fields(7)

        ReDim TFVVlr(0)
        ' iVlr is the next free TFVVlr slot, pVlrAnt the first band index of the current code, and
        ' pVlrIni the previous band of the same code, or -1 at a chain start.
        Dim iVlr, pVlrAnt, pVlrIni As Short
        iVlr = 0
        pVlrAnt = -1
        pVlrIni = -1
        hg = ""
        While Not rs.EOF

            ' Example: code A with bands 1 and 2, then code B with band 1, gives TFVVlr 0, 1, 2.
            ' The chains are TFVHdr(A).Link=0, TFVVlr(0).Link=1, TFVVlr(1).Link=-1 and
            ' TFVHdr(B).Link=2.
            If hg <> TbfCodTabela.Value Then
                hg = TbfCodTabela.Value
                pVlrAnt = iVlr
                pVlrIni = -1
                oStknota.Push(1)
                GoTo BuscaHdr
RetBuscaHdr:
                ' a1 here is the header index set by BuscaHdr, no longer the header count.
                TFVHdr(a1).Link = pVlrAnt
                'ir add sequencial de referência de detalhes
            End If

            If iVlr <> 0 Then
                ReDim Preserve TFVVlr(iVlr)
            End If

            With TFVVlr(iVlr)
                ' CShort fails on a Null or non-numeric band number, which sends control to
                ' ErrorHandler and disables the cache.
                .NroFaixa = CShort(tbfNroFaixa1.Value)
                .LimSuperior = oDll.CR_fFormataValor(tbfValorlimiteSup1.Value)
                .FM = oDll.CR_fFormataValor(tbfFatorMultiplic1.Value)
                .FD = oDll.CR_fFormataValor(tbfFatorDivisao1.Value)
                .VlrSoma = oDll.CR_fFormataValor(tbfValorsoma1.Value)
                .VlrDeduz = oDll.CR_fFormataValor(tbfvalorDeduzir1.Value)
                .Teto = oDll.CR_fFormataValor(tbfTeto1.Value)
                .Link = -1
                ' Extends the current code's chain by pointing its previous band at this one.
                If pVlrIni > -1 Then
                    TFVVlr(pVlrIni).Link = iVlr
                End If
            End With
            pVlrIni = iVlr
            iVlr = iVlr + 1

            rs.MoveNext()

        End While
        M_fCarregaTbFxValores = 0
FimCarga:
        ' Shared exit for success, for ErrorHandler through Resume, and for a header that was not
        ' found.
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function
ErrorHandler:
        ' After any runtime error, TFVHdr is reset to one empty code so the next call exits at the
        ' top. TFVVlr is erased and -1 is returned; Resume also clears the error state.
        MsgBox("Erro na Carga das Tabelas de Faixas. Cache desabilitado!", MsgBoxStyle.Information, "Inicialização")
        ReDim TFVHdr(0)
        TFVHdr(0).CodTab = ""
        Erase TFVVlr
        M_fCarregaTbFxValores = -1
        Resume FimCarga
' Local subroutine, entered only by GoTo after a push: a linear search of TFVHdr for the current
' band's code.
BuscaHdr:
        a1 = -1
        For i = 0 To UBound(TFVHdr)
            If TFVHdr(i).CodTab = TbfCodTabela.Value Then
                a1 = i
                Exit For
            End If
        Next i
        ' A band whose code matches no header disables the cache exactly as ErrorHandler does and
        ' returns -1.
        If a1 = -1 Then
            MsgBox("Erro na Carga das Tabelas de Faixas. Cache desabilitado!", MsgBoxStyle.Information, "Inicialização")
            ReDim TFVHdr(0)
            TFVHdr(0).CodTab = ""
            Erase TFVVlr
            M_fCarregaTbFxValores = -1
            GoTo FimCarga
        End If
        ' Only marker 1 is pushed in this function, and it returns control to RetBuscaHdr.
        If oStknota.Count = 0 Then Err.Raise(3)
        Select Case oStknota.Pop
            Case 1
                GoTo RetBuscaHdr
        End Select

    End Function
    'agora a carga da FichaFinanceira de TRABALHO
    'temos de agir no conceito de descapitalização das rubricas por limitação de vigência
    'carrega TRBHDR e TRBDET onde alimentados da parte de Totalizadores de acordo com Rubr.Hdr e as cadeias "totalizadas"

    Public Function M_fCarregaRubTotaliza(ByVal pCodPessoa As Integer) As Short

        ' M_CargaCompleta stays False while loading. The early exit and FimFunc set it True, and
        ' FimFunc is reached on success and after errors.
        On Error GoTo ErrorHandler
        M_CargaCompleta = False
        Dim rsO As ADODB.Recordset
        Dim SQLIn As New StringBuilder
        Dim SQLTT As Object = Nothing
        Dim SQLUlt As Object = Nothing
        Dim iRetAux As Short = M_fMsgErro(0, "", 0, "")
        Dim iC As Short
        Dim SQLTot As String = ""
        Dim x3, x4, x5 As Short
        Dim CodRub As Short
        ' Progress marker updated through the code; ErrorHandler uses it to choose which SQL text
        ' to display.
        Dim x3Trilha As Short = 0
        Dim cFolha As String

        ' BRHdr(0) = -1 means there are no totalizer codes; returns 0 and marks the load complete
        ' without querying.
        If BRHdr(0) = -1 Then 'não há totalizadores
            M_fCarregaRubTotaliza = 0
            M_CargaCompleta = True
            Exit Function
        End If

        x3Trilha = 1
        ' Window end: a day/month/year string for the month after BRD(29).Data, with the day taken
        ' from CR_fUltimoDiaMes. DateAdd wraps the year, so a reference date in month 12 yields
        ' month 1 of the next year.
        SQLTT = DateAdd("m", 1, BRD(29).Data)
        SQLTT = oDll.CR_fUltimoDiaMes(Month(SQLTT), Year(SQLTT)) & "/" & Month(SQLTT) & "/" & Year(SQLTT)
        M_dRTotDtFim = SQLTT
        x3Trilha = 2
        ' Window start: the same day 26 months before the reference date, kept as a Date.
        SQLUlt = DateAdd("m", -26, BRD(29).Data)
        M_dRTotDtInic = CDate(SQLUlt)
        x3Trilha = 3
        x3Trilha = 21

        'TRILHA DETALHE: 1 - elemento de cadeia(série) aqui -> quantificação
        '       Para agilizar a carga caso não encontrado, substitui o trecho com grade de folha
        '       folha 0 /sem caractesrística/
        '       grade de latitude até 26 meses ?????
        'analisar impacto nos totalizadores
        SQLIn.Append("SELECT finTipoFolhaSecund,finCaracFolha,")
        SQLIn.Append(" finDtInicVigencia,fihDataPagto,finCodigoRubrica,")
        SQLIn.Append(" finValorReferencia,finValorMonetario")
        SQLIn.Append(" FROM FICHAFINANC_HEADER,FICHAFINANC_DETALHE ")
        ' The person code is an Integer, concatenated without quotes.
        SQLIn.Append(" WHERE fihCodPessoa=" & pCodPessoa)
        SQLIn.Append(" AND fihCodPessoa=finCodPessoa")
        SQLIn.Append(" AND fihDataCompet=finDataCompet")
        SQLIn.Append(" AND fihTipoFolha=finTipoFolha")
        SQLIn.Append(" AND fihTipoFolhaSecund=finTipoFolhaSecund")
        SQLIn.Append(" AND fihDtInicVigencia=finDtInicVigencia")
        SQLIn.Append(" AND fihCaracFolha=finCaracFolha")
        ' Both bounds are inclusive on the start-of-validity date.
        SQLIn.Append(" AND finDtInicVigencia >= " & oDll.CR_FormatData(SQLUlt, M_iClasseBD))
        SQLIn.Append(" AND finDtInicVigencia <= " & oDll.CR_FormatData(SQLTT, M_iClasseBD))
        SQLIn.Append(" AND (")

        x3Trilha = 4
        SQLTot = ""
        x4 = UBound(BRHdr)
        cFolha = ""
        ' One OR clause per totalizer code. SQLTot repeats only this filter so the handler can
        ' show it alone.
        For x3 = 0 To x4
            'cria base para roteiro de carga de rubricas mensais para totalização  usando códigos de totalizadores
            SQLIn.Append(cFolha & " finCodigoRubrica=" & BRHdr(x3))
            SQLTot = SQLTot & cFolha & " finCodigoRubrica=" & BRHdr(x3)
            cFolha = " OR"
        Next x3
        SQLIn.Append(" )")

        'agiliza cálculo por exéc conjunta folhas 
        SQLIn.Append(" ORDER BY  finCodigoRubrica ASC, finDtInicVigencia ASC")
        x3Trilha = 5

        rsO = goCnxA.Execute(SQLIn.ToString)

        Dim finCodigoFolha As ADODB.Field
        Dim finCaracFolha As ADODB.Field
        Dim finDtInicVigencia As ADODB.Field
        Dim fihDataPagto As ADODB.Field
        Dim finCodigoRubrica As ADODB.Field
        Dim finValorRef As ADODB.Field
        Dim finVlr As ADODB.Field

        finCodigoFolha = rsO.Fields(0)
        finCaracFolha = rsO.Fields(1)
        finDtInicVigencia = rsO.Fields(2)
        fihDataPagto = rsO.Fields(3)
        finCodigoRubrica = rsO.Fields(4)
        finValorRef = rsO.Fields(5)
        finVlr = rsO.Fields(6)

        'verificação de continuidade para eficiencia de loop: cada rubrica deve estar contigua a deta
        'ou senao cria-se grade para ela :-)
        x3Trilha = 6
        ' BRTot is rebuilt on each call. Every totalizer's EndTot is reset to -1 so that codes
        ' with no rows in the window read as having none.
        ReDim BRTot(0)
        For x3 = 0 To x4
            BRB(BRHdr(x3)).EndTot = -1
            'limpando ponteiro antes de começar leitura nesta trip
        Next x3
        x3Trilha = 7

        iRetAux = 0
        iC = 0
        x5 = -1
        CodRub = 0
        Do While Not rsO.EOF
            ' On each new code, its EndTot gets the BRTot index of its first row, and x5 is reset
            ' so the new chain does not link to the previous code's rows.
            If finCodigoRubrica.Value <> CodRub Then
                x3Trilha = 8
                'se o totalizador não existir como rubrica a busca folha retorna BRB.EndTot com valor "não instanciado"
                BRB(finCodigoRubrica.Value).EndTot = iC
                CodRub = finCodigoRubrica.Value
                x5 = -1 'não há ponteiro para o Header de tot.
            End If
            x3Trilha = 9
            ' Slot 0 already exists from ReDim BRTot(0); later rows grow the array by one.
            If iC > 0 Then
                ReDim Preserve BRTot(iC)
            End If

            x3Trilha = 10
            BRTot(iC).CodFolha = finCodigoFolha.Value
            x3Trilha = 11
            BRTot(iC).CaracFolha = finCaracFolha.Value
            x3Trilha = 12
            BRTot(iC).DataInic = finDtInicVigencia.Value
            x3Trilha = 13
            BRTot(iC).DataPgto = fihDataPagto.Value
            x3Trilha = 14
            BRTot(iC).Ref = oDll.CR_fFormataValor(finValorRef.Value)
            x3Trilha = 15
            BRTot(iC).Vlr = oDll.CR_fFormataValor(finVlr.Value)
            x3Trilha = 16
            BRTot(iC).Link = -1
            x3Trilha = 17
            ' Example: code 10 with three rows and then code 12 with one gives BRTot 0→1→2→-1 with
            ' EndTot(10)=0, and BRTot(3).Link=-1 with EndTot(12)=3.
            If x5 > -1 Then
                BRTot(x5).Link = iC
            End If
            x3Trilha = 18
            x5 = iC
            iC = iC + 1
            x3Trilha = 19
            iRetAux = iRetAux + 1
            rsO.MoveNext()
        Loop
        x3Trilha = 19
        M_fCarregaRubTotaliza = 0

FimFunc:
        M_CargaCompleta = True
        If Not rsO Is Nothing Then rsO.Close()
        rsO = Nothing
        Exit Function
ErrorHandler:
        ' Marker 21 covers the date and SQL setup, 4 the code filter loop and 5 the Execute. For 5
        ' both the full query and the filter are shown.
        Select Case x3Trilha
            Case 21
                MsgBox(SQLIn.ToString, MsgBoxStyle.Critical, "Trilha Execução Ln.:  " & x3Trilha)
                MsgBox(Err.Number & " - " & ErrorToString, MsgBoxStyle.Critical, "Trilha Execução Ln.: " & x3Trilha)
            Case 4
                MsgBox(SQLTot, MsgBoxStyle.Critical, "Trilha Execução Ln.: " & x3Trilha)
                MsgBox(Err.Number & " - " & ErrorToString, MsgBoxStyle.Critical, "Trilha Execução Ln.: " & x3Trilha)
            Case 5
                MsgBox(SQLIn.ToString, MsgBoxStyle.Critical, "Trilha Execução Ln.: " & x3Trilha)
                MsgBox(SQLTot, MsgBoxStyle.Critical, "Trilha Execução Ln.: " & x3Trilha)
                MsgBox(Err.Number & " - " & ErrorToString, MsgBoxStyle.Critical, "Trilha Execução Ln.: " & x3Trilha)
            Case Else
                MsgBox(Err.Number & " - " & ErrorToString, MsgBoxStyle.Critical, "Trilha Execução Ln.: " & x3Trilha)

        End Select
        ' Reports through M_fMsgErro with this context label and returns -1. Resume FimFunc then
        ' closes the recordset and still sets M_CargaCompleta.
        iRetAux = M_fMsgErro(Err.Number, Err.Description, 0, "Carga Rubr. Totalizáveis")
        M_fCarregaRubTotaliza = -1
        Resume FimFunc
    End Function

    'buscar rubricas originais da pessoa quando mudança de Vínculo ou outro Enquadramento
    ' faz mais sentido buscar a ficha em trabalho do que rebuscar no banco de dados (volume de leitura)
    Public Function M_fBuscaRubFolOrig(ByVal pCodPessoa As Integer) As Boolean
        ' Reads header and detail rows of the person's original sheet, selected by
        ' FPG.CompetOriginal, FPG.CodFolha and FPG.DtIniVigOrig with characteristic 0.
        Dim SQL As New StringBuilder
        On Error GoTo ErrorHandler
        Dim iRetAux As Short
        iRetAux = M_fMsgErro(0, "", 0, "") 'IDENTIFICAR ERRO
        SQL.Append("SELECT fihDataCompet, fihDtInicVigencia, fihDtFimVigencia, fihCodEmpresa, fihNroFilial, fihCodLotacao, fihCodGRPS, ")
        SQL.Append(" fihESCodCateg, fihCodCargo, fihNroMatrExterno, fihESIndMV, fihESIndSimples, fihESGrauExp, fihESMatrESocial, ")
        SQL.Append(" fihESMatrESocialTx, fihDataPagto,finCodigoRubrica,finValorReferencia, finValorMonetario ")
        SQL.Append(" FROM FICHAFINANC_HEADER, FICHAFINANC_DETALHE ")
        SQL.Append(" WHERE fihCodPessoa = " & pCodPessoa)
        ' CompetOriginal is concatenated without quotes, as a number.
        SQL.Append(" AND fihDataCompet=" & FPG.CompetOriginal)
        SQL.Append(" AND fihTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
        SQL.Append(" AND fihCaracFolha=0")
        SQL.Append(" AND fihDtInicVigencia = " & oDll.CR_FormatData(FPG.DtIniVigOrig, M_iClasseBD))
        SQL.Append(" AND fihCodPessoa = finCodPessoa")
        SQL.Append(" AND fihDataCompet = finDataCompet")
        SQL.Append(" AND fihTipoFolha = finTipoFolha")
        SQL.Append(" AND fihTipoFolhaSecund = finTipoFolhaSecund")
        SQL.Append(" AND fihDtInicVigencia = finDtInicVigencia")
        SQL.Append(" AND fihCaracFolha = finCaracFolha")

        Dim rs As ADODB.Recordset = goCnxA.Execute(SQL.ToString)

        Dim fihDataCompet As ADODB.Field
        Dim fihDtInicVigencia As ADODB.Field
        Dim fihDtFimVigencia As ADODB.Field
        Dim fihCodEmpresa As ADODB.Field
        Dim fihNroFilial As ADODB.Field
        Dim fihCodLotacao As ADODB.Field
        Dim fihCodGrps As ADODB.Field
        Dim fihESCodCateg As ADODB.Field
        Dim fihCodCargo As ADODB.Field
        Dim fihNroMatrExterno As ADODB.Field
        Dim fihESIndMV As ADODB.Field
        Dim fihESIndSimples As ADODB.Field
        Dim fihESGrauExp As ADODB.Field
        Dim fihESMatrESocial As ADODB.Field
        Dim fihESMatrESocialTx As ADODB.Field
        Dim finCodigoRubrica As ADODB.Field
        Dim finReferencia As ADODB.Field
        Dim finValor As ADODB.Field
        Dim fihDataPagto As ADODB.Field

        fihDataCompet = rs.Fields(0)
        fihDtInicVigencia = rs.Fields(1)
        fihDtFimVigencia = rs.Fields(2)
        fihCodEmpresa = rs.Fields(3)
        fihNroFilial = rs.Fields(4)
        fihCodLotacao = rs.Fields(5)
        fihCodGrps = rs.Fields(6)
        fihESCodCateg = rs.Fields(7)
        fihCodCargo = rs.Fields(8)
        fihNroMatrExterno = rs.Fields(9)
        fihESIndMV = rs.Fields(10)
        fihESIndSimples = rs.Fields(11)
        fihESGrauExp = rs.Fields(12)
        fihESMatrESocial = rs.Fields(13)
        fihESMatrESocialTx = rs.Fields(14)
        fihDataPagto = rs.Fields(15)
        finCodigoRubrica = rs.Fields(16)
        finReferencia = rs.Fields(17)
        finValor = rs.Fields(18)
        'Próximo lê folhas se existir ocorrência
        'Rubr. Folha Original
        '    -carrega
        If rs.EOF Then
            M_fBuscaRubFolOrig = True 'não encontrou Rubricas do Grupamento no Mês de compensação
            GoTo Saida_M_fBuscaRubFolOrig
        End If
        ' Header fields come from the first joined row. The 0 & and "" & prefixes turn a Null
        ' column into "0" or "" instead of an error; a value such as 12 becomes "012".
        PES.ESDataCompetOrig = 0 & fihDataCompet.Value 'TBLDADOSPAGTO: Dt. Pgto-competência?????????????????
        PES.ESDtInicVigenciaOrig = "" & fihDtInicVigencia.Value
        PES.ESDtFimVigenciaOrig = "" & fihDtFimVigencia.Value
        PES.ESCodEmpresaOrig = "" & fihCodEmpresa.Value
        PES.ESNroFilialOrig = 0 & fihNroFilial.Value
        PES.ESCodLotacaoOrig = "" & fihCodLotacao.Value
        PES.ESCodGPSOrig = 0 & fihCodGrps.Value
        PES.ESCodCategOrig = "" & fihESCodCateg.Value
        PES.ESfihCodCargoOrig = "" & fihCodCargo.Value
        PES.ESNroMatrExternoOrig = 0 & fihNroMatrExterno.Value
        PES.ESESIndMVOrig = 0 & fihESIndMV.Value
        PES.ESESIndSimplesOrig = 0 & fihESIndSimples.Value
        PES.ESESGrauExpOrig = 0 & fihESGrauExp.Value
        ' The eSocial registration fields are copied only when their matching flags are set.
        If M_IdMatrESocial Then
            PES.ESMatrESocialAnt = 0 & fihESMatrESocial.Value
        End If
        If M_IdMatrESocialTx Then
            PES.ESMatrESocialAntTx = "" & fihESMatrESocialTx.Value
        End If

        'FIM Rubr. Folha Original
        '    -carrega
        'Próximo lê folhas se existir ocorrência
        Do While Not rs.EOF
            ' Each detail row writes into BRBX at its code's index. A repeated code keeps the last
            ' row's values, and codes absent from this sheet keep whatever BRBX held before.
            BRBX(finCodigoRubrica.Value).Ref = oDll.CR_fFormataValor(finReferencia.Value)
            BRBX(finCodigoRubrica.Value).Vlr = oDll.CR_fFormataValor(finValor.Value)
            rs.MoveNext()
        Loop
        M_fBuscaRubFolOrig = True
Saida_M_fBuscaRubFolOrig:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing
        Exit Function
ErrorHandler:
        ' Errors are reported through M_fMsgErro and return False, unlike the True returned when
        ' no rows are found.
        iRetAux = M_fMsgErro(Err.Number, Err.Description, 0, "Busca Rubr. Folha Original")
        M_fBuscaRubFolOrig = False
        Resume Saida_M_fBuscaRubFolOrig
    End Function

End Module
