' Loads translated rule code from SIS_CODEXEC into the in-memory executable arrays used by the
' rest of the module. It makes two passes over rows ordered by rule and line. The first pass reads
' the rules of the payroll items tied to the sheet type in FPG.CodFolha, and the second reads the
' rules in REM_REGRA with regTipo 1. Each row goes into one of five arrays picked by n16Bloco, at
' a row index iFator that keeps climbing across both passes, and its jump target is shifted by the
' running offset n16RotuloAtual. MarcaEndereco is called at each change of rule and CriaHeader
' after each pass, and both share iEndereco, sUltimoRot, sRotulo, n16RotuloAtual, iLinha and
' n16Bloco with the loops.
Imports ADODB
Imports CRLib80.crFuncoesGerais
Imports CRLib80.crTDefFAD
Imports CRLib80.crTDef
Imports CRLib80.crConst
Imports System.Text
Imports System.Windows.Forms

Partial Module M_PdrLib

    '***************************************************************************
    ' PROPRIEDADE...: M_f76CarregaExecutavel
    ' OBJETIVO......: Carrega o código executável gerado pelo tradutor
    ' SINTAXE.......: bRet = (M_fCarregaExecutavel)
    '***************************************************************************
    Public Function M_f76CarregaExecutavel() As Boolean

        ' Any runtime error, such as a type mismatch when a column value can't be stored in a
        ' typed member, jumps to the handler at the end. The handler maps it into Erro and then
        ' resumes at Final, so the recordset and connection still get closed.
        On Error GoTo CatchM_fCarExec
        
        Dim rsCodigo As New ADODB.Recordset
        Dim rConn As New ADODB.Connection
        ' One builder serves both queries; it is cleared before the second query is built.
        Dim SQL As New StringBuilder
        ' Running offset added to every non-zero jump target. It grows by the last line number of
        ' the first pass before the second pass starts.
        Dim n16RotuloAtual As Short

        ' Holds the current row's Constante column as text; concatenating with an empty string
        ' turns a null column into an empty string.
        Dim c20LabelAtual As String
        ' The result of this call is not kept: iFator is set to 1 before the loops, where it
        ' serves as the row index.
        Dim iFator As Integer = M_fMsgErro(0, "", 0, "")
        ' NroLinha of the last row read; a value of 1 marks the first row of a rule.
        Dim iLinha As Integer
        ' Only set to zero here and then handed to MarcaEndereco and CriaHeader; this function
        ' doesn't read it otherwise.
        Dim iEndereco As Integer
        ' Label of the rule being read, taken from the Rotulo column on the rule's first row.
        Dim sRotulo As String = ""

        'Inicializa a variável que armazena o rótulo "anterior"
        Dim sUltimoRot As String = ""

        ' nCountTab is handed to InsereTabela, and bBuscaDescr marks a row whose constant must be
        ' recorded as a reference base. n16Bloco picks the target array, with 0 to 4 selecting
        ' vMemExec through vMemExecQui. It starts at zero, so rows go to vMemExec until one of the
        ' calls that receive it leaves another value.
        Dim nCountTab As Integer, bBuscaDescr As Boolean, n16Bloco As Integer

        'Define campos que serão acessados...
        Dim oCodRegra As Field, oConstante As Field, oCodOp As Field, oOP1 As Field
        ' The Field references are bound once per recordset and report the current row's value
        ' after each MoveNext, so the loops never look columns up again.
        Dim oOp2 As Field, oAux1 As Field, oAux2 As Field, oDesviaPara As Field
        Dim oNroLinha As Field, oRotulo As Field, oLinSrc As Field

        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Inicializa a função
        iFator = M_fMsgErro(0, "", 0, "")

        'Define que a função retornará falsamente
        M_f76CarregaExecutavel = False
        ' Context text kept in Erro so a reported failure tells where it happened.
        Erro.OndeOcorreu = "Carga do Código Executável"

        'Inicializa o endereço corrente como zero
        iEndereco = 0

        'Flag que auxilia na Marcação das Referências a Tabelas
        bBuscaDescr = False

        'Define conexão com o BD
        rConn = New ADODB.Connection
        ' SetaConexaoPDR prepares rConn from M_iClasseBD and M_CnxString before the query runs.
        SetaConexaoPDR(rConn, M_iClasseBD, M_CnxString, True)

        'Monta o serviço de consulta 
        SQL.Append("SELECT CodRegra, Constante, CodOp, Oper1, Oper2, aux1, aux2, Desvio, NroLinha, Rotulo, LinFonte FROM SIS_CODEXEC")
        SQL.Append(" WHERE CodRegra IN")
        SQL.Append(" (SELECT rubCodigoRegra FROM RUBRICA,TIPOFOLHA_RUBRICA")
        SQL.Append(" WHERE rubCodigoRubrica=ttrCodigoRubrica")
        ' Only rules used by a payroll item linked to the current sheet type are loaded. Single
        ' quotes in FPG.CodFolha are doubled so the value stays one SQL string literal.
        SQL.Append(" And ttrTipoFolha='" & Replace(FPG.CodFolha, "'", "''") & "')")
        ' Ordering by rule, then line, keeps each rule's rows together and in order. The loops
        ' need this because a rule change is found only by comparing consecutive rows, and a
        ' NroLinha of 1 is expected first.
        SQL.Append(" ORDER BY CodRegra, NroLinha")

        'Faz a consulta, e trata o resultado
        rsCodigo = rConn.Execute(SQL.ToString, , 0)
        rsCodigo.ActiveConnection = Nothing
        rConn.Close()
        rConn = Nothing

        'Mapeia os campos do resultado da query...
        oCodRegra = rsCodigo.Fields(0)
        oConstante = rsCodigo.Fields(1)
        oCodOp = rsCodigo.Fields(2)
        oOP1 = rsCodigo.Fields(3)
        oOp2 = rsCodigo.Fields(4)
        oAux1 = rsCodigo.Fields(5)
        oAux2 = rsCodigo.Fields(6)
        oDesviaPara = rsCodigo.Fields(7)
        oNroLinha = rsCodigo.Fields(8)
        oRotulo = rsCodigo.Fields(9)
        oLinSrc = rsCodigo.Fields(10)

        'Verifica fim do recordset
        If rsCodigo.EOF = True Then
            ' An empty result for the sheet type is a failure: the message is raised through
            ' M_fMsgErro and the function leaves with False.
            iFator = M_fMsgErro(1015, _
                "Sem código executável! Traduza todas as regras!", g6TipoErro.g6Erro, "Carga do Código executável das Regras")
            GoTo Final
        End If

        'Cria os arrays de memória de código executável
        ReDim vMemExec(0)
        ' All five arrays are reset to a single slot. Rows are written from index 1 upward, so
        ' slot 0 of each is not filled by this load.
        ReDim vMemExecSec(0)
        ReDim vMemExecTer(0)
        ReDim vMemExecQua(0)
        ReDim vMemExecQui(0)

        'Cria o array de Bases de Referência
        ReDim BRHdr(0)
        ' -1 marks an empty reference list. The first recorded base overwrites this slot instead
        ' of growing the array, so with no bases BRHdr holds just -1.
        BRHdr(0) = -1
        ' Number of bases recorded so far, which is also the next free BRHdr index.
        Dim iBRCorr As Integer = 0
        ' TFVHdr is reset to one blank entry and nCountTab to zero before any InsereTabela call of
        ' this load.
        ReDim TFVHdr(0)
        TFVHdr(0).CodTab = ""
        nCountTab = 0

        'Pega o "rótulo anterior" para saber quando acabou um bloco
        sUltimoRot = UCase(Trim(oCodRegra.Value))

        'Inicializa o rótulo atual
        n16RotuloAtual = 0
        iLinha = 0

        'Primeiro índice da "row"
        iFator = 1

        c20LabelAtual = ""
        ' Each pass of the loop handles one row: it reports a rule change, copies the row into the
        ' array picked by n16Bloco, and then advances both the recordset and iFator.
        While Not rsCodigo.EOF

            'Pega a constante associada
            c20LabelAtual = "" & oConstante.Value
            ' The first rule was stored in sUltimoRot before the loop, so MarcaEndereco runs only
            ' for each later rule. The comparison ignores case and surrounding spaces: for rules
            ' A, A, B, B, C it is called at the first B and at the first C.
            If UCase(Trim(oCodRegra.Value)) <> sUltimoRot Then
                ' A False result from MarcaEndereco ends the load with the result still False;
                ' this function adds no error text of its own here.
                If Not MarcaEndereco(iFator, oCodRegra.Value, iEndereco, _
                    sUltimoRot, sRotulo, n16RotuloAtual, iLinha, n16Bloco) Then
                    GoTo Final
                End If
            End If

            ' The five branches do the same work on different arrays. A value of n16Bloco outside
            ' 0 to 4 matches none of them, so that row is dropped but iFator still advances.
            If n16Bloco = 0 Then
                ' DoEvents runs once per row so the window keeps processing messages during a long
                ' load.
                Application.DoEvents()
                ' The array grows to exactly iFator with Preserve, so its upper bound follows the
                ' shared row index. For example, if rows 1 to 3 went to vMemExec and row 4 is the
                ' first for vMemExecSec, vMemExecSec grows to 4 and its slots 1 to 3 keep their
                ' defaults.
                ReDim Preserve vMemExec(iFator)
                ' CodOp, Op1 and Op2 are stored first because the checks just below read them back
                ' from the array.
                vMemExec(iFator).CodOp = oCodOp.Value
                vMemExec(iFator).Op1 = oOP1.Value
                vMemExec(iFator).Op2 = oOp2.Value

                'Rubricas sem código definido
                'Operações 31 - 36 - Envio do Código da Rubrica como parâmetro
                If vMemExec(iFator).CodOp = 5010 Then
                    ' Only CodOp 5010 with one of these four Op2 values marks the row's constant
                    ' as a reference base number, which is recorded below.
                    If vMemExec(iFator).Op2 = 14 Or vMemExec(iFator).Op2 = 15 Or vMemExec(iFator).Op2 = 20 Or vMemExec(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExec(iFator).CodOp = 4502 And vMemExec(iFator).Op1 = 1 Then
                    ' InsereTabela gets the row's constant and nCountTab before the constant is
                    ' stored in the array. Only CodOp 4502 with Op1 equal to 1 triggers it.
                    InsereTabela(c20LabelAtual, nCountTab)
                End If

                ' Cst keeps the constant as text; the reference check below trims it and converts
                ' it with Val.
                vMemExec(iFator).Cst = c20LabelAtual
                vMemExec(iFator).Ax1 = oAux1.Value
                vMemExec(iFator).Ax2 = oAux2.Value

                ' The flag is set and cleared within the same row, so only the current row's
                ' constant is checked.
                If bBuscaDescr Then
                    'Rubricas sem código definido
                    If Trim(vMemExec(iFator).Cst) = "" Then
                        ' A marked row with a blank constant has no base number, so the load stops
                        ' with error 1013 raised as an alert.
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    ' Val reads the leading number of Cst, and that number indexes BRB. FlagTot
                    ' lets each base appear only once in BRHdr. With constants "7", "3", "7" on
                    ' marked rows, BRHdr ends as 7, 3 and iBRCorr as 2. This function never clears
                    ' FlagTot.
                    If Not BRB(Val(vMemExec(iFator).Cst)).FlagTot Then
                        ' The first base needs no growth because slot 0 already exists, holding
                        ' -1.
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If

                        BRHdr(iBRCorr) = Val(vMemExec(iFator).Cst)
                        BRB(Val(vMemExec(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    ' Cleared so the next row is judged only by its own opcode.
                    bBuscaDescr = False
                End If

                ' A zero Desvio means no jump and stays zero. Any other value is shifted by
                ' n16RotuloAtual, so with an offset of 40 a stored 5 becomes 45.
                If oDesviaPara.Value <> 0 Then
                    vMemExec(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExec(iFator).Desvio = 0
                End If

                ' After the loop iLinha still holds the last row's NroLinha, which CriaHeader and
                ' the offset update then use.
                iLinha = oNroLinha.Value

                ' Começou um bloco novo
                If iLinha = 1 Then
                    ' A null Rotulo becomes "0", since sRotulo is a String and the number is
                    ' converted to text. The label is read only on a rule's first row, so it stays
                    ' fixed while the rest of that rule is copied.
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                ' Prefixing "0" with the & operator turns a null LinFonte into "0" and a value
                ' such as 12 into "012" before it is stored in LinSrc.
                vMemExec(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 1 Then
                ' Block 1 copies the row into vMemExecSec with the same steps as block 0.
                Application.DoEvents()
                ' vMemExecSec is sized by the shared iFator, not by a count of its own rows.
                ReDim Preserve vMemExecSec(iFator)
                vMemExecSec(iFator).CodOp = oCodOp.Value
                vMemExecSec(iFator).Op1 = oOP1.Value
                vMemExecSec(iFator).Op2 = oOp2.Value

                If vMemExecSec(iFator).CodOp = 5010 Then
                    If vMemExecSec(iFator).Op2 = 14 Or _
                       vMemExecSec(iFator).Op2 = 15 Or _
                       vMemExecSec(iFator).Op2 = 20 Or _
                       vMemExecSec(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecSec(iFator).CodOp = 4502 And vMemExecSec(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If
                vMemExecSec(iFator).Cst = c20LabelAtual
                vMemExecSec(iFator).Ax1 = oAux1.Value
                vMemExecSec(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecSec(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    ' BRHdr, iBRCorr and the BRB flags are the same whichever block the row
                    ' belongs to, so a base seen in two blocks is still recorded once.
                    If Not BRB(Val(vMemExecSec(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If

                        BRHdr(iBRCorr) = Val(vMemExecSec(iFator).Cst)
                        BRB(Val(vMemExecSec(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If

                If oDesviaPara.Value <> 0 Then
                    ' The same n16RotuloAtual offset applies whichever array the row lands in.
                    vMemExecSec(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecSec(iFator).Desvio = 0
                End If

                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                vMemExecSec(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 2 Then
                ' Block 2 fills vMemExecTer in the same way.
                Application.DoEvents()
                ReDim Preserve vMemExecTer(iFator)
                vMemExecTer(iFator).CodOp = oCodOp.Value
                vMemExecTer(iFator).Op1 = oOP1.Value
                vMemExecTer(iFator).Op2 = oOp2.Value

                If vMemExecTer(iFator).CodOp = 5010 Then
                    If vMemExecTer(iFator).Op2 = 14 Or _
                       vMemExecTer(iFator).Op2 = 15 Or _
                       vMemExecTer(iFator).Op2 = 20 Or _
                       vMemExecTer(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecTer(iFator).CodOp = 4502 And vMemExecTer(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If

                vMemExecTer(iFator).Cst = c20LabelAtual
                vMemExecTer(iFator).Ax1 = oAux1.Value
                vMemExecTer(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecTer(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    If Not BRB(Val(vMemExecTer(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExecTer(iFator).Cst)
                        BRB(Val(vMemExecTer(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If

                If oDesviaPara.Value <> 0 Then
                    vMemExecTer(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecTer(iFator).Desvio = 0
                End If

                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                vMemExecTer(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 3 Then
                ' Block 3 fills vMemExecQua in the same way.
                Application.DoEvents()
                ReDim Preserve vMemExecQua(iFator)
                vMemExecQua(iFator).CodOp = oCodOp.Value
                vMemExecQua(iFator).Op1 = oOP1.Value
                vMemExecQua(iFator).Op2 = oOp2.Value

                If vMemExecQua(iFator).CodOp = 5010 Then
                    If vMemExecQua(iFator).Op2 = 14 Or _
                       vMemExecQua(iFator).Op2 = 15 Or _
                       vMemExecQua(iFator).Op2 = 20 Or _
                       vMemExecQua(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecQua(iFator).CodOp = 4502 And vMemExecQua(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If

                vMemExecQua(iFator).Cst = c20LabelAtual
                vMemExecQua(iFator).Ax1 = oAux1.Value
                vMemExecQua(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecQua(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    If Not BRB(Val(vMemExecQua(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExecQua(iFator).Cst)
                        BRB(Val(vMemExecQua(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If

                If oDesviaPara.Value <> 0 Then
                    vMemExecQua(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecQua(iFator).Desvio = 0
                End If

                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                vMemExecQua(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 4 Then
                ' Block 4, the last value handled, fills vMemExecQui in the same way.
                Application.DoEvents()
                ReDim Preserve vMemExecQui(iFator)
                vMemExecQui(iFator).CodOp = oCodOp.Value
                vMemExecQui(iFator).Op1 = oOP1.Value
                vMemExecQui(iFator).Op2 = oOp2.Value

                If vMemExecQui(iFator).CodOp = 5010 Then
                    If vMemExecQui(iFator).Op2 = 14 Or _
                       vMemExecQui(iFator).Op2 = 15 Or _
                       vMemExecQui(iFator).Op2 = 20 Or _
                       vMemExecQui(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecQui(iFator).CodOp = 4502 And vMemExecQui(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If

                vMemExecQui(iFator).Cst = c20LabelAtual
                vMemExecQui(iFator).Ax1 = oAux1.Value
                vMemExecQui(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecQui(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    If Not BRB(Val(vMemExecQui(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExecQui(iFator).Cst)
                        BRB(Val(vMemExecQui(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If

                If oDesviaPara.Value <> 0 Then
                    vMemExecQui(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecQui(iFator).Desvio = 0
                End If

                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                vMemExecQui(iFator).LinSrc = 0 & oLinSrc.Value
            End If

            ' MoveNext comes after the copy, so the bound fields show the next row on the
            ' following pass, and EOF ends the loop after the last row.
            rsCodigo.MoveNext()

            'Próximo índice da "row"
            iFator = iFator + 1
        End While

        'New 05/01/2007 - Pega a Referência do último rótulo...
        CriaHeader(iEndereco, sUltimoRot, sRotulo, n16RotuloAtual, iLinha, n16Bloco)
        ' The last rule of the pass has no following rule change, so CriaHeader handles it instead
        ' of MarcaEndereco. Its last line number is then added to the offset before the second
        ' pass. For example, if that rule ended at NroLinha 12 with an offset of 40, the offset
        ' becomes 52.
        n16RotuloAtual += iLinha

        'Obtém o código executável para REMUNERAÇÕES
        rConn = New ADODB.Connection
        ' A fresh connection is needed because the first one was closed after its query.
        SetaConexaoPDR(rConn, M_iClasseBD, M_CnxString, True)
        ' The first recordset is closed and replaced; the rows it supplied now live only in the
        ' arrays.
        rsCodigo.Close()
        rsCodigo = Nothing
        rsCodigo = New ADODB.Recordset
        rsCodigo.ActiveConnection = rConn

        SQL.Clear()
        SQL.Append("SELECT CodRegra, Constante, CodOp, Oper1, Oper2, aux1, aux2, Desvio, NroLinha, Rotulo, LinFonte FROM SIS_CODEXEC")
        SQL.Append(" WHERE CodRegra IN")
        ' The second pass loads the rules in REM_REGRA with regTipo 1, using the same columns and
        ' order as the first pass.
        SQL.Append(" (SELECT regCodRegra FROM REM_REGRA WHERE regTipo = 1)")
        SQL.Append(" ORDER BY CodRegra, NroLinha")

        'Faz a consulta, e trata o resultado
        rsCodigo = rConn.Execute(SQL.ToString, , 0)
        ' The fields are bound again because the earlier ones belonged to the closed recordset.
        oCodRegra = rsCodigo.Fields(0)
        oConstante = rsCodigo.Fields(1)
        oCodOp = rsCodigo.Fields(2)
        oOP1 = rsCodigo.Fields(3)
        oOp2 = rsCodigo.Fields(4)
        oAux1 = rsCodigo.Fields(5)
        oAux2 = rsCodigo.Fields(6)
        oDesviaPara = rsCodigo.Fields(7)
        oNroLinha = rsCodigo.Fields(8)
        oRotulo = rsCodigo.Fields(9)
        oLinSrc = rsCodigo.Fields(10)

        rsCodigo.ActiveConnection = Nothing
        rConn.Close()
        rConn = Nothing

        ' Having no rules of this kind is not an error: the payroll code is already loaded, so the
        ' function returns True.
        If rsCodigo.EOF Then
            M_f76CarregaExecutavel = True
            GoTo Final
        End If

        'Pega o "rótulo anterior" para saber quando acabou um bloco
        sUltimoRot = UCase(Trim(oCodRegra.Value))

        c20LabelAtual = ""
        ' iFator is not reset, so these rows continue after the first pass. If the first pass
        ' ended at row 120, the first row here is written at 121.
        While Not rsCodigo.EOF

            'Pega a constante associada
            c20LabelAtual = "" & oConstante.Value
            ' sUltimoRot was reset to this pass's first rule, so the switch from the last payroll
            ' rule to the first remuneration rule doesn't call MarcaEndereco. The earlier rule was
            ' already passed to CriaHeader after the first loop.
            If UCase(Trim(oCodRegra.Value)) <> sUltimoRot Then
                ' n16Bloco carries over from the end of the first pass. These rows go to that
                ' block until a call that receives n16Bloco leaves another value.
                If Not MarcaEndereco(iFator, oCodRegra.Value, iEndereco, _
                    sUltimoRot, sRotulo, n16RotuloAtual, iLinha, n16Bloco) Then
                    GoTo Final
                End If
            End If

            ' The same per-row copy as in the first pass, applied to vMemExec.
            If n16Bloco = 0 Then
                Application.DoEvents()
                ReDim Preserve vMemExec(iFator)
                vMemExec(iFator).CodOp = oCodOp.Value
                vMemExec(iFator).Op1 = oOP1.Value
                vMemExec(iFator).Op2 = oOp2.Value

                If vMemExec(iFator).CodOp = 5010 Then
                    If vMemExec(iFator).Op2 = 14 Or _
                       vMemExec(iFator).Op2 = 15 Or _
                       vMemExec(iFator).Op2 = 20 Or _
                       vMemExec(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExec(iFator).CodOp = 4502 And vMemExec(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If
                vMemExec(iFator).Cst = c20LabelAtual
                vMemExec(iFator).Ax1 = oAux1.Value
                vMemExec(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExec(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    ' Bases found here join the same BRHdr list as the first pass. FlagTot flags
                    ' still set from that pass keep those bases from being added twice.
                    If Not BRB(Val(vMemExec(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExec(iFator).Cst)
                        BRB(Val(vMemExec(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If
                'New 09/02/2007
                'registros intermediarios com deslocamento de linhas....ajuste necessário

                If oDesviaPara.Value <> 0 Then
                    ' Jump targets in this pass include the offset raised after the first pass.
                    vMemExec(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExec(iFator).Desvio = 0
                End If
                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If
                vMemExec(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 1 Then
                ' vMemExecSec in this pass, with the same steps.
                Application.DoEvents()
                ReDim Preserve vMemExecSec(iFator)
                vMemExecSec(iFator).CodOp = oCodOp.Value
                vMemExecSec(iFator).Op1 = oOP1.Value
                vMemExecSec(iFator).Op2 = oOp2.Value

                If vMemExecSec(iFator).CodOp = 5010 Then
                    If vMemExecSec(iFator).Op2 = 14 Or _
                       vMemExecSec(iFator).Op2 = 15 Or _
                       vMemExecSec(iFator).Op2 = 20 Or _
                       vMemExecSec(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecSec(iFator).CodOp = 4502 And vMemExecSec(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If
                vMemExecSec(iFator).Cst = c20LabelAtual
                vMemExecSec(iFator).Ax1 = oAux1.Value
                vMemExecSec(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecSec(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    If Not BRB(Val(vMemExecSec(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExecSec(iFator).Cst)
                        BRB(Val(vMemExecSec(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If
                'New 09/02/2007
                'registros intermediarios com deslocamento de linhas....ajuste necessário
                '
                If oDesviaPara.Value <> 0 Then
                    vMemExecSec(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecSec(iFator).Desvio = 0
                End If
                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If
                vMemExecSec(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 2 Then
                ' vMemExecTer in this pass, with the same steps.
                Application.DoEvents()
                ReDim Preserve vMemExecTer(iFator)
                vMemExecTer(iFator).CodOp = oCodOp.Value
                vMemExecTer(iFator).Op1 = oOP1.Value
                vMemExecTer(iFator).Op2 = oOp2.Value

                If vMemExecTer(iFator).CodOp = 5010 Then
                    If vMemExecTer(iFator).Op2 = 14 Or _
                       vMemExecTer(iFator).Op2 = 15 Or _
                       vMemExecTer(iFator).Op2 = 20 Or _
                       vMemExecTer(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecTer(iFator).CodOp = 4502 And vMemExecTer(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If
                vMemExecTer(iFator).Cst = c20LabelAtual
                vMemExecTer(iFator).Ax1 = oAux1.Value
                vMemExecTer(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecTer(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    If Not BRB(Val(vMemExecTer(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExecTer(iFator).Cst)
                        BRB(Val(vMemExecTer(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If
                'New 09/02/2007
                'registros intermediarios com deslocamento de linhas....ajuste necessário
                '
                If oDesviaPara.Value <> 0 Then
                    vMemExecTer(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecTer(iFator).Desvio = 0
                End If
                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                vMemExecTer(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 3 Then
                ' vMemExecQua in this pass, with the same steps.
                Application.DoEvents()
                ReDim Preserve vMemExecQua(iFator)
                vMemExecQua(iFator).CodOp = oCodOp.Value
                vMemExecQua(iFator).Op1 = oOP1.Value
                vMemExecQua(iFator).Op2 = oOp2.Value

                If vMemExecQua(iFator).CodOp = 5010 Then
                    If vMemExecQua(iFator).Op2 = 14 Or _
                       vMemExecQua(iFator).Op2 = 15 Or _
                       vMemExecQua(iFator).Op2 = 20 Or _
                       vMemExecQua(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecQua(iFator).CodOp = 4502 And vMemExecQua(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If
                vMemExecQua(iFator).Cst = c20LabelAtual
                vMemExecQua(iFator).Ax1 = oAux1.Value
                vMemExecQua(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecQua(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    If Not BRB(Val(vMemExecQua(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExecQua(iFator).Cst)
                        BRB(Val(vMemExecQua(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If
                'New 09/02/2007
                'registros intermediarios com deslocamento de linhas....ajuste necessário
                '
                If oDesviaPara.Value <> 0 Then
                    vMemExecQua(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecQua(iFator).Desvio = 0
                End If
                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                vMemExecQua(iFator).LinSrc = 0 & oLinSrc.Value
            ElseIf n16Bloco = 4 Then
                ' vMemExecQui in this pass, with the same steps.
                Application.DoEvents()
                ReDim Preserve vMemExecQui(iFator)
                vMemExecQui(iFator).CodOp = oCodOp.Value
                vMemExecQui(iFator).Op1 = oOP1.Value
                vMemExecQui(iFator).Op2 = oOp2.Value

                If vMemExecQui(iFator).CodOp = 5010 Then
                    If vMemExecQui(iFator).Op2 = 14 Or _
                       vMemExecQui(iFator).Op2 = 15 Or _
                       vMemExecQui(iFator).Op2 = 20 Or _
                       vMemExecQui(iFator).Op2 = 29 Then
                        bBuscaDescr = True
                    End If
                End If

                'add count na sáida para CHKDIGI1 - C/D 
                If vMemExecQui(iFator).CodOp = 4502 And vMemExecQui(iFator).Op1 = 1 Then
                    InsereTabela(c20LabelAtual, nCountTab)
                End If
                vMemExecQui(iFator).Cst = c20LabelAtual
                vMemExecQui(iFator).Ax1 = oAux1.Value
                vMemExecQui(iFator).Ax2 = oAux2.Value

                If bBuscaDescr Then

                    If Trim(vMemExecQui(iFator).Cst) = "" Then
                        M_f76CarregaExecutavel = False
                        Erro.Codigo = 1013
                        Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
                        Erro.Tipo = g6TipoErro.g6Alerta
                        GoTo Final
                    End If

                    If Not BRB(Val(vMemExecQui(iFator).Cst)).FlagTot Then
                        If iBRCorr > 0 Then
                            ReDim Preserve BRHdr(iBRCorr)
                        End If
                        BRHdr(iBRCorr) = Val(vMemExecQui(iFator).Cst)
                        BRB(Val(vMemExecQui(iFator).Cst)).FlagTot = True
                        iBRCorr += 1
                    End If
                    bBuscaDescr = False
                End If
                'New 09/02/2007
                'registros intermediarios com deslocamento de linhas....ajuste necessário
                '
                If oDesviaPara.Value <> 0 Then
                    vMemExecQui(iFator).Desvio = oDesviaPara.Value + n16RotuloAtual
                Else
                    vMemExecQui(iFator).Desvio = 0
                End If

                iLinha = oNroLinha.Value

                'Começou um bloco novo
                If iLinha = 1 Then
                    If IsDBNull(oRotulo.Value) Then
                        sRotulo = 0
                    Else
                        sRotulo = oRotulo.Value
                    End If
                End If

                vMemExecQui(iFator).LinSrc = 0 & oLinSrc.Value
            End If

            rsCodigo.MoveNext()

            'Próximo índice da "row"
            iFator = iFator + 1
        End While

        'New 05/01/2007 - Pega a Referência do último rótulo...
        CriaHeader(iEndereco, sUltimoRot, sRotulo, n16RotuloAtual, iLinha, n16Bloco)

        ' Success is set only after both passes and the final CriaHeader; the only other way to
        ' return True is an empty second query.
        M_f76CarregaExecutavel = True

' Every exit path ends here, including the handler's Resume. Only objects still open are closed,
' so an object closed earlier isn't closed again.
Final:
        If rsCodigo IsNot Nothing AndAlso rsCodigo.State <> ObjectStateEnum.adStateClosed Then rsCodigo.Close()
        If rConn IsNot Nothing AndAlso rConn.State <> ObjectStateEnum.adStateClosed Then rConn.Close()
        rsCodigo = Nothing

        Exit Function

CatchM_fCarExec:
        Erro.Tipo = g6TipoErro.g6Alerta
        ' Error 7 is reported as lack of memory and error 13, a type mismatch, as untranslated
        ' code, both as alerts. Any other error keeps its own number, is raised to the error type,
        ' and gets a description built from Erl and Err.Description.
        If Err.Number = 7 Then
            Erro.Codigo = 1007
            Erro.Descricao = "Memória insuficiente!"
        ElseIf Err.Number = 13 Then
            Erro.Codigo = 1013
            Erro.Descricao = "Código executável inválido! Traduza todas as regras!"
        Else
            Erro.Codigo = Err.Number
            Erro.Descricao = "Ln.: " & Erl() & " " & Err.Description
            Erro.Tipo = g6TipoErro.g6Erro
        End If
        M_f76CarregaExecutavel = False
        ' After an unexpected error, vMExecHdr and all five executable arrays are released, so
        ' nothing from this load is left in them.
        vMExecHdr = Nothing
        vMemExec = Nothing
        vMemExecSec = Nothing
        vMemExecTer = Nothing
        vMemExecQua = Nothing
        vMemExecQui = Nothing
        ' Resume Final clears the error state and continues at the cleanup, which then exits the
        ' function.
        Resume Final
        Resume
    End Function
End Module
