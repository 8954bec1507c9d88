' Reads payroll setup data through the shared connection goCnxA into module-level state: schedule
' hours, internal register names, index factors into M_IE, rubric tables into BRB and OrdCalc, and
' vacancy occupation flags. It also adjusts complementary rubric amounts in BRB. Each function
' builds its SQL with single quotes doubled, reads the recordset and closes it at a cleanup label
' that the error handler resumes to after reporting through M_fMsgErro. Call order matters:
' M_fCarregaRubricas resets every loaded BRB entry, including Folha, so calling it after
' M_fCarregaRubFolha would erase the Folha flags that function sets.
Option Strict Off
Option Explicit On

Imports ADODB
Imports CRLib80
Imports System.Text
Imports VBLibrary

Partial Module M_PdrLib



    ''' <summary>
    ''' Returns hours and benefit days for schedule pHorario. QHDia stays -1 when no row matches or
    ''' a query error occurs, so callers can test it to detect failure.
    ''' </summary>
    Public Function M_f76GetCargaHoraria(ByVal pHorario As String) As TD_CargaHorariaPDR
        On Error GoTo L1

        Dim lClas As TD_CargaHorariaPDR
        Dim rs As Recordset
        Dim SQL As New StringBuilder
        Dim Fval1 As Field, Fval2 As Field, Fval3 As Field
        Dim fVal4 As Field, fVal5 As Field, fVal6 As Field

        ' Resets every member to its default before the -1 marker is set, because the error path
        ' also returns lClas through L0.
        lClas = Nothing
        lClas.QHDia = -1

        SQL.Append("Select GH.CHMensal, GH.CHSemanal,GH.CHDiaria,GH.DiasValeTransporte,GH.DiasValeRefeicao, H.TipoJornada")
        SQL.Append(" FROM RGL_HORARIO H,RGL_GRUPO_HORARIO GH, EMPRESA_DESCRITOR ")
        SQL.Append(" WHERE H.CodEmpresa=GH.CodEmpresa")
        SQL.Append(" And H.CodGrupo=GH.CodGrupo")
        ' EMPRESA_DESCRITOR maps the current company FPG.CodEmpresa to the company whose schedules
        ' apply (dcrCodEmpHorar), so schedules can come from another company code.
        SQL.Append(" And H.CodEmpresa=dcrCodEmpHorar")
        SQL.Append(" And dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        SQL.Append(" AND H.CodHorario='" & Replace(pHorario, "'", "''") & "'")

        rs = goCnxA.Execute(SQL.ToString, , 0)
        ' Field objects are taken before the EOF check. This works on an empty result too, because
        ' the field list comes from the query's columns.
        Fval1 = rs.Fields(0)
        Fval2 = rs.Fields(1)
        Fval3 = rs.Fields(2)
        fVal4 = rs.Fields(3)
        fVal5 = rs.Fields(4)
        fVal6 = rs.Fields(5)

        If Not rs.EOF Then
            lClas.QHMes = CSng(oDll.CR_fFormataValor(Fval1.Value))
            lClas.QHSem = CSng(oDll.CR_fFormataValor(Fval2.Value))
            lClas.QHDia = CSng(oDll.CR_fFormataValor(Fval3.Value))
            ' Prefixing "0" turns a Null into "0" and leaves a number's value unchanged, for
            ' example 5 becomes "05", so the conversion does not fail on empty columns.
            lClas.DiasVT = CSng(oDll.CR_fFormataValor(0 & fVal4.Value))
            lClas.DiasVR = CShort(oDll.CR_fFormataValor(0 & fVal5.Value))
            ' Collapses the journey type to a flag: Val("0" & 2) = 2 gives 1, while Null or 0
            ' gives 0.
            lClas.TpJornada = If(Val(0 & fVal6.Value) = 0, 0, 1)
        End If


L0:
        If rs IsNot Nothing Then rs.Close()
        rs = Nothing
        M_f76GetCargaHoraria = lClas
        Exit Function
L1:
        Resume L0
    End Function


    ''' <summary>
    ''' Fills BRDtit from index 1 with one description per REGINTERNO row in code order, and sets
    ''' the matching BRD(i).Tipo. BRD is not resized here, so it must already be large enough or the
    ''' error path returns False.
    ''' </summary>
    Public Function M_f76CarregaNomesRI() As Boolean

        On Error GoTo L1

        Dim rsCod As Recordset
        Dim i As Short
        Dim SQL As String

        SQL = "SELECT rgiCodigo, rgiDescricao, rgiTipoDado"
        SQL = SQL & " FROM REGINTERNO"
        SQL = SQL & " ORDER BY rgiCodigo"
        rsCod = goCnxA.Execute(SQL, , 0)

        i = 1
        Do While Not rsCod.EOF
            ReDim Preserve BRDtit(i)
            ' Depending on the M_CSTGLB value, certain register codes are shown as "Reservado"
            ' instead of their stored description, but they still keep their slot and type.
            If (M_CSTGLB <> "CST0088") And (rsCod.Fields("rgiCodigo").Value = "RI0113" Or rsCod.Fields("rgiCodigo").Value = "RI0114") Then
                BRDtit(i) = "Reservado"
            ElseIf ((M_CSTGLB <> "CST0110" And M_CSTGLB <> "CST0139") And (rsCod.Fields("rgiCodigo").Value = "RI0132" Or rsCod.Fields("rgiCodigo").Value = "RI0133")) Then
                BRDtit(i) = "Reservado"
            ElseIf ((M_CSTGLB <> "CST0139") And (rsCod.Fields("rgiCodigo").Value = "RI0150" Or rsCod.Fields("rgiCodigo").Value = "RI0151")) Then
                BRDtit(i) = "Reservado"
            Else
                BRDtit(i) = rsCod.Fields("rgiDescricao").Value
            End If
            BRD(i).Tipo = rsCod.Fields("rgiTipoDado").Value
            i = i + 1

            rsCod.MoveNext()

            ' Lets the Windows Forms UI process messages during a long load.
            System.Windows.Forms.Application.DoEvents()
        Loop

        ' True is set only after the whole loop finishes. Any error jumps to L1, which returns
        ' False.
        M_f76CarregaNomesRI = True
L0:
        If rsCod IsNot Nothing Then rsCod.Close()
        rsCod = Nothing
        Exit Function
L1:
        M_f76CarregaNomesRI = False
        Resume L0
    End Function

    ''' <summary>
    ''' Looks up index factors for pMoeda and stores the first matching row in M_IE. Returns True
    ''' (-1 as Short) when found, and 0 when there is no row or an error occurs.
    ''' </summary>
    Public Function M_fBuscaMoeda(ByVal pMoeda As String, ByVal pArg As String) As Short

        On Error GoTo L1

        Dim rs As Recordset
        Dim SQL As New StringBuilder

        ' The value from the argument-less M_fMsgErro call is replaced on every path that reaches
        ' the end.
        M_fBuscaMoeda = M_fMsgErro()

        SQL.Append("SELECT * FROM INDIC_ECONOMICO, INDICE_FATOR")
        SQL.Append(" WHERE iecCodIndicEconomico='" & Replace(pMoeda, "'", "''") & "'")
        SQL.Append(" AND  iecTipoIndicEconom >1")
        SQL.Append(" AND iecCodIndicEconomico=ifaCodIndicEconomico")
        ' pArg is appended without escaping, so callers must pass a complete SQL predicate.
        SQL.Append(" AND " & pArg)

        rs = goCnxA.Execute(SQL.ToString, , 0)

        If rs.EOF Then
            M_fBuscaMoeda = 0
        Else

            M_fBuscaMoeda = True
            ' Only the first row is read, even if the extra condition matches several.
            M_IE.Valor = oDll.CR_fFormataValor(rs.Fields("ifaValorIndice").Value)
            M_IE.FatorMult = oDll.CR_fFormataValor(rs.Fields("ifaFatorMultiplicacao").Value)
            M_IE.FatorDiv = oDll.CR_fFormataValor(rs.Fields("ifaFatorDivisao").Value)
        End If

L0:
        If rs IsNot Nothing Then rs.Close()
        rs = Nothing
        Exit Function
L1:
        M_fBuscaMoeda = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErrAviso, "Busca Indic. Econômico")
        M_fBuscaMoeda = False
        Resume L0
    End Function


    ''' <summary>
    ''' Returns the NroVaga of the person's most recent occupation, using DataOcupacao DESC and the
    ''' first row. Returns 0 when there is none or on error, because L0 returns result, not the
    ''' function name.
    ''' </summary>
    Public Function M_fVagaQuadroVagasBuscaVagaOcupante(ByVal pCodEmpresa As String, ByVal pCodPessoa As Integer) As Integer

        On Error GoTo L1

        Dim rs As Recordset
        Dim result As Integer = 0
        Dim SQL As New StringBuilder

        SQL.Append("SELECT DataOcupacao, NroVaga FROM CES_QL_VAGA_OCUPACAO")
        SQL.Append(" WHERE CodEmpresa='" & Replace(pCodEmpresa, "'", "''") & "'")
        SQL.Append(" AND CodPessoa=" & pCodPessoa)
        SQL.Append(" ORDER BY DataOcupacao DESC")

        rs = goCnxA.Execute(SQL.ToString, , 0)

        If rs.EOF Then
            result = 0
        Else

            result = rs.Fields("NroVaga").Value

        End If

L0:
        If rs IsNot Nothing Then rs.Close()
        rs = Nothing
        Return result
L1:
        M_fVagaQuadroVagasBuscaVagaOcupante = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErrAviso, "BuscaVagaOcupante")
        M_fVagaQuadroVagasBuscaVagaOcupante = 0
        Resume L0
    End Function

    ''' <summary>
    ''' Clears the Ocupada flag without checking the affected row count. A nonexistent vacancy still
    ''' returns True, and only a database error returns False.
    ''' </summary>
    Public Function M_fVagaQuadroVagasMarcaDesocupada(ByVal pCodEmpresa As String, ByVal pNroVaga As Integer) As Boolean

        On Error GoTo L1

        M_fVagaQuadroVagasMarcaDesocupada = True

        goCnxA.Execute("UPDATE CES_QL_VAGA SET Ocupada = 0 WHERE CodEmpresa='" & Replace(pCodEmpresa, "'", "''") & "' AND NroVaga=" & pNroVaga)

L0:
        Exit Function
L1:
        M_fVagaQuadroVagasMarcaDesocupada = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErrAviso, "MarcaVagaDesocupada")
        M_fVagaQuadroVagasMarcaDesocupada = False
        Resume L0
    End Function


    ''' <summary>
    ''' The Ocupada = 0 condition only changes free vacancies. An already occupied one is left
    ''' untouched and the function still returns True.
    ''' </summary>
    Public Function M_fVagaQuadroVagasMarcaOcupada(ByVal pCodEmpresa As String, ByVal pNroVaga As Integer) As Boolean

        On Error GoTo L1

        M_fVagaQuadroVagasMarcaOcupada = True

        goCnxA.Execute("UPDATE CES_QL_VAGA SET Ocupada = 1 WHERE CodEmpresa='" & Replace(pCodEmpresa, "'", "''") & "' AND NroVaga=" & pNroVaga & " AND Ocupada= 0")

L0:
        Exit Function
L1:
        M_fVagaQuadroVagasMarcaOcupada = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErrAviso, "MarcaVagaOcupada")
        M_fVagaQuadroVagasMarcaOcupada = False
        Resume L0
    End Function


    ''' <summary>
    ''' Lists, in rubPrioridade order, the rubrics of the current FPG.CodFolha into OrdCalc and
    ''' flags them in BRB. Returns 0 on success, 1 when none match (M_iMaxRubOrd = -1) and -1 on
    ''' error.
    ''' </summary>
    Public Function M_fCarregaRubFolha(ByVal pTipo As Short) As Short
        On Error GoTo L1

        Dim i As Short
        Dim rsRub As Recordset
        Dim fPriori As Field
        Dim SQL As New StringBuilder

        M_fMsgErro()

        SQL.Append("SELECT rubPrioridade, rubCodigoRubrica")
        SQL.Append(" FROM TIPOFOLHA_RUBRICA,RUBRICA")
        SQL.Append(" WHERE ttrCodEmpresa=rubCodEmpresa")
        SQL.Append(" AND ttrCodigoRubrica=rubCodigoRubrica")
        SQL.Append(" AND ttrCodEmpresa='000'")
        SQL.Append(" AND ttrTipoFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
        ' pTipo 0 excludes rubTipo 'B'. Any other value keeps only rubrics with rubComposicao 'F'.
        If pTipo = 0 Then
            SQL.Append(" AND rubTipo <> 'B'")
        Else
            SQL.Append(" AND rubComposicao='F'")
        End If

        SQL.Append(" ORDER BY rubPrioridade, rubCodigoRubrica ASC")

        rsRub = goCnxA.Execute(SQL.ToString, , 0)

        ' Field 1 is rubCodigoRubrica, the code used as both the OrdCalc value and the BRB index.
        fPriori = rsRub.Fields(1)

        If rsRub.EOF Then
            M_iMaxRubOrd = -1
            M_fCarregaRubFolha = 1
        Else
            i = 0
            Do While Not rsRub.EOF
                ReDim Preserve OrdCalc(i)
                OrdCalc(i) = fPriori.Value
                BRB(fPriori.Value).Folha = True

                i = i + 1
                rsRub.MoveNext()
            Loop
            ' Last valid OrdCalc index: three rows fill OrdCalc(0..2), so this is 2.
            M_iMaxRubOrd = i - 1

            M_fCarregaRubFolha = 0
        End If
L0:
        If rsRub IsNot Nothing Then rsRub.Close()
        rsRub = Nothing
        Exit Function
L1:
        M_fCarregaRubFolha = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErrAviso, "Carga das Rubricas da Folha")
        M_fCarregaRubFolha = -1
        Resume L0
    End Function

    ''' <summary>
    ''' Loads every rubric of company '000' into BRB, using the rubric code as the index, and resets
    ''' its calculation state. Returns True only when at least one row loads without error.
    ''' </summary>
    Public Function M_fCarregaRubricas(ByVal pTipo As Short) As Boolean

        On Error GoTo L4

        Dim rsRub As Recordset
        Dim iRub As Short
        Dim f1, f2, f3, f4, f5, f6, f7 As Field
        Dim SQL As New StringBuilder

        M_fCarregaRubricas = False
        M_fMsgErro()

        SQL.Append("SELECT rubCodigoRubrica, rubGravaFicha, rubComposicao, rubTipo, rubCodigoRegra, rubAutoComplem, rubVinculacao")
        SQL.Append(" FROM RUBRICA")
        SQL.Append(" WHERE rubCodEmpresa='000'")

        rsRub = goCnxA.Execute(SQL.ToString, , 0)

        f1 = rsRub.Fields(0)
        f2 = rsRub.Fields(1)
        f3 = rsRub.Fields(2)
        f4 = rsRub.Fields(3)
        f5 = rsRub.Fields(4)
        f6 = rsRub.Fields(5)
        f7 = rsRub.Fields(6)

        If rsRub.EOF Then
            ' An empty rubric table is reported as fatal message 145, and the function returns
            ' False.
            M_fMsgErro(145, "", crEnumTipoErro.crErrFatal, "Carga do Cadastro de Rubricas")
        Else

            Do While Not rsRub.EOF
                System.Windows.Forms.Application.DoEvents()

                ' The code is used directly as the index, so BRB must already cover the highest
                ' rubric code.
                iRub = f1.Value
                BRB(iRub).Grava = 0 & f2.Value
                BRB(iRub).Proc = 0


                ' Concatenating with "" turns Null into an empty string. Composition I, F and G
                ' map to 1, 2 and 3, and anything else maps to 0.
                Select Case "" & f3.Value
                    Case "I"
                        BRB(iRub).Nat = 1
                    Case "F"
                        BRB(iRub).Nat = 2
                    Case "G"
                        BRB(iRub).Nat = 3
                    Case Else
                        BRB(iRub).Nat = 0
                End Select

                ' There is no Case Else, so an unknown type keeps whatever Tipo the entry already
                ' had.
                Select Case "" & f4.Value
                    Case "P"
                        BRB(iRub).Tipo = 0
                    Case "D"
                        BRB(iRub).Tipo = 1
                    Case "A"
                        BRB(iRub).Tipo = 2
                    Case "B"
                        BRB(iRub).Tipo = 3
                End Select

                ' Campo(0) holds the reference and Campo(1) the value, formatted with 4 and 2
                ' decimals respectively.
                BRB(iRub).Campo(0) = 0
                BRB(iRub).Campo(1) = 0
                BRB(iRub).Decim(0) = 4
                BRB(iRub).Decim(1) = 2

                ' -1 marks addresses that are not yet assigned.
                BRB(iRub).Ender = -1
                BRB(iRub).EndRfx = -1
                BRB(iRub).EndTot = -1
                BRB(iRub).FlagTot = False
                BRB(iRub).Regra = "" & f5.Value
                BRB(iRub).AutoC = 0 & f6.Value
                ' Cleared here and set again by M_fCarregaRubFolha for rubrics in the current
                ' payroll type.
                BRB(iRub).Folha = False
                BRB(iRub).Vinculo = UCase("" & f7.Value)
                BRB(iRub).InfCompl = 0
                rsRub.MoveNext()
            Loop

            M_fCarregaRubricas = True

        End If

L3:
        If rsRub IsNot Nothing Then rsRub.Close()
        rsRub = Nothing
        Exit Function
L4:

        M_fCarregaRubricas = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErrAviso, "Carga do Cadastro de Rubricas")
        M_fCarregaRubricas = False
        Resume L3

    End Function


    ''' <summary>
    ''' Subtracts the amounts already held in BRBX from the rubric's current reference and value,
    ''' then lets M_fAjustaBasesCompl update the bases from the before and after figures.
    ''' </summary>
    Public Function M_fComplementar(ByVal pCodRub As Short) As Boolean

        ' FUNCAO PARA ACERTO DE RUBRICAS COMPLEMENTARES NA MANUTENCAO

        On Error GoTo L1

        ' declaracao de variaveis
        Dim iRubVinculo As Short
        Dim dRef As Double, dVlr As Double
        Dim dRefAnt As Double, dVlrAnt As Double

        M_fMsgErro()

        M_fComplementar = True

        ' Returns True without changes when BRD(48).Num is 0 or the rubric has no AutoC setting.
        If BRD(48).Num = 0 OrElse BRB(pCodRub).AutoC = 0 Then

            Exit Function
        End If
        ' Also skips when M_DesprezaMovOriginal is set, the competence differs from the original
        ' one, and InfCompl is 1.
        If ((M_DesprezaMovOriginal) AndAlso (FPG.Competencia <> FPG.CompetOriginal) AndAlso (BRB(pCodRub).InfCompl = 1)) Then
            Exit Function
        End If
        ' From here on, any early exit returns False. Only the final Return True reports success.
        M_fComplementar = False


        ' The pre-adjustment amounts are kept for M_fAjustaBasesCompl.
        dRefAnt = BRB(pCodRub).Campo(0)
        dVlrAnt = BRB(pCodRub).Campo(1)

        'REF
        BRB(pCodRub).Campo(0) = VB6Methods.Format6(BRB(pCodRub).Campo(0) - BRBX(pCodRub).Ref, "#,##0.0000", 0, 0)

        ' A negative reference is clamped: Campo(0) = 10 with Ref = 12 gives -2, which becomes 0.
        If BRB(pCodRub).Campo(0) < 0 Then
            BRB(pCodRub).Campo(0) = 0
        End If

        dRef = BRB(pCodRub).Campo(0)

        Select Case BRB(pCodRub).Tipo
            Case 0
                ' A negative value is moved to the DESCPGMA rubric. For example, 100 - 150 = -50
                ' adds 50 to that rubric, zeroes this one and marks the link rubric with Proc = 3.
                BRB(pCodRub).Campo(1) = VB6Methods.Format6(BRB(pCodRub).Campo(1) - BRBX(pCodRub).Vlr, "#,##0.000000", 0, 0)
                'VLR
                If BRB(pCodRub).Campo(1) < 0 Then
                    ' -1 means no rubric is linked to the name. This raises fatal message 251 and
                    ' returns False, leaving Campo(0) already changed.
                    iRubVinculo = M_fGetRubVinculo("DESCPGMA")
                    If iRubVinculo = -1 Then
                        iRubVinculo = M_fMsgErro(251, "", crEnumTipoErro.crErrFatal, "DESCPGMA")
                        M_sWriteStatus("** Vinculo: DESCPGMA sem rubrica!")
                        Exit Function
                    Else
                        BRB(iRubVinculo).Campo(1) += BRB(pCodRub).Campo(1) * -1
                        BRB(pCodRub).Campo(1) = 0
                        BRB(iRubVinculo).Proc = 3
                    End If
                End If
            Case 1
                BRB(pCodRub).Campo(1) = VB6Methods.Format6(BRB(pCodRub).Campo(1) - BRBX(pCodRub).Vlr, "#,##0.000000", 0, 0)
                'VLR
                If BRB(pCodRub).Campo(1) < 0 Then
                    ' Same transfer for type 1, using the DEVDESC link rubric.
                    iRubVinculo = M_fGetRubVinculo("DEVDESC")
                    If iRubVinculo = -1 Then
                        iRubVinculo = M_fMsgErro(251, "", crEnumTipoErro.crErrFatal, "DEVDESC")
                        M_sWriteStatus("** Vinculo: DEVDESC sem rubrica")
                        Exit Function
                    Else
                        BRB(iRubVinculo).Campo(1) += BRB(pCodRub).Campo(1) * -1
                        BRB(pCodRub).Campo(1) = 0
                        BRB(iRubVinculo).Proc = 3
                    End If
                End If
            ' Types other than 0 and 1 simply clamp a negative value to zero.
            Case Else
                BRB(pCodRub).Campo(1) = VB6Methods.Format6(BRB(pCodRub).Campo(1) - BRBX(pCodRub).Vlr, "#,##0.000000", 0, 0)
                'VLR
                If BRB(pCodRub).Campo(1) < 0 Then
                    BRB(pCodRub).Campo(1) = 0
                End If
        End Select

        dVlr = BRB(pCodRub).Campo(1)

        ' If the base adjustment fails, the function returns False, but the BRB changes made above
        ' are kept.
        If Not M_fAjustaBasesCompl(pCodRub, dRefAnt, dVlrAnt, dRef, dVlr) Then
            Exit Function
        End If

        Return True

L0:
        Exit Function
L1:
        M_fComplementar = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crErrAviso, "Cálculo Complementar")
        M_fComplementar = False
        Resume L0
    End Function


End Module
