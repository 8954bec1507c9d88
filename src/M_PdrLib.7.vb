' Reads person data, payroll parameters and rubric links through the shared ADO connection goCnxA,
' and copies the results into module-level structures such as PTM, FPG and the M_ES* variables.
' Most functions follow the same pattern. They build SQL in a StringBuilder, execute it and read
' only the first row. They then close the recordset at label L0, which is reached both on success
' and through Resume L0 from the error handler at L1. M_fGetFichaFinanc and M_fBuscaParamCalculo
' filter on FPG values, so FPG's company, sheet code, competence and complementary flag must be
' set before either is called.
Option Strict Off
Option Explicit On

Imports ADODB
Imports CRLib80
Imports CRLibFAD80
Imports CRAudit80
Imports VBLibrary.VB6Methods
Imports System.Text

Partial Module M_PdrLib

    ''*************************************************
    ''FUNÇÃO............: M_fBuscaDadosPessoa
    ''DESCRIÇÃO.........: PreencheTypeDadosPessoaMatricLotac
    ''*************************************************
    Public Function M_fBuscaDadosPessoa(pCodPess As Object, CodEmpresa As String) As Short
        On Error GoTo L1

        Dim SQL As New StringBuilder
        Dim rsMatr As ADODB.Recordset

        ' M_fMsgErro is called with a zero code and empty text, but its return value is replaced
        ' right away by 0. That 0 stands as the not-found result unless a row is read.
        M_fBuscaDadosPessoa = M_fMsgErro(0, "", 0, "") : M_fBuscaDadosPessoa = 0

        ' The external registration is joined to the personal, physical-person, functional and
        ' lotação tables by person code. empresa_descritor limits the lotação to the one tied to
        ' the given company.
        SQL.Append("select pesuserid, pestelcelular, pesendestado, pfipisnumerodigito, mtenomeextenso, pficpfnumerodigito, lotdenominacao ")
        SQL.Append(" from pessoa_fisica, pessoa_pess, matricula_externa, pessoa_func, lotacao, empresa_descritor ")
        SQL.Append(" where mtecodpessoa = pescodpessoa")
        SQL.Append(" and mtecodpessoa = pficodpessoa")
        SQL.Append(" and mtecodpessoa = pfucodpessoa")
        SQL.Append(" and pfucodlotacao = lotcodlotacao")
        SQL.Append(" and dcrcodemplotac = lotcodempresa")
        ' Single quotes in the company code are doubled so it stays a valid string literal.
        ' pCodPess is concatenated without quotes, so it has to be a numeric value.
        SQL.Append(" and dcrcodempresa = '" & Replace(CodEmpresa, "'", "''") & "'")
        SQL.Append(" and mtecodpessoa = " & pCodPess)

        rsMatr = goCnxA.Execute(SQL.ToString)

        ' Only the first returned row is read; any further matching rows are ignored.
        If Not rsMatr.EOF Then
            With PTM
                ' Concatenating with an empty string turns a DBNull field into an empty string
                ' instead of raising a conversion error.
                .Cell = "" & rsMatr.Fields("pesTelCelular").Value

                .Estado = "" & rsMatr.Fields("pesEndEstado").Value
                .PIS = "" & rsMatr.Fields("pfipisnumerodigito").Value
                .CPF = "" & rsMatr.Fields("pfiCPFNumeroDigito").Value
                .Nome = "" & rsMatr.Fields("mteNomeExtenso").Value
                .DepName = "" & rsMatr.Fields("lotdenominacao").Value

                ' The e-mail domain depends only on the company code: "003" gets one suffix and
                ' every other code gets the other.
                If CodEmpresa = "003" Then
                    .Email = rsMatr.Fields("pesUserID").Value & "@escritorio.example"
                Else
                    .Email = rsMatr.Fields("pesUserID").Value & "@consultoria.example"
                End If
            End With
            M_fBuscaDadosPessoa = 1
        End If

L0:
        ' This runs after success and after an error. On an early error rsMatr is still Nothing,
        ' so the check avoids calling Close on it.
        If Not rsMatr Is Nothing Then rsMatr.Close()
        rsMatr = Nothing

        Exit Function

L1:
        ' The return value of M_fMsgErro is overwritten, so any runtime error reaches the caller
        ' as -1.
        M_fBuscaDadosPessoa = M_fMsgErro(Err.Number, Err.Description, 0, "Busca Dados Pessoa")
        M_fBuscaDadosPessoa = -1
        Resume L0
    End Function

    ''***************************************************
    ''FUNÇÃO: M_fGetFichaFinanc
    ''***************************************************
    Public Function M_fGetFichaFinanc(pCodPessoa As Object) As Short
        On Error GoTo L1

        Dim rs As ADODB.Recordset
        Dim SQL As New StringBuilder

        ' The query only checks whether a detail row exists for the person under the current
        ' competence, secondary sheet type, validity start date and complementary flag. No columns
        ' are read from the result.
        SQL.Append("SELECT finCodPessoa FROM FICHAFINANC_DETALHE WHERE ")
        SQL.Append(" finCodPessoa=" & pCodPessoa)
        SQL.Append(" AND finDataCompet=" & FPG.Competencia)
        SQL.Append(" AND finTipoFolhaSecund='" & Replace(FPG.CodFolha, "'", "''") & "'")
        ' The date from M_dDtIniVig is passed through oDll.CR_FormatData together with M_iClasseBD
        ' to produce the literal embedded in the SQL.
        SQL.Append(" AND finDtInicVigencia = " & oDll.CR_FormatData(CStr(M_dDtIniVig), M_iClasseBD))
        SQL.Append(" AND finCaracFolha=" & FPG.FolhaComplem)

        rs = goCnxA.Execute(SQL.ToString)

        If Not rs.EOF Then
            M_fGetFichaFinanc = 1
        Else
            M_fGetFichaFinanc = 0
        End If

L0:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function

L1:
        M_fGetFichaFinanc = M_fMsgErro(Err.Number, Err.Description, 0, "Existência da Ficha Financeira")
        M_fGetFichaFinanc = -1
        Resume L0
    End Function

    ''*************************************************
    ''FUNÇÃO............: M_fGetRubVinculo
    ''DESCRIÇÃO.........: Obtém o código da rubrica a
    ''                    partir do tag de descrição
    ''*************************************************
    Public Function M_fGetRubVinculo(pVinc As String) As Short
        ' Returns an index into BRB, not a position in OrdCalc. -1 means not found.
        On Error Resume Next

        Dim i As Short

        'Começa não encontrada
        M_fGetRubVinculo = -1

        ' Walks OrdCalc positions 0 through M_iMaxRubOrd and returns the BRB index stored there,
        ' not the position. For example, if OrdCalc(3) = 17 and BRB(17).Vinculo matches, the
        ' result is 17. Only the search tag is upper-cased, so Vinculo values must already be
        ' upper case to match.
        For i = 0 To M_iMaxRubOrd
            If BRB(OrdCalc(i)).Vinculo = UCase(pVinc) Then
                M_fGetRubVinculo = OrdCalc(i)
                Exit For
            End If
        Next i

    End Function

    ''*************************************
    ''FUNÇÃO............: M_fBuscaParamCalculo
    ''DESCRIÇÃO.........: lê da tabela PARAMCALC
    ''*************************************
    Public Function M_fBuscaParamCalculo() As Boolean
        Dim rsParamOrig As ADODB.Recordset
        On Error GoTo L1

        Dim SQL As New StringBuilder
        Dim rsParam As ADODB.Recordset

        M_fMsgErro(0, "", 0, "") : M_fBuscaParamCalculo = False

        ' Selects the PARAMCALC row for the current company, sheet, start date, competence and
        ' complementary flag with pclValidFolha 0. The row is joined to the sheet-type row kept
        ' under company '000'.
        SQL.Append("SELECT PC.*, tflDenominRotina,tflTipoFolha, tflCalculaDesligados, tflESTpFolhaESocial ")
        SQL.Append(" FROM PARAMCALC PC, TIPOFOLHA TF")
        SQL.Append(" WHERE PC.pclCodfolha= TF.tflCodFolha")
        SQL.Append(" AND PC.pclCodEmpresa ='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        SQL.Append(" AND TF.tflCodEmpresa='000'")
        SQL.Append(" AND PC.pclCodFolha='" & Replace(FPG.CodFolha, "'", "''") & "'")
        SQL.Append(" AND PC.pclDtInicVigencia=" & oDll.CR_fFormatData(FPG.DtIniVig, M_iClasseBD))
        SQL.Append(" AND PC.pclDataCompetencia=" & FPG.Competencia)
        SQL.Append(" AND PC.pclCaracFolha=" & FPG.FolhaComplem)
        SQL.Append(" AND PC.pclValidFolha=0")

        rsParam = goCnxA.Execute(SQL.ToString)

        ' When no row matches, message 557 is reported and False is returned, and FPG is left
        ' unchanged.
        If Not rsParam.EOF Then
            With FPG
                .DtFimVig = rsParam.Fields("pclDtFimVigencia").Value
                .FolhaComplem = rsParam.Fields("pclCaracFolha").Value
                ' 0 & value produces a string such as "01" that is converted back to a number on
                ' assignment, because Option Strict is Off. A stored 1 becomes 1 and a null
                ' becomes 0.
                .Validade = 0 & rsParam.Fields("pclValidFolha").Value
                .DtPagto = "" & rsParam.Fields("pclDataPagto").Value

                'Carrega conteúdo do reference original
                If .FolhaComplem = 1 Then
                    .DtIniVigOrig = "" & rsParam.Fields("pclDataCompetComplem").Value
                    .CompetOriginal = CInt(CStr(Year(rsParam.Fields("pclDataCompetComplem").Value)) & Format6(Month(rsParam.Fields("pclDataCompetComplem").Value), "0#", 0, 0))

                    ' The second query looks up the non-complementary row (pclCaracFolha 0) for
                    ' the original competence and start date. Its only use is to copy that row's
                    ' end-of-validity date.
                    SQL.Clear()
                    SQL.Append("SELECT PC.*, tflDenominRotina,tflTipoFolha ")
                    SQL.Append(" FROM PARAMCALC PC, TIPOFOLHA")
                    SQL.Append(" WHERE pclCodEmpresa ='" & Replace(.CodEmpresa, "'", "''") & "'")
                    SQL.Append(" AND pclCodfolha=tflCodFolha")
                    SQL.Append(" AND tflCodEmpresa='000'")
                    SQL.Append(" AND pclCodFolha='" & Replace(.CodFolha, "'", "''") & "'")
                    SQL.Append(" AND pclDtInicVigencia=" & oDll.CR_fFormatData(.DtIniVigOrig, M_iClasseBD))
                    SQL.Append(" AND pclDataCompetencia=" & .CompetOriginal)
                    SQL.Append(" AND pclCaracFolha=0")
                    SQL.Append(" AND pclValidFolha=0")

                    rsParamOrig = goCnxA.Execute(SQL.ToString)

                    If Not rsParamOrig.EOF Then
                        .DtFimVigOrig = "" & rsParamOrig.Fields("pclDtFimVigencia").Value
                    End If
                Else
                    ' For a non-complementary sheet the original-period fields are cleared, so
                    ' values from an earlier call do not carry over.
                    .DtIniVigOrig = ""
                    .CompetOriginal = 0
                    .DtFimVigOrig = ""
                End If

                ' The stored sheet type is shifted up by one, so a stored 0 becomes TipoFolha 1.
                .TipoFolha = rsParam.Fields("tflTipoFolha").Value + 1

                If Not IsDBNull(rsParam.Fields("pclReserva").Value) Then
                    ' Mid takes four characters starting at the second one; for example, "A1234B"
                    ' yields "1234".
                    .CodFolhaApr = Mid(rsParam.Fields("pclReserva").Value, 2, 4)
                Else
                    .CodFolhaApr = ""
                End If

                If Not IsDBNull(rsParam.Fields("tflCalculaDesligados").Value) Then
                    .CalculaDesligados = rsParam.Fields("tflCalculaDesligados").Value
                Else
                    .CalculaDesligados = 0
                End If

                ' The pclES* columns come in three sets: unsuffixed, suffix 1 and suffix 2. Each
                ' is copied into module-level variables, with numeric columns using the 0 & prefix
                ' and text columns the "" & prefix, so nulls become 0 or an empty string.
                M_ESTpAcordo = 0 & rsParam.Fields("pclESTpAcordo").Value
                M_ESDtAcordo = "" & rsParam.Fields("pclESDtAcordo").Value
                M_ESDtEfAcConv = "" & rsParam.Fields("pclESDtEfAcConv").Value
                M_ESDscAcConv = "" & rsParam.Fields("pclESDscAcConv").Value
                M_ESDtLei = "" & rsParam.Fields("pclESDtLei").Value
                M_ESNrLei = "" & rsParam.Fields("pclESNrLei").Value
                M_ESDtEfLei = "" & rsParam.Fields("pclESDtEfLei").Value
                M_ESremunSuc = 0 & rsParam.Fields("pclESremunSuc").Value
                M_EScompAcConv = "" & rsParam.Fields("pclEScompAcConv").Value
                M_ESSindAcordo = "" & rsParam.Fields("pclESSindAcordo").Value
                M_ESTpAcordo1 = 0 & rsParam.Fields("pclESTpAcordo1").Value
                M_ESDtAcordo1 = "" & rsParam.Fields("pclESDtAcordo1").Value
                M_ESDtEfAcConv1 = "" & rsParam.Fields("pclESDtEfAcConv1").Value
                M_ESDscAcConv1 = "" & rsParam.Fields("pclESDscAcConv1").Value
                M_ESDtLei1 = "" & rsParam.Fields("pclESDtLei1").Value
                M_ESNrLei1 = "" & rsParam.Fields("pclESNrLei1").Value
                M_ESDtEfLei1 = "" & rsParam.Fields("pclESDtEfLei1").Value
                M_ESremunSuc1 = 0 & rsParam.Fields("pclESremunSuc1").Value
                M_EScompAcConv1 = "" & rsParam.Fields("pclEScompAcConv1").Value
                M_ESSindAcordo1 = "" & rsParam.Fields("pclESSindAcordo1").Value
                M_ESTpAcordo2 = 0 & rsParam.Fields("pclESTpAcordo2").Value
                M_ESDtAcordo2 = "" & rsParam.Fields("pclESDtAcordo2").Value
                M_ESDtEfAcConv2 = "" & rsParam.Fields("pclESDtEfAcConv2").Value
                M_ESDscAcConv2 = "" & rsParam.Fields("pclESDscAcConv2").Value
                M_ESDtLei2 = "" & rsParam.Fields("pclESDtLei2").Value
                M_ESNrLei2 = "" & rsParam.Fields("pclESNrLei2").Value
                M_ESDtEfLei2 = "" & rsParam.Fields("pclESDtEfLei2").Value
                M_ESremunSuc2 = 0 & rsParam.Fields("pclESremunSuc2").Value
                M_EScompAcConv2 = "" & rsParam.Fields("pclEScompAcConv2").Value
                M_ESSindAcordo2 = "" & rsParam.Fields("pclESSindAcordo2").Value

                If Not IsDBNull(rsParam.Fields("tflESTpFolhaESocial").Value) Then
                    .TpFolhaESocial = rsParam.Fields("tflESTpFolhaESocial").Value
                Else
                    .TpFolhaESocial = 0
                End If
            End With
            M_fBuscaParamCalculo = True
        Else
            M_fMsgErro(557, "", 1, "Busca Parâmetros da Folha")
        End If

L0:
        ' Both recordsets are closed on the success, no-match and error paths. Each is checked for
        ' Nothing first, since either may never have been assigned.
        If Not rsParam Is Nothing Then rsParam.Close()
        rsParam = Nothing

        If Not rsParamOrig Is Nothing Then rsParamOrig.Close()
        rsParamOrig = Nothing

        Exit Function

L1:
        ' After the error is reported, the function returns False, just as it does when no row
        ' matches.
        M_fMsgErro(Err.Number, Err.Description, 0, "Busca Parâmetros da Folha")
        M_fBuscaParamCalculo = False
        Resume L0
    End Function

    ''' <summary>
    ''' Returns True only when the SELECT of that column runs without raising an error. Any failure,
    ''' such as a missing table or a failed connection as well as a missing column, sends control to
    ''' L1 and returns False.
    ''' </summary>
    Public Function M_f77ExisteColunaTabela(pTabela As String, pColuna As String) As Boolean
        On Error GoTo L1

        'Esta função verifica se existe uma coluna em uma tabela, quando ela foi inserida nesta estrutura.
        'Para tanto, ele faz uma consulta simples tendo o nome da coluna no campo select
        '*********************************************************************************************

        Dim rs As ADODB.Recordset
        rs = goCnxA.Execute("SELECT " & pColuna & " FROM " & pTabela)

        M_f77ExisteColunaTabela = True

L0:
        ' When Execute fails, rs is never assigned, so the Nothing check keeps cleanup from
        ' raising a second error.
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Function

L1:
        M_f77ExisteColunaTabela = False
        Resume L0
    End Function

End Module
