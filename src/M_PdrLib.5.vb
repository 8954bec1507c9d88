Imports ADODB
Imports CRLib80
Imports System.Text

Partial Module M_PdrLib

    Private Function MarcaEndereco(ByRef i As Integer, _
                                  ByVal pCodRegra As String, _
                                  ByRef hdrPtr As Integer, _
                                  ByRef R As String, _
                                  ByRef rot As String, _
                                  ByRef iOffSet As Short, _
                                  ByRef Linhas As Integer, _
                                  ByRef IdVtSec As Integer) As Boolean
        Dim bOk As Boolean
        'Sets the return in case of error
        bOk = True
        'Creates a new entry in the header block (vMExHdr TYPE)
        Call CriaHeader(hdrPtr, R, rot, iOffSet, Linhas, IdVtSec)
        'Checks to, se if the array is full
        If i > 28000 Then
            'If it is, perfoms array switching (Primary/secondary)
            If IdVtSec = 0 Then
                IdVtSec = 1
            ElseIf IdVtSec = 1 Then
                IdVtSec = 2
            ElseIf IdVtSec = 2 Then
                IdVtSec = 3
            ElseIf IdVtSec = 3 Then
                IdVtSec = 4
            Else
                ' All five blocks are used: False ends the load.
                Erro.Descricao = "Memória de vetores insuficiente!"
                bOk = False
                MarcaEndereco = bOk
                Exit Function
            End If
            'Restarts the array pointer and counters
            i = 1 : Linhas = 0 : iOffSet = 0
        Else
            'Sets the offset for the beginning of the next rule (if any)
            iOffSet = CShort(iOffSet + Linhas)
        End If
        'Sets the rule code
        R = Trim(pCodRegra)

        MarcaEndereco = bOk
    End Function
    Private Sub CriaHeader(ByRef hdrPtr As Integer, ByRef R As String, ByRef rot As String, ByRef iOffSet As Short, ByRef Linhas As Integer, ByRef idVtSec As Integer)
        'Primeiramente cria o header com as informações da regra em linguagem nativa
        hdrPtr = hdrPtr + 1
        ReDim Preserve vMExecHdr(hdrPtr)
        vMExecHdr(hdrPtr).CodRegra = UCase(R)
        vMExecHdr(hdrPtr).Marca = rot
        vMExecHdr(hdrPtr).EndMem = CShort(iOffSet + 1)
        vMExecHdr(hdrPtr).NroLin = CShort(Linhas)
        'Indicador de vetor primário ou secundário
        If idVtSec = 0 Then
            vMExecHdr(hdrPtr).VtPriSec = 1
        ElseIf idVtSec = 1 Then
            vMExecHdr(hdrPtr).VtPriSec = 2
        ElseIf idVtSec = 2 Then
            vMExecHdr(hdrPtr).VtPriSec = 3
        ElseIf idVtSec = 3 Then
            vMExecHdr(hdrPtr).VtPriSec = 4
        ElseIf idVtSec = 4 Then
            vMExecHdr(hdrPtr).VtPriSec = 5
        End If
    End Sub
    Private Sub InsereTabela(ByVal pConstante As String, ByRef tfv_i As Integer)
        Dim j As Integer
        Dim bFant As Boolean
        'Incluso em 13/12/1999 pois estavam aparecendo derefenciando no vetor com código "" (Vazio)
        If pConstante.Trim = "" Then Exit Sub
        'Caso tenha a primeira constante montada
        If tfv_i = 0 Then
            TFVHdr(tfv_i).CodTab = Trim(pConstante)
            TFVHdr(tfv_i).CodEmp = ""
            TFVHdr(tfv_i).DataVig = ""
            TFVHdr(tfv_i).Link = -1 'pois é uma referencia para os elementos calculados
            tfv_i += 1
        Else
            bFant = False
            ' A linear search over the whole array keeps table codes unique. A duplicate leaves
            ' tfv_i unchanged.
            For j = 0 To UBound(TFVHdr, 1)
                If TFVHdr(j).CodTab = Trim(pConstante) Then
                    bFant = True
                    Exit For
                End If
            Next j
            'Se não achou tabela de DIG, escreve ela
            If bFant = False Then
                ReDim Preserve TFVHdr(tfv_i)
                TFVHdr(tfv_i).CodTab = Trim(pConstante)
                TFVHdr(tfv_i).CodEmp = ""
                TFVHdr(tfv_i).DataVig = ""
                TFVHdr(tfv_i).Link = -1 'pois é uma referencia para os elementos calculados
                ' tfv_i is both the number of entries and the index of the next free slot.
                tfv_i += 1
            End If
        End If

    End Sub
    ' ----------------------------------------------------------------
    ' Data de retorno de um Afastamento
    ' pCodPessoa -> Código da pessoa
    ' pDtIni -> Data Inicial (Dt Ini Pagamento)
    ' pDtFim -> Data Final (Dt Fim Pagamento)
    ' ----------------------------------------------------------------
    Function M_f76GetDtRetornoAfast(ByVal pCodPessoa As Integer, ByVal pDtIni As Object, ByVal pDtFim As Object) As String
        On Error GoTo Trata_Erro

        Dim rsHist As ADODB.Recordset
        Dim sResult As String = ""
        Dim SQL As New StringBuilder

        Erro = Nothing
        Call M_fMsgErro()
        ' The result is empty when there is no matching row, when the return date is null, or when
        ' an error occurs.
        M_f76GetDtRetornoAfast = ""

        '   Código para buscar a data de retorno do último afastamento para Férias.
        SQL.Append("SELECT hafDataRetorno")
        SQL.Append(" FROM HIST_AFASTAMENTO")
        SQL.Append(" ,TIPO_AFASTAMENTO")
        SQL.Append(" WHERE hafTipoAfastamento=tafTipoAfastamento")
        SQL.Append(" AND (tafAfetaFerias=1 OR tafAfetaFerias=3)")
        SQL.Append(" AND hafCodPessoa=" & pCodPessoa)
        ' These bounds select absences overlapping the period. An absence with no return date
        ' counts as still open.
        SQL.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(pDtFim, M_iClasseBD))
        SQL.Append(" AND (hafDataRetorno is Null or hafDataRetorno >=" & oDll.CR_FormatData(pDtIni, M_iClasseBD) & ")")
        ' Sorting descending makes the first row the most recently started absence.
        SQL.Append(" ORDER BY hafDataInicioAfast DESC")

        rsHist = goCnxA.Execute(SQL.ToString)
        If Not rsHist.EOF Then
            If Not (IsDBNull(rsHist.Fields("hafDataRetorno").Value)) Then
                sResult &= rsHist.Fields("hafDataRetorno").Value
            End If
        End If

        M_f76GetDtRetornoAfast = sResult
Exit_Function:
        If Not rsHist Is Nothing Then rsHist.Close()
        rsHist = Nothing
        Exit Function
Trata_Erro:
        Call M_fMsgErro(Err.Number, Err.Description, , "BuscaRetornoAfastamento")
        Resume Exit_Function
    End Function
    ' ----------------------------------------------------------------
    ' CID reincidente do último Afastamento
    ' ----------------------------------------------------------------
    Function M_f77GetCidReincidente(ByRef pCidInd As Short, ByRef pCidDat As Object) As Boolean
        On Error GoTo Trata_Erro

        Dim rsHist As ADODB.Recordset
        Dim SQL As New StringBuilder

        Erro = Nothing
        Call M_fMsgErro()
        M_f77GetCidReincidente = False

        ' The outputs are reset first, so no matching absence yields 0 and "".
        pCidInd = 0
        pCidDat = ""

        SQL.Append("SELECT * FROM HIST_AFASTAMENTO")
        SQL.Append(" ,TIPO_AFASTAMENTO")
        SQL.Append(" WHERE hafTipoAfastamento=tafTipoAfastamento")
        SQL.Append(" AND hafCodPessoa=" & PES.lCodPess)
        ' Only the latest absence starting on or before FPG.DtFimVigOrig is examined.
        SQL.Append(" AND hafDataInicioAfast <= " & oDll.CR_FormatData(FPG.DtFimVigOrig, M_iClasseBD))
        SQL.Append(" ORDER BY hafDataInicioAfast DESC")
        rsHist = goCnxA.Execute(SQL.ToString)
        If Not rsHist.EOF Then
            If Not IsDBNull(rsHist.Fields("hafCidPendInd").Value) Then
                If rsHist.Fields("hafCidPendInd").Value = 1 Then
                    pCidInd = 1
                    pCidDat = rsHist.Fields("hafCidPendData").Value
                Else
                    pCidInd = 0
                    pCidDat = ""
                End If
            Else
                pCidInd = 0
                pCidDat = ""
            End If
        End If

        ' True only means the query completed. After an error the function returns False.
        M_f77GetCidReincidente = True
Exit_Function:
        If Not rsHist Is Nothing Then rsHist.Close()
        rsHist = Nothing
        Exit Function
Trata_Erro:
        Call M_fMsgErro(Err.Number, Err.Description, , "BuscaCidReincidente")
        Resume Exit_Function
    End Function
End Module
