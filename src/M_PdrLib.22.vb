' Manages interpreter state and lookup data. It saves the current execution context and the 32
' variable slots onto the growable M_CSTK stack, then clears the live slots. It also builds the
' reserved-word table, resets the working fields of rubric entries 1 to 5000, and loads the
' current person's user-field values from the database into Cmp. All of these work through
' module-level state (M_iCP, M_CSTK, BVR, BRB, Cmp, M_vPalReservada). M_fMontaCmpUsr needs PES to
' be filled and goCnxA to be usable before it is called.
Partial Module M_PdrLib

#Region "PushEx"
    ''' <summary>
    ''' Increments M_iCP before writing, so M_iCP always indexes the newest saved frame. The stack
    ''' grows only when the new index passes UBound, and then by exactly one element. For example,
    ''' with UBound 3 and M_iCP 3, M_iCP becomes 4 and the array is extended to 0..4 while keeping
    ''' its contents.
    ''' </summary>
    Public Sub M_s76PushEx()
        Dim iCnt As Short

        M_iCP = M_iCP + 1

        If M_iCP > UBound(M_CSTK) Then VBLibrary.VB6ArrayMethods.RedimPreserve6(M_CSTK, 0, M_iCP)
        ' Copies the context one field at a time (IP, Linha, Regra) into the new frame.
        M_CSTK(M_iCP).Cxt.IP = M_CXT.IP
        M_CSTK(M_iCP).Cxt.Linha = M_CXT.Linha
        M_CSTK(M_iCP).Cxt.Regra = M_CXT.Regra

        ' Copies all 32 slots, 0 to 31, field by field. This requires both BVR and each frame's
        ' BVRX to have at least 32 entries.
        For iCnt = 0 To 31
            M_CSTK(M_iCP).BVRX(iCnt).Tipo = BVR(iCnt).Tipo
            M_CSTK(M_iCP).BVRX(iCnt).Nome = BVR(iCnt).Nome
            M_CSTK(M_iCP).BVRX(iCnt).EmUso = BVR(iCnt).EmUso
            M_CSTK(M_iCP).BVRX(iCnt).Data = BVR(iCnt).Data
            M_CSTK(M_iCP).BVRX(iCnt).Num = BVR(iCnt).Num
            M_CSTK(M_iCP).BVRX(iCnt).Str = BVR(iCnt).Str
        Next iCnt
        ' Clearing comes after the copy so the saved frame keeps the old values and the next
        ' context starts with empty slots. Calling it before the loop would save blank slots.
        M_s76LimpaBVR()

    End Sub
#End Region

#Region "sCarregaPalReservada"
    ''' <summary>
    ''' Maps a fixed index to each reserved word's ident. Because of On Error Resume Next, a failing
    ''' assignment is skipped silently and the routine carries on with the next line.
    ''' </summary>
    Public Sub M_sCarregaPalReservada()

        On Error Resume Next

        '  Cria array com palavras reservadas da linguagem
        ReDim M_vPalReservada(0 To 102)
        M_vPalReservada(0).ident = "CASO"
        M_vPalReservada(1).ident = "EE"
        M_vPalReservada(2).ident = "EXEC"
        M_vPalReservada(3).ident = "FIM"
        M_vPalReservada(4).ident = "OU"
        M_vPalReservada(5).ident = "PARE"
        M_vPalReservada(6).ident = "MULT"
        M_vPalReservada(7).ident = "SOMA"
        M_vPalReservada(8).ident = "SE"
        M_vPalReservada(9).ident = "SEJA"
        M_vPalReservada(10).ident = "SENAO"
        M_vPalReservada(11).ident = "SUBTRAI"
        M_vPalReservada(12).ident = "DIVIDE"
        M_vPalReservada(13).ident = "DATA"
        M_vPalReservada(14).ident = "BUSCA"
        M_vPalReservada(15).ident = "BUSCAACM"
        M_vPalReservada(16).ident = "DESVIE"
        M_vPalReservada(17).ident = "PARA"
        M_vPalReservada(18).ident = "ENQUADRA"
        M_vPalReservada(19).ident = "SETGRAVA"
        M_vPalReservada(20).ident = "TOTALIZA"
        M_vPalReservada(21).ident = "BUSCAULT"
        M_vPalReservada(22).ident = "ARREDONDA"
        M_vPalReservada(23).ident = "DIFDATA"
        M_vPalReservada(24).ident = "CALCDATA"
        M_vPalReservada(25).ident = "TEMDATA"
        M_vPalReservada(26).ident = "PARTEDATA"
        M_vPalReservada(27).ident = "ULTDIAMES"
        M_vPalReservada(28).ident = "EM"
        M_vPalReservada(29).ident = "CALCMEDIA"
        M_vPalReservada(30).ident = "MONTADATA"

        M_vPalReservada(31).ident = "NROBENEFICIARIOS"
        M_vPalReservada(32).ident = "TEMMOVIMENTO"
        M_vPalReservada(33).ident = "BUSCAVT"
        M_vPalReservada(34).ident = "SETDECIMAIS"
        M_vPalReservada(35).ident = "INDECONOMICO"
        M_vPalReservada(36).ident = "SETPROCRFIXA"
        M_vPalReservada(37).ident = "VALORFOLHAORIGEM"
        M_vPalReservada(38).ident = "CAMPODEUSUARIO"
        M_vPalReservada(39).ident = "DIASLICMATANO"
        M_vPalReservada(40).ident = "MENSAGEM"
        M_vPalReservada(41).ident = "CALCBENEFICIO"

        'traz o numero de dias corridos em um periodo
        M_vPalReservada(42).ident = "DIASCALENDARIO"
        M_vPalReservada(43).ident = "DATATRANSFERENCIA"
        'traz o dia da semana (caracter) de uma data
        M_vPalReservada(44).ident = "DIADASEMANA"
        M_vPalReservada(45).ident = "INTERROMPE"
        M_vPalReservada(46).ident = "BUSCAMOVIMENTO"

        M_vPalReservada(47).ident = "DIASAFASTADOS"
        M_vPalReservada(48).ident = "GRAVASTATUS"
        M_vPalReservada(49).ident = "BUSCASTATUS"
        M_vPalReservada(50).ident = "DATAULTIMODISSIDIO"
        M_vPalReservada(51).ident = "NROPONTOSBENEFICIO"
        M_vPalReservada(52).ident = "DATAULTIMOAFASTAMENTO"
        M_vPalReservada(53).ident = "DATAULTIMAALTSALARIAL"
        M_vPalReservada(55).ident = "SALVADADOS"
        M_vPalReservada(56).ident = "BUSCADADOS"
        M_vPalReservada(57).ident = "EXECUTE"
        M_vPalReservada(58).ident = "BUSCAGRADE"
        M_vPalReservada(59).ident = "MOTIVOULTIMAALTSALARIAL"
        M_vPalReservada(60).ident = "ENQUADRABENEF"
        M_vPalReservada(61).ident = "PARTECAMPO"

        M_vPalReservada(62).ident = "ESTSERVMILITAR"
        M_vPalReservada(63).ident = "ESTGESTANTE"
        M_vPalReservada(64).ident = "ESTACIDTRABPREV"
        M_vPalReservada(65).ident = "ESTAPOSENTADORIA"
        M_vPalReservada(66).ident = "ESTELEICOESDIRETORIA"
        M_vPalReservada(67).ident = "ESTRETORNOFERIAS"
        M_vPalReservada(68).ident = "ESTLICCASAMENTO"
        M_vPalReservada(69).ident = "INDFALECIMENTO"
        M_vPalReservada(70).ident = "APOSENTSALARIO"
        M_vPalReservada(71).ident = "INDADICSALARIO"
        M_vPalReservada(72).ident = "ESTCIPA"

        M_vPalReservada(73).ident = "SALMATADOCAO"

        M_vPalReservada(74).ident = "BUSCAPARAMETRO"

        M_vPalReservada(75).ident = "DIASAFASTADOSCOMVT"

        'Rubrica de Conversão de Campo tipo Texto para Numérico
        M_vPalReservada(76).ident = "CONVERTETEXTONUMERO"

        M_vPalReservada(77).ident = "PARTECAMPODEFINIDO"

        'Rubrica para falta de DSR
        M_vPalReservada(78).ident = "FALTASDSR"

        'Pagamento de beneficio para titular por dependente em layouts novos
        M_vPalReservada(79).ident = "CALCBENEFICIOTITDEP"

        'Busca de vts por fornecedor
        M_vPalReservada(80).ident = "BUSCAVTFORNECEDOR"
        M_vPalReservada(81).ident = "NRODIASFALTAS"
        M_vPalReservada(82).ident = "BUSCADIASESCALA"
        M_vPalReservada(83).ident = "BUSCAFUNCAOCONFIANCA"

        'Rubrica de Desconto para o Adiantamento de 1/3 de Férias
        M_vPalReservada(84).ident = "BUSCADESCONTOADTOFERIAS"
        M_vPalReservada(85).ident = "TEMADTOFERIAS"

        'Rubrica de Busca de Licença-Prêmio
        M_vPalReservada(86).ident = "BUSCALICENCAPREMIO"
        M_vPalReservada(87).ident = "BUSCAOCORRENCIASPONTO"

        'Rubrica de Pagto de 1/3 de Férias Normalmente
        M_vPalReservada(88).ident = "TEMDESCONTOADTOFERIAS"

        'Buscar Parâmetros quaisquer através do Sindicato da Pessoa
        M_vPalReservada(89).ident = "BUSCAPARAMETROSINDICATO"
        M_vPalReservada(90).ident = "TOTALIZAOCORRENCIASPONTO"
        M_vPalReservada(91).ident = "BUSCAAVOSLICENCAPREMIO"
        M_vPalReservada(92).ident = "ENQUADRAPERC"
        M_vPalReservada(93).ident = "TOTALIZAPEQUENASAUSENCIAS"
        M_vPalReservada(94).ident = "BUSCALICENCAPREMIOCASO11MENSAL"


        M_vPalReservada(95).ident = "BUSCANOTAAVALIACAO"

        M_vPalReservada(96).ident = "CALCRATBENEF"

        M_vPalReservada(97).ident = "NRODIASEXTRAS"
        M_vPalReservada(98).ident = "BUSCATOTALPARCELASCONSIGALINX"
        M_vPalReservada(99).ident = "ATUALIZASTATUSPARCELASCONSIGALINX"

        M_vPalReservada(100).ident = "DATAULTIMOFINALFERIAS"
        M_vPalReservada(101).ident = "DATARETORNOULTIMOAFASTAMENTO"



    End Sub
#End Region

#Region "sLimpaRubrica"
    ''' <summary>
    ''' Resets the per-run fields of rubric entries 1 through 5000. Entry 0 is not touched. Proc,
    ''' both Campo values and InfCompl go to 0, and EndRfx goes to -1.
    ''' </summary>
    Public Sub M_s76LimpaRubrica()

        Dim iCnt As Short

        For iCnt = 1 To 5000
            BRB(iCnt).Proc = 0
            BRB(iCnt).Campo(0) = 0
            BRB(iCnt).Campo(1) = 0
            ' Sets sGrava back to the value in Grava, undoing any change made to sGrava during the
            ' previous run.
            BRB(iCnt).sGrava = BRB(iCnt).Grava
            BRB(iCnt).EndRfx = -1
            BRB(iCnt).InfCompl = 0
        Next iCnt

    End Sub
#End Region

#Region "Função que monta os campos de usuário que serão utilizados nas rubricas"
    ''' <summary>
    ''' Returns True once every row has been loaded into Cmp. On any error it shows a message
    ''' through M_fMsgErro, returns False, and still closes the recordset.
    ''' </summary>
    Public Function M_fMontaCmpUsr() As Boolean
        Dim nReg As Short
        Dim RsAUX As ADODB.Recordset
        Dim RsRes As Short
        Dim CpoCmpUsu, CpoTpoCmpUsu, CpoData, CpoString, CpoDec, CpoValDbl, CpoValInt As ADODB.Field
        Dim sSQL As String
        Dim oCmd As ADODB.Command

        On Error GoTo L1

        ' Called with error number 0 before the query starts.
        RsRes = M_fMsgErro(0, "", 0, "")

        M_fMontaCmpUsr = False

        sSQL = ""
        sSQL = sSQL & "SELECT cusUsuNroSeql, ecuUsuTipoCampo, cusData, cusString, ecuUsuDecimais, cusValorDbl, cusValorInt "
        sSQL = sSQL & " FROM CAMPO_USUARIO, CAMPO_USUARIO_TIPOPESSOA,"
        sSQL = sSQL & " ESTRUT_CAMPO_USUARIO"
        sSQL = sSQL & " WHERE cusUsuNroSeql = cmpUsunroSeql"
        sSQL = sSQL & " And cusUsuNroSeql=ecuUsuNroSeql"
        ' The person type is bound through the ? parameter. The person code is not bound; it is
        ' concatenated into the text as a number.
        sSQL = sSQL & " And cmpUsuTipoPessoa=?"
        sSQL = sSQL & " AND cusCodPessoa=" & PES.lCodPess
        ' Sorting by field number puts the Cmp entries in ascending NroCmp order.
        sSQL = sSQL & " ORDER BY cusUsuNroSeql ASC"

        oCmd = New ADODB.Command
        oCmd.ActiveConnection = goCnxA
        oCmd.CommandText = sSQL
        oCmd.Parameters.Append(oCmd.CreateParameter("TpPessoa", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, "" & PES.sTpPessoa))
        RsAUX = oCmd.Execute()
        ' The Field objects are fetched once, and their Value follows the current row after each
        ' MoveNext.
        CpoCmpUsu = RsAUX.Fields(0)
        CpoTpoCmpUsu = RsAUX.Fields(1)
        CpoData = RsAUX.Fields(2)
        CpoString = RsAUX.Fields(3)
        CpoDec = RsAUX.Fields(4)
        CpoValDbl = RsAUX.Fields(5)
        CpoValInt = RsAUX.Fields(6)
        ' An empty result leaves one sentinel entry with NroCmp -1 and a Null Valor, so Cmp always
        ' has at least one element.
        If RsAUX.EOF Then
            ReDim Cmp(0)
            Cmp(0).NroCmp = -1
            Cmp(0).Valor = VBLibrary.VB6VariantMethods.Null6
        Else

            ReDim Cmp(0)

            nReg = 0

            Do While Not RsAUX.EOF

                ' The first row reuses element 0 created by ReDim Cmp(0), and each later row adds
                ' one element. For example, the third row has nReg 2 and grows Cmp to 0..2.
                If nReg > 0 Then
                    ReDim Preserve Cmp(0 To nReg)
                End If

                Cmp(nReg).NroCmp = CpoCmpUsu.Value

                Select Case CpoTpoCmpUsu.Value

                    ' Type 3 is a date: it is stored as dd/mm/yyyy text, or as Null when the
                    ' column is Null.
                    Case 3
                        If IsDBNull(CpoData.Value) Then
                            Cmp(nReg).Valor = VBLibrary.VB6VariantMethods.Null6
                        Else
                            Cmp(nReg).Valor = VBLibrary.VB6Methods.Format6(CpoData.Value, "dd/mm/yyyy", 0, 0)
                        End If
                    ' Type 1 is text: it is uppercased, and a Null becomes an empty string through
                    ' the "" concatenation.
                    Case 1
                        Cmp(nReg).Valor = "" & CpoString.Value
                        Cmp(nReg).Valor = UCase(Cmp(nReg).Valor)
                    ' Any other type is numeric. A non-zero decimals count selects the double
                    ' column, formatted by CR_fFormataValor; otherwise the integer column is used.
                    ' A Null in either case becomes 0.
                    Case Else
                        If CpoDec.Value <> 0 Then
                            If Not IsDBNull(CpoValDbl.Value) Then
                                Cmp(nReg).Valor = oDll.CR_fFormataValor(CpoValDbl.Value)
                            Else
                                Cmp(nReg).Valor = 0
                            End If
                        Else

                            If Not IsDBNull(CpoValInt.Value) Then
                                Cmp(nReg).Valor = CpoValInt.Value
                            Else
                                Cmp(nReg).Valor = 0
                            End If

                        End If

                End Select

                nReg = nReg + 1

                RsAUX.MoveNext()
            Loop

        End If

        M_fMontaCmpUsr = True

' Both the success path and the error handler end here, so the recordset is closed whenever it was
' opened.
L0:
        If RsAUX IsNot Nothing Then
            RsAUX.Close()
        End If
        RsAUX = Nothing
        Exit Function
' Reports the error number and description under the caption for user-field loading, sets the
' result to False, and resumes at L0 for cleanup.
L1:
        RsRes = M_fMsgErro(Err.Number, Err.Description, 0, "Carga de Campo de Usuário")
        M_fMontaCmpUsr = False
        Resume L0

    End Function
#End Region

End Module
