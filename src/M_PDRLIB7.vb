' Writes one person's payroll results to the database in up to three phases, using module state
' that must already be filled (the BRB detail array, BRD header values, FPG, PES, SIT, and the
' validity and payment dates). Phase 1 turns the marked BRB entries into FICHAFINANC_DETALHE rows,
' batched according to the database class M_iClasseBD. Phase 2 inserts one FICHAFINANC_HEADER row;
' its column list and its value list are grown in step, guarded by the same flags. Phase 3 runs
' only under the CST0002 setting and records in CST_LIQUIDO_CHEQUE the net amount taken from
' detail index 999. nFase tells the error handler which phase failed, and M_fTextoSql quotes every
' text value placed in the statements.
Imports VBLibrary

Partial Module M_PdrLib
    ''' <summary>
    ''' Returns True once every phase has run. On any runtime error it reports the error, closes rs
    ''' if it is open and returns False. Nothing here undoes statements that already ran, so detail
    ''' rows can remain even when the header insert fails.
    ''' </summary>
    Public Function M_f76FlushFichaFinanc(pCodPessoa As Integer) As Boolean

        ' Any error jumps to L2, which picks its message from the current nFase.
        On Error GoTo L2

        Dim nFase As Short

        Dim SQL As New System.Text.StringBuilder
        Dim SQL1 As New System.Text.StringBuilder
        Dim SQL2 As New System.Text.StringBuilder

        Dim I As Short
        Dim rs As ADODB.Recordset
        Dim iExecucao As Short
        Dim iStatus As Short
        ' Net amount taken from detail index 999. It stays 0 unless that entry is written under
        ' CST0002, and a value of 0 keeps phase 3 from running.
        Dim Valor As Double
        Dim SQL3 As String

        Dim iRetorno As Short = M_fMsgErro(0, "", 0, "")

        nFase = 1

        ' For class 1 the detail inserts are collected into one Begin ... End; block. Every other
        ' class starts with an empty buffer.
        If M_iClasseBD = 1 Then
            SQL.Clear()
            SQL.Append("Begin ")
        Else
            SQL.Clear()
        End If

        For I = 1 To 5000
            ' Processes pending window messages on each pass, so the interface stays responsive
            ' during the long loop.
            System.Windows.Forms.Application.DoEvents()
            If BRB(I).Proc > 0 And BRB(I).sGrava <> 0 Then
                ' An entry whose two values are both zero is skipped, unless sGrava is 2, which
                ' forces the row to be written anyway.
                If BRB(I).Campo(0) = 0 And BRB(I).Campo(1) = 0 Then
                    If BRB(I).sGrava <> 2 Then
                        GoTo L0
                    End If
                End If
                ' Negative values are stored as zero. This changes BRB itself, so later reads of
                ' the array also see the clamped value, including the index 999 capture below.
                If BRB(I).Campo(0) < 0 Then BRB(I).Campo(0) = 0
                If BRB(I).Campo(1) < 0 Then BRB(I).Campo(1) = 0
                If M_iClasseBD = 0 Or M_iClasseBD = 4 Then
                    SQL.Append("INSERT INTO FICHAFINANC_DETALHE VALUES (")
                Else
                    SQL.Append("INSERT INTO FICHAFINANC_DETALHE VALUES (")
                End If
                ' The values are positional, with no column list: person, both payroll codes,
                ' competence, both validity dates, the complement flag, the item number, two
                ' values and a trailing 0. They must follow the table's column order.
                SQL.Append(CStr(pCodPessoa) & ",")
                SQL.Append("'" & M_fTextoSql(FPG.CodFolhaApr) & "',")
                SQL.Append("'" & M_fTextoSql(FPG.CodFolha) & "',")
                SQL.Append(CStr(FPG.Competencia) & ",")
                SQL.Append(oDll.CR_FormatDataEdit(M_dDtIniVig, M_iClasseBD) & ",")
                SQL.Append(oDll.CR_FormatDataEdit(M_dDtFimVig, M_iClasseBD) & ",")
                SQL.Append(CStr(FPG.FolhaComplem) & ",")
                SQL.Append(CStr(I) & ",")
                ' Each value is truncated to that entry's own decimal count before it is
                ' formatted.
                SQL.Append(oDll.CR_DesformatVlr(oDll.CR_fTrunca(BRB(I).Campo(0), BRB(I).Decim(0))) & ",")
                SQL.Append(oDll.CR_DesformatVlr(oDll.CR_fTrunca(BRB(I).Campo(1), BRB(I).Decim(1))) & ",")
                ' Classes 0 and 4 execute each row at once and clear the buffer. Other classes
                ' append a statement ending in a semicolon to the batch.
                If M_iClasseBD = 0 Or M_iClasseBD = 4 Then
                    SQL.Append("0)")
                    goCnxA.Execute(SQL.ToString)
                    SQL.Clear()
                Else
                    SQL.Append("0);")
                End If
                ' Under CST0002 the truncated second value of index 999 is kept for phase 3. It
                ' stays 0 if entry 999 was skipped.
                If M_CSTGLB = "CST0002" Then
                    If I = 999 Then
                        Valor = oDll.CR_fTrunca(BRB(I).Campo(1), BRB(I).Decim(1))
                    End If
                End If
            End If
L0:
        Next I

        ' The buffer holds nothing, or only "Begin ", when no row was added. For classes 0 and 4
        ' it is always empty here, because each row was already executed.
        If Trim(SQL.ToString) <> "" And UCase(Trim(SQL.ToString)) <> "BEGIN" Then
            If M_iClasseBD = 1 Then
                SQL.Append("End;")
            End If
            ' Other classes get one multi-row insert. The repeated prefix is removed, semicolons
            ' become commas and the trailing comma is dropped. Two rows "INSERT … VALUES
            ' (a);INSERT … VALUES (b);" become " (a), (b),", which is then prefixed and trimmed to
            ' "INSERT INTO FICHAFINANC_DETALHE VALUES  (a), (b)".
            If M_iClasseBD <> 0 And M_iClasseBD <> 1 And M_iClasseBD <> 4 Then
                SQL3 = "INSERT INTO FICHAFINANC_DETALHE VALUES " & SQL.ToString.Replace("INSERT INTO FICHAFINANC_DETALHE VALUES", "").Replace(";", ",")
                SQL3 = SQL3.Substring(0, SQL3.Length - 1)
                goCnxA.Execute(SQL3)
                SQL.Clear()
            ElseIf M_iClasseBD = 1 Then
                goCnxA.Execute(SQL.ToString)
                SQL.Clear()
            End If
        End If

        nFase = 2

        ' Every condition that adds a column here must add exactly one value at the matching place
        ' in SQL2 below. Otherwise the insert fails on a count or type mismatch.
        SQL1.Clear()
        SQL1.Append("(fihCodPessoa,fihDataCompet,fihTipoFolha,fihTipoFolhaSecund,fihDtInicVigencia,")
        SQL1.Append("fihCaracFolha,fihDtFimVigencia,fihCodEmpresa,fihNroFilial,fihNroMatrExterno,")
        SQL1.Append("fihNroRegistro,fihCodLotacao,fihTipoPessoa,fihCodAgrupMatr,")
        SQL1.Append("fihCodTabSal,fihDtVigTabSal,")
        SQL1.Append("fihCodCargo,fihCodClasse,fihHorasFisicas,fihHorasDia,fihNivel,")
        SQL1.Append("fihDepSalFamilia,fihDepIRRF,fihCodHorario,fihMultiContrato,fihNroMltContr,")
        SQL1.Append("fihSalario,fihTipoSalario,fihCodRecebimento,fihCodMaoObra,fihCodGRPS,")
        SQL1.Append("fihCodSindicato,fihNomeExtenso,fihDataInicioATS,")
        ' fihCodTime appears only with apportionment type 1, and it pairs with the PES.CodigoTime
        ' value below.
        If F_TipoRateioProjeto = 1 Then
            SQL1.Append("fihTipoBeneficiario,fihDatapagto,fihCodTime")
        Else
            SQL1.Append("fihTipoBeneficiario,fihDatapagto")
        End If
        SQL1.Append(",fihUltSituacao")

        SQL1.Append(",fihESIndMV,fihESIndSimples,fihESCodCateg,fihESGrauExp")
        If M_IdMatrESocial Then
            SQL1.Append(",fihESMatrESocial")
        End If
        ' BRD(48).Num = 1 adds the Orig columns and, further down, the agreement and law columns.
        ' The same test guards their values.
        If BRD(48).Num = 1 Then
            SQL1.Append(",fihDataCompetOrig,fihDtInicVigenciaOrig,fihDtFimVigenciaOrig,fihCodEmpresaOrig")
            SQL1.Append(",fihNroFilialOrig,fihCodLotacaoOrig,fihCodGPSOrig,fihESCodCategOrig")
            SQL1.Append(",fihCodCargoOrig,fihNroMatrExternoOrig,fihESIndMVOrig,fihESIndSimplesOrig")
            SQL1.Append(",fihESGrauExpOrig")
            SQL1.Append(",fihESTpAcordo")
            SQL1.Append(",fihESDtAcordo")
            SQL1.Append(",fihDiaInicVigenciaOrig")
            If M_IdMatrESocial Then
                SQL1.Append(",fihESMatrESocialAnt")
            End If
        End If

        SQL1.Append(",fihCodSindCategProf")
        If BRD(48).Num = 1 Then
            SQL1.Append(",fihESDtEfAcConv")
            SQL1.Append(",fihESDscAcConv")
            SQL1.Append(",fihESDtLei")
            SQL1.Append(",fihESNrLei")
            SQL1.Append(",fihESDtEfLei")
            SQL1.Append(",fihESremunSuc")
            SQL1.Append(",fihEScompAcConv")
        End If

        ' Both text registration columns share one flag. Their values are written as quoted text,
        ' unlike the numeric fihESMatrESocial pair.
        If M_IdMatrESocialTx Then
            SQL1.Append(",fihESMatrESocialTx")
        End If
        If M_IdMatrESocialTx Then
            SQL1.Append(",fihESMatrESocialAntTx")
        End If
        SQL1.Append(")")

        SQL2.Clear()
        SQL2.Append(" VALUES (")
        SQL2.Append(CStr(pCodPessoa) & ",")
        SQL2.Append(CStr(FPG.Competencia) & ",")
        SQL2.Append("'" & M_fTextoSql(FPG.CodFolhaApr) & "',")
        SQL2.Append("'" & M_fTextoSql(FPG.CodFolha) & "',")
        SQL2.Append(oDll.CR_FormatDataEdit(M_dDtIniVig, M_iClasseBD) & ",")
        SQL2.Append(CStr(FPG.FolhaComplem) & ",")
        SQL2.Append(oDll.CR_FormatDataEdit(M_dDtFimVig, M_iClasseBD) & ",")
        SQL2.Append("'" & M_fTextoSql(FPG.CodEmpresa) & "',")
        SQL2.Append(CStr(PES.iNroFilial) & ",")
        SQL2.Append(CStr(PES.lNroMatr) & ",")
        SQL2.Append(CStr(PES.lNroReg) & ",")
        SQL2.Append("'" & M_fTextoSql(BRD(8).Str) & "',")
        SQL2.Append("'" & M_fTextoSql(BRD(10).Str) & "',")
        SQL2.Append("'" & M_fTextoSql(Trim(PES.CdAgrupMatr)) & "',")

        ' When there is no salary table code, both the code and its validity date are written as
        ' Null, which keeps the value count at two.
        If Trim(M_sCdTabSal) = "" Then
            SQL2.Append("Null,Null,")
        Else
            SQL2.Append("'" & M_fTextoSql(M_sCdTabSal) & "',")
            SQL2.Append(oDll.CR_FormatDataEdit(M_dDtVigTbSal, M_iClasseBD) & ",")
        End If
        SQL2.Append("'" & M_fTextoSql(BRD(5).Str) & "',")
        SQL2.Append("'" & M_fTextoSql(M_sClasse) & "',")
        ' The two hours columns are truncated to 2 and 4 decimals respectively.
        SQL2.Append(oDll.CR_DesformatVlr(oDll.CR_fTrunca(BRD(2).Num, 2)) & ",")
        SQL2.Append(oDll.CR_DesformatVlr(oDll.CR_fTrunca(BRD(4).Num, 4)) & ",")
        SQL2.Append(CStr(BRD(15).Num) & ",")
        SQL2.Append(CStr(BRD(28).Num) & ",")
        SQL2.Append(CStr(BRD(7).Num) & ",")
        SQL2.Append("'" & M_fTextoSql(BRD(17).Str) & "',")
        SQL2.Append(CStr(BRD(21).Num) & ",")
        SQL2.Append(CStr(BRD(22).Num) & ",")

        ' The salary type in BRD(25) chooses the salary value: "1" takes BRD(3), "2" takes BRD(1),
        ' both truncated to 4 decimals. Any other type writes 0, and the type itself is still
        ' stored in the next column.
        If BRD(25).Str = "1" Then
            SQL2.Append(oDll.CR_DesformatVlr(oDll.CR_fTrunca(BRD(3).Num, 4)) & ",")
        ElseIf BRD(25).Str = "2" Then
            SQL2.Append(oDll.CR_DesformatVlr(oDll.CR_fTrunca(BRD(1).Num, 4)) & ",")
        Else
            SQL2.Append("0,")
        End If

        SQL2.Append("'" & M_fTextoSql(BRD(25).Str) & "',")

        SQL2.Append("'" & M_fTextoSql(BRD(26).Str) & "',")
        ' Blank text fields here and in the next blocks are written as SQL Null instead of an
        ' empty quoted string.
        If Trim(BRD(104).Str) = "" Then
            SQL2.Append("Null,")
        Else
            SQL2.Append("'" & M_fTextoSql(Trim(BRD(104).Str)) & "',")
        End If
        SQL2.Append(CStr(BRD(27).Num) & ",")
        If Trim(BRD(23).Str) = "" Then
            SQL2.Append("Null,")
        Else
            SQL2.Append("'" & M_fTextoSql(BRD(23).Str) & "',")
        End If
        ' The person's name passes through oDll.CR_fCheckTexto instead of M_fTextoSql.
        SQL2.Append("'" & oDll.CR_fCheckTexto(PES.sNomePessoa) & "',")

        If Trim(BRD(19).Data) = "" Then
            SQL2.Append("Null,")
        Else
            SQL2.Append(oDll.CR_FormatDataEdit(BRD(19).Data, M_iClasseBD) & ",")
        End If

        If Trim(PES.TpBenef) = "" Then
            SQL2.Append("Null,")
        Else
            SQL2.Append("'" & M_fTextoSql(Trim(PES.TpBenef)) & "',")
        End If
        ' With apportionment type 1 the payment date is followed by the team code. Otherwise the
        ' payment date closes this group.
        If F_TipoRateioProjeto = 1 Then
            SQL2.Append(oDll.CR_FormatDataEdit(M_dDtPagto, M_iClasseBD) & ",")
            SQL2.Append("'" & M_fTextoSql(Trim(PES.CodigoTime)) & "'")
        Else
            SQL2.Append(oDll.CR_FormatDataEdit(M_dDtPagto, M_iClasseBD))
        End If

        SQL2.Append(",'" & M_fTextoSql(Trim(SIT.iSituacao)) & "'")

        SQL2.Append("," & CStr(PES.ESIndMV))        '(fihESIndMV)
        SQL2.Append("," & CStr(PES.ESIndSimples))   '(fihESIndSimples)
        SQL2.Append(",'" & M_fTextoSql(Trim(BRD(129).Str)) & "'")            '(fihESCodCateg)
        SQL2.Append("," & CStr(PES.ESGrauExp))    '(fihESGrauExp)
        If M_IdMatrESocial Then
            SQL2.Append("," & CStr(PES.ESMatrESocial))   '(fihESMatrESocial)
        End If
        If BRD(48).Num = 1 Then
            SQL2.Append("," & CStr(PES.ESDataCompetOrig))   '(fihDataCompetOrig)
            SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(PES.ESDtInicVigenciaOrig), M_iClasseBD))   '(fihDtInicVigenciaOrig)
            SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(PES.ESDtFimVigenciaOrig), M_iClasseBD))   '(fihDtFimVigenciaOrig)
            SQL2.Append(",'" & M_fTextoSql(PES.ESCodEmpresaOrig) & "'")       '(fihCodEmpresaOrig)
            SQL2.Append("," & CStr(PES.ESNroFilialOrig))      '(fihNroFilialOrig)
            SQL2.Append(",'" & M_fTextoSql(PES.ESCodLotacaoOrig) & "'")       '(fihCodLotacaoOrig)
            SQL2.Append("," & CStr(PES.ESCodGPSOrig))         '(fihCodGPSOrig)
            SQL2.Append(",'" & M_fTextoSql(PES.ESCodCategOrig) & "'")      '(fihESCodCategOrig)
            SQL2.Append(",'" & M_fTextoSql(PES.ESfihCodCargoOrig) & "'")   '(fihCodCargoOrig)
            SQL2.Append("," & CStr(PES.ESNroMatrExternoOrig))  '(fihNroMatrExternoOrig)
            SQL2.Append("," & CStr(PES.ESESIndMVOrig))           '(fihESIndMVOrig)
            SQL2.Append("," & CStr(PES.ESESIndSimplesOrig))      '(fihESIndSimplesOrig)
            SQL2.Append("," & CStr(PES.ESESGrauExpOrig))         '(fihESGrauExpOrig)

            ' The agreement type and date come from whichever of the three configured union codes
            ' matches BRD(23), the value stored as fihCodSindicato. With no match, the first set
            ' is used, the same as the first case.
            If M_ESSindAcordo = BRD(23).Str Then
                SQL2.Append("," & CStr(M_ESTpAcordo))      '(fihESTpAcordo)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtAcordo), M_iClasseBD))   '(fihESDtAcordo)
            ElseIf M_ESSindAcordo1 = BRD(23).Str Then
                SQL2.Append("," & CStr(M_ESTpAcordo1))      '(fihESTpAcordo)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtAcordo1), M_iClasseBD))   '(fihESDtAcordo)
            ElseIf M_ESSindAcordo2 = BRD(23).Str Then
                SQL2.Append("," & CStr(M_ESTpAcordo2))      '(fihESTpAcordo)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtAcordo2), M_iClasseBD))   '(fihESDtAcordo)
            Else
                SQL2.Append("," & CStr(M_ESTpAcordo))      '(fihESTpAcordo)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtAcordo), M_iClasseBD))   '(fihESDtAcordo)
            End If

            ' Only the day of the month of the original validity start is stored.
            SQL2.Append("," & CStr(Day(PES.ESDtInicVigenciaOrig)))   '(fihDiaInicVigenciaOrig)
            If M_IdMatrESocial Then
                SQL2.Append("," & CStr(PES.ESMatrESocialAnt))   '(fihESMatrESocialAnt)
            End If

        End If

        SQL2.Append(",'" & M_fTextoSql(Trim(BRD(155).Str)) & "'")   '(fihCodSindCategProf)
        If BRD(48).Num = 1 Then
            ' The same union-code matching chooses which of the three sets supplies the convention
            ' and law fields.
            If M_ESSindAcordo = BRD(23).Str Then
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfAcConv), M_iClasseBD))   '(fihESDtEfAcConv)
                SQL2.Append(",'" & M_fTextoSql(M_ESDscAcConv) & "'")   '(fihESDscAcConv)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtLei), M_iClasseBD))   '(fihESDtLei)
                SQL2.Append(",'" & M_fTextoSql(M_ESNrLei) & "'")   '(fihESNrLei)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfLei), M_iClasseBD))   '(fihESDtEfLei)
                SQL2.Append("," & CStr(M_ESremunSuc))   '(fihESremunSuc)
                SQL2.Append(",'" & M_fTextoSql(M_EScompAcConv) & "'")   '(fihESCompAcConv)
            ElseIf M_ESSindAcordo1 = BRD(23).Str Then
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfAcConv1), M_iClasseBD))   '(fihESDtEfAcConv)
                SQL2.Append(",'" & M_fTextoSql(M_ESDscAcConv1) & "'")   '(fihESDscAcConv)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtLei1), M_iClasseBD))   '(fihESDtLei)
                SQL2.Append(",'" & M_fTextoSql(M_ESNrLei1) & "'")   '(fihESNrLei)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfLei1), M_iClasseBD))   '(fihESDtEfLei)
                SQL2.Append("," & CStr(M_ESremunSuc1))   '(fihESremunSuc)
                SQL2.Append(",'" & M_fTextoSql(M_EScompAcConv1) & "'")   '(fihESCompAcConv)
            ElseIf M_ESSindAcordo2 = BRD(23).Str Then
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfAcConv2), M_iClasseBD))   '(fihESDtEfAcConv)
                SQL2.Append(",'" & M_fTextoSql(M_ESDscAcConv2) & "'")   '(fihESDscAcConv)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtLei2), M_iClasseBD))   '(fihESDtLei)
                SQL2.Append(",'" & M_fTextoSql(M_ESNrLei2) & "'")   '(fihESNrLei)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfLei2), M_iClasseBD))   '(fihESDtEfLei)
                SQL2.Append("," & CStr(M_ESremunSuc2))   '(fihESremunSuc)
                SQL2.Append(",'" & M_fTextoSql(M_EScompAcConv2) & "'")   '(fihESCompAcConv)
            Else
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfAcConv), M_iClasseBD))   '(fihESDtEfAcConv)
                SQL2.Append(",'" & M_fTextoSql(M_ESDscAcConv) & "'")   '(fihESDscAcConv)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtLei), M_iClasseBD))   '(fihESDtLei)
                SQL2.Append(",'" & M_fTextoSql(M_ESNrLei) & "'")   '(fihESNrLei)
                SQL2.Append("," & oDll.CR_FormatDataEdit(CStr(M_ESDtEfLei), M_iClasseBD))   '(fihESDtEfLei)
                SQL2.Append("," & CStr(M_ESremunSuc))   '(fihESremunSuc)
                SQL2.Append(",'" & M_fTextoSql(M_EScompAcConv) & "'")   '(fihEScompAcConv)
            End If

        End If
        If M_IdMatrESocialTx Then
            SQL2.Append(",'" & M_fTextoSql(PES.ESMatrESocialTx) & "'")
        End If
        If M_IdMatrESocialTx Then
            SQL2.Append(",'" & M_fTextoSql(PES.ESMatrESocialAntTx) & "'")
        End If

        SQL2.Append(")")

        SQL.Clear()
        ' Unlike the detail rows, the header insert names its columns, so its values depend on the
        ' SQL1 order, not on the table layout.
        SQL.Append("INSERT INTO FICHAFINANC_HEADER " & SQL1.ToString & SQL2.ToString)
        goCnxA.Execute(SQL.ToString)

        ' Phase 3 needs CST0002, a nonzero amount from index 999, and either BRD(39).Num equal to
        ' 3 or BRD(24).Str equal to "1000".
        If M_CSTGLB = "CST0002" And Valor <> 0 _
            And (BRD(39).Num = 3 Or BRD(24).Str = "1000") Then

            nFase = 3

            SQL.Clear()
            ' Rows for this person and payroll key come highest execution first, so the first row
            ' read is the latest run.
            SQL.Append("SELECT * FROM CST_LIQUIDO_CHEQUE")
            SQL.Append(" WHERE ")
            SQL.Append(" clcCodPessoa = " & CStr(pCodPessoa))
            SQL.Append(" AND clcTipoFolha ='" & M_fTextoSql(FPG.CodFolhaApr) & "'")
            SQL.Append(" AND clcTipoFolhaSecund ='" & M_fTextoSql(FPG.CodFolha) & "'")
            SQL.Append(" AND clcDataCompet = " & CStr(FPG.Competencia))
            SQL.Append(" AND clcDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
            SQL.Append(" AND clcCaracFolha = " & CStr(FPG.FolhaComplem))
            SQL.Append(" ORDER BY clcExecucao DESC")
            rs = goCnxA.Execute(SQL.ToString, , 0)

            ' iStatus 0 means a new row is inserted with iExecucao, and 1 means the open row with
            ' iExecucao is updated. When no row exists, the new row gets execution 0.
            If rs.EOF Then
                iStatus = 0 '(nao Existe)
                iExecucao = 0
            ElseIf IsDBNull(rs.Fields("clcStatus").Value) Then
                iStatus = 1  '(Com nulo em aberto)
                iExecucao = CShort(rs.Fields("clcExecucao").Value)
            ElseIf Trim(rs.Fields("clcStatus").Value) = "" Then
                iStatus = 1  '(Com vazio em aberto)
                iExecucao = CShort(rs.Fields("clcExecucao").Value)
            Else
                iExecucao = CShort(rs.Fields("clcExecucao").Value)
                rs.MoveNext()
                If rs.EOF Then
                    iStatus = 0 '(nao Existe)
                    iExecucao = 2
                Else
                    SQL.Clear()
                    SQL.Append("DELETE FROM CST_LIQUIDO_CHEQUE")
                    SQL.Append(" WHERE ")
                    SQL.Append(" clcCodPessoa = " & CStr(pCodPessoa))
                    SQL.Append(" AND clcTipoFolha ='" & M_fTextoSql(FPG.CodFolhaApr) & "'")
                    SQL.Append(" AND clcTipoFolhaSecund ='" & M_fTextoSql(FPG.CodFolha) & "'")
                    SQL.Append(" AND clcDataCompet = " & CStr(FPG.Competencia))
                    SQL.Append(" AND clcDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
                    SQL.Append(" AND clcCaracFolha = " & CStr(FPG.FolhaComplem))
                    SQL.Append(" AND clcExecucao = " & CStr(iExecucao))
                    goCnxA.Execute(SQL.ToString)

                    iStatus = 0 '(nao Existe)
                    iExecucao += 1
                End If
            End If
            ' The recordset is closed before the write, so the handler only closes it when a
            ' failure left it open.
            rs.Close()
            ' New rows carry today's generation date and a Null status, which the checks above
            ' treat as open.
            If iStatus = 0 Then
                SQL.Clear()
                SQL.Append("INSERT INTO CST_LIQUIDO_CHEQUE(")
                SQL.Append("clcCodPessoa,")
                SQL.Append("clcTipoFolha,")
                SQL.Append("clcTipoFolhaSecund,")
                SQL.Append("clcDataCompet,")
                SQL.Append("clcDtInicVigencia,")
                SQL.Append("clcDtFimVigencia,")
                SQL.Append("clcCaracFolha,")
                SQL.Append("clcExecucao,")
                SQL.Append("clcDtGeracao,")
                SQL.Append("clcDtPagto,")
                SQL.Append("clcLiquido,")
                SQL.Append("clcStatus)")
                SQL.Append(" VALUES (")
                SQL.Append(CStr(pCodPessoa) & ",")
                SQL.Append("'" & M_fTextoSql(FPG.CodFolhaApr) & "',")
                SQL.Append("'" & M_fTextoSql(FPG.CodFolha) & "',")
                SQL.Append(CStr(FPG.Competencia) & ",")
                SQL.Append(oDll.CR_FormatDataEdit(M_dDtIniVig, M_iClasseBD) & ",")
                SQL.Append(oDll.CR_FormatDataEdit(M_dDtFimVig, M_iClasseBD) & ",")
                SQL.Append(CStr(FPG.FolhaComplem) & ",")
                SQL.Append(CStr(iExecucao) & ",")
                SQL.Append(oDll.CR_FormatDataEdit(Today, M_iClasseBD) & ",")
                SQL.Append(oDll.CR_FormatDataEdit(M_dDtPagto, M_iClasseBD) & ",")
                SQL.Append(oDll.CR_DesformatVlr(CStr(Valor)) & ",")
                SQL.Append("NULL" & ")")
            Else
                ' The update leaves status and execution unchanged and refreshes the end date, the
                ' generation and payment dates, and the amount.
                SQL.Clear()
                SQL.Append("UPDATE CST_LIQUIDO_CHEQUE SET ")
                SQL.Append("clcDtFimVigencia = " & oDll.CR_FormatDataEdit(M_dDtFimVig, M_iClasseBD) & ",")
                SQL.Append("clcDtGeracao = " & oDll.CR_FormatDataEdit(Today, M_iClasseBD) & ",")
                SQL.Append("clcDtPagto = " & oDll.CR_FormatDataEdit(M_dDtPagto, M_iClasseBD) & ",")
                SQL.Append("clcLiquido = " & oDll.CR_DesformatVlr(CStr(Valor)))
                SQL.Append(" WHERE ")
                SQL.Append(" clcCodPessoa = " & CStr(pCodPessoa))
                SQL.Append(" AND clcTipoFolha ='" & M_fTextoSql(FPG.CodFolhaApr) & "'")
                SQL.Append(" AND clcTipoFolhaSecund ='" & M_fTextoSql(FPG.CodFolha) & "'")
                SQL.Append(" AND clcDataCompet = " & CStr(FPG.Competencia))
                SQL.Append(" AND clcDtInicVigencia = " & oDll.CR_FormatData(M_dDtIniVig, M_iClasseBD))
                SQL.Append(" AND clcCaracFolha = " & CStr(FPG.FolhaComplem))
                SQL.Append(" AND clcExecucao = " & CStr(iExecucao))
            End If
            goCnxA.Execute(SQL.ToString)
        End If
        M_f76FlushFichaFinanc = True
L1:
        Exit Function
L2:
        ' Phase 1 messages include the BRB index being processed when the error happened.
        If nFase = 1 Then '(Detalhe)
11800:      VB6Methods.MsgBox6(Err.Description & " (Rubr.: " & CStr(I) & ") Lin.: " & CStr(Erl), MsgBoxStyle.Information, "Geração da Ficha Financeira - Fase 1")
11805:
        ElseIf nFase = 2 Then '(Header)
            iRetorno = M_fMsgErro(Err.Number, Err.Description, 0, "Geração da Ficha Financeira - Fase 2")
        ElseIf nFase = 3 Then 'Fase do Liquido
            iRetorno = M_fMsgErro(Err.Number, Err.Description, 0, "Geração de Líquidos - Fase 3")
        Else
            iRetorno = M_fMsgErro(Err.Number, Err.Description, 0, "Geração da Ficha Financeira")
        End If
        ' rs is only assigned in phase 3, so it is checked for Nothing before being closed.
        If Not rs Is Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        M_f76FlushFichaFinanc = False
        ' Resume L1 clears the error and leaves through Exit Function with the False result.
        Resume L1
        Resume
    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a single-quoted SQL literal. Nothing
    ''' yields an empty string, and d'agua becomes d''agua.
    ''' </summary>
    Private Function M_fTextoSql(ByVal sTexto As String) As String
        If sTexto Is Nothing Then Return ""
        Return sTexto.Replace("'", "''")
    End Function

End Module
