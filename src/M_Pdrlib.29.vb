Option Strict Off
Option Explicit On
Imports System.Text
Imports ADODB
Imports CRSql80
Imports CRLib80
Imports VBLibrary

Partial Module M_PdrLib


    ''' <summary>
    ''' Sums the employer and employee shares of one benefit for the current person. Each option row
    ''' for the person and benefit is priced against the benefit's BFX_E chain, either by band
    ''' number or by age. The two totals go into BVR slots whose indexes come from the argument
    ''' stack. Any failure zeroes both slots and sets M_fMaqRTErro.
    ''' </summary>
    Public Sub c0041_CopiaSeguranca1()
        Dim oRst As ADODB.Recordset
        ' Holds return markers for the DeuFaixa block, which is entered with GoTo and left through
        ' Pop; marker 1 sends control back to W_200 inside the chain walk.
        Dim pilha As New Stack(Of Integer)
        On Error GoTo RT0041_CopiaSeguranca1
        Dim W_csql As New StringBuilder
        Dim W_ender As Short
        Dim W_Ok As Short

        Dim W_TpBenef As String = ""
        Dim W_DtNasc As String = ""
        Dim W_NFaixa As Short
        Dim W_Enquadr As Short
        Dim lRlink As Short
        Dim fValor As Boolean
        Dim VlTotEmpr As Double
        Dim VlTotFunc As Double

        Dim VlDesc As Double
        Dim VlEmpr As Double

        Dim W_sArg As String = ""
        Dim WIv1 As Double
        Dim WIv2 As Double

        M_fMsgErro(0)

        ' The first two numeric arguments are BVR indexes: WIv1 receives the employer total and
        ' WIv2 the employee total.
        M_s76Pop(1)
        WIv1 = M_SArg.Num
        M_s76Pop(1)
        WIv2 = M_SArg.Num


        M_s76Pop(2)
        W_sArg = M_SArg.Str
        If Trim(W_sArg) = "" Then
            M_fMsgErro(24, , crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
            GoTo GoRT0041_CopiaSeguranca1SemCnx
        End If

        lRlink = -1
        ' The argument is uppercased before the comparison, so only CdBenef entries stored in
        ' upper case can match. The match's Ender is the head of the BFX_E chain, and -1 means the
        ' code was not found.
        For W_ender = 0 To UBound(BNF_E)
            If BNF_E(W_ender).CdBenef = UCase(W_sArg) Then
                lRlink = BNF_E(W_ender).Ender
                Exit For
            End If
        Next
        If lRlink = -1 Then
            M_fMsgErro(324, , crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
            GoTo GoRT0041_CopiaSeguranca1SemCnx
        End If

        W_csql.Append("SELECT OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa,OP.bopEnquadramento,")
        W_csql.Append("D.depTipoBeneficiario,D.depDataNascDep")
        W_csql.Append(" FROM (BNF_OPCAO_PESSOA OP LEFT JOIN DEPENDENTE D")
        W_csql.Append(" ON OP.bopCodPessoa=D.depCodPessoa NULL and")
        W_csql.Append("    OP.bopNroDependente=D.depNroDepend NULL)")
        W_csql.Append(" WHERE OP.bopCodPessoa=%" & PES.lCodPess)
        W_csql.Append(" AND OP.bopCodBeneficio=$[" & W_sArg & "]")
        W_csql.Append(" ORDER BY OP.bopNroDependente,OP.bopCodPlano,OP.bopNroFaixa")

        With oSql
            ' On translation failure the message includes the generated SQL text.
            If .CR_Traduz(W_csql.ToString, False) Then
                oRst = goCnxA.Execute(.CR_SQLGerado, , 0)
            Else
                M_fMsgErro(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
                GoTo GoRT0041_CopiaSeguranca1SemCnx
            End If
        End With

        '----------------------------------------------------------------------
        VlEmpr = 0.0
        VlDesc = 0.0
        VlTotEmpr = 0.0
        VlTotFunc = 0.0
        While Not oRst.EOF
            ' Dependent number 0 is the person's own option, so its type and birth date come from
            ' PES. Other rows use the joined dependent columns, prefixed with "" so that a NULL
            ' becomes empty text; empty text then fails IsDate and ends in error 323.
            If oRst.Fields.Item("bopNroDependente").Value = 0 Then
                W_TpBenef = Trim(PES.TpBenef)
                W_DtNasc = PES.DtNasc
            Else
                W_TpBenef = "" & oRst.Fields.Item("depTipoBeneficiario").Value
                W_DtNasc = "" & oRst.Fields.Item("depDataNascDep").Value
            End If

            ' Band 0 is read as band 1, so options without a band still match the first band.
            W_NFaixa = oRst.Fields.Item("bopNrofaixa").Value
            If W_NFaixa = 0 Then
                W_NFaixa = 1
            End If
            W_Enquadr = oRst.Fields.Item("bopEnquadramento").Value

            ' fValor is set only by the age path in DeuFaixa; the band path leaves the walk with
            ' Exit While.
            fValor = False
            W_ender = lRlink
            ' Walks the chain through Rlink until it reaches -1. Only entries with the same
            ' uppercased plan and beneficiary type are considered, and the first entry that prices
            ' the row ends the walk, so each row adds at most one entry's amounts.
            While Not W_ender = -1
                With BFX_E(W_ender)
                    If .CdPlano = UCase(oRst.Fields.Item("bopCodPlano").Value) And .TpBenef = W_TpBenef Then
                        ' Enquadramento 0 means pricing by age: push marker 1 and jump to
                        ' DeuFaixa, which returns to W_200 either to stop or to try the next
                        ' entry.
                        If W_Enquadr = 0 Then
                            pilha.Push(1)
                            GoTo DeuFaixa
                        ElseIf W_NFaixa = .NFaixa Then
                            ' The employer pays Valor times PercEmp percent and the employee pays
                            ' the rest. For example, Valor 200 with PercEmp 30 gives 60 to the
                            ' employer and 140 to the employee.
                            VlEmpr = .Valor * (.PercEmp / 100)
                            VlDesc = .Valor - VlEmpr
                            VlTotEmpr = VlTotEmpr + VlEmpr
                            VlTotFunc = VlTotFunc + VlDesc
                            Exit While
                        End If
                    End If
                End With
W_200:
                If fValor Then Exit While
                W_ender = BFX_E(W_ender).Rlink
                ' DoEvents here and after each row keeps the window responsive.
                System.Windows.Forms.Application.DoEvents()
            End While
            oRst.MoveNext()
            System.Windows.Forms.Application.DoEvents()
        End While

        BVR(WIv1).Num = VB6Methods.Format6(VlTotEmpr, "#,##0.0000", 0, 0)
        BVR(WIv2).Num = VB6Methods.Format6(VlTotFunc, "#,##0.0000", 0, 0)
        '----------------------------------------------------------------------
RT0041_CopiaSeguranca1_1:
        ' Shared exit for success and for every failure path.
        If Not oRst Is Nothing Then
            oRst.Close()
        End If
        oRst = Nothing
        Exit Sub

' Runtime errors are reported, both result slots are zeroed and the flag is set before resuming at
' the cleanup.
RT0041_CopiaSeguranca1:
        M_fMsgErro(Err.Number, Err.Description, , "Comando: CalcBenefício")
        BVR(WIv1).Num = 0.0
        BVR(WIv2).Num = 0.0
        M_fMaqRTErro = True
        Resume RT0041_CopiaSeguranca1_1
' Reached for an empty argument, an unknown benefit code or an untranslatable query; the message
' has already been shown.
GoRT0041_CopiaSeguranca1SemCnx:
        BVR(WIv1).Num = 0.0
        BVR(WIv2).Num = 0.0
        M_fMaqRTErro = True
        GoTo RT0041_CopiaSeguranca1_1
' Reached from DeuFaixa when the birth date is not a valid date.
GoRt0041_CopiaSeguranca1_2:
        M_fMsgErro(323, , crEnumTipoErro.crErroUsuario, "Comando: CalcBenefício")
        BVR(WIv1).Num = 0.0
        BVR(WIv2).Num = 0.0
        M_fMaqRTErro = True
        GoTo RT0041_CopiaSeguranca1_1
DeuFaixa:
        '**********************************************************************
        If IsDate(W_DtNasc) Then
            ' Age at FPG.DtFimVig is counted in years, or in months when IdAnoMes is 1.
            If BFX_E(W_ender).IdAnoMes <> 1 Then
                ' DateDiff with "yyyy" counts year boundaries, so the age drops by one when the
                ' last birthday falls after the end date; the check compares year/month/day text.
                ' For example, with a birth in October and an end date in June twenty calendar
                ' years later, DateDiff gives 20, the anniversary lies after the end, and the age
                ' is 19.
                W_Ok = DateDiff("yyyy", W_DtNasc, FPG.DtFimVig)
                If DateAdd("yyyy", W_Ok, W_DtNasc).ToString("yyyy/MM/dd") > VB6Methods.Format6(FPG.DtFimVig, "yyyy/mm/dd", 0, 0) Then
                    W_Ok = W_Ok - 1
                End If
                ' A birth after the end date gives a negative age, which is clamped to 0; the
                ' month branch has no clamp.
                If W_Ok < 0 Then
                    W_Ok = 0
                End If
            Else
                W_Ok = DateDiff("m", W_DtNasc, FPG.DtFimVig)
            End If
            ' IdLimite 0 means no upper bound, so only IdInicio is checked. Otherwise both bounds
            ' are inclusive: IdInicio 0 with IdLimite 18 accepts ages 0 through 18.
            If BFX_E(W_ender).IdLimite <> 0 Then
                If W_Ok <= BFX_E(W_ender).IdLimite And W_Ok >= BFX_E(W_ender).IdInicio Then
                    VlEmpr = BFX_E(W_ender).Valor * (BFX_E(W_ender).PercEmp / 100)
                    VlDesc = BFX_E(W_ender).Valor - VlEmpr
                    VlTotEmpr = VlTotEmpr + VlEmpr
                    VlTotFunc = VlTotFunc + VlDesc
                    ' fValor makes W_200 stop the walk. An age outside the range leaves the walk
                    ' going on to the next entry.
                    fValor = True
                End If
            Else
                If W_Ok >= BFX_E(W_ender).IdInicio Then
                    VlEmpr = BFX_E(W_ender).Valor * (BFX_E(W_ender).PercEmp / 100)
                    VlDesc = BFX_E(W_ender).Valor - VlEmpr
                    VlTotEmpr = VlTotEmpr + VlEmpr
                    VlTotFunc = VlTotFunc + VlDesc
                    fValor = True
                End If
            End If
        Else
            GoTo GoRt0041_CopiaSeguranca1_2
        End If
        ' An empty stack means DeuFaixa was entered without a marker; raising error 3 sends this
        ' to the handler.
        If pilha.Count = 0 Then Err.Raise(3)
        Select Case pilha.Pop
            Case 1
                GoTo W_200
        End Select
    End Sub

    ''' <summary>
    ''' Counts the days from the first of January of the competence year up to the competence date
    ''' that are covered by the person's situation '7' periods. Periods starting inside a fixed
    ''' window are left out. On failure it returns 0 with M_fMaqRTErro set.
    ''' </summary>
    Public Function f0039() As Short
        Dim oRst As ADODB.Recordset
        On Error GoTo RT0039
        Dim W_csql As New StringBuilder
        Dim dIv1 As Short
        Dim WStr3 As Short
        Dim WStr1 As String = ""
        Dim DtInic As String = ""
        Dim WStr2 As String = ""
        Dim W_DtCompetencia As String = ""
        Dim oDtInic As ADODB.Field
        Dim oDtfim As ADODB.Field

        M_fMsgErro(0)

        '----------------------------------------------------------------------
        M_s76Pop(0)
        W_DtCompetencia = M_SArg.Data
        If Not IsDate(W_DtCompetencia) Then M_fMsgErro(22, , crEnumTipoErro.crErroUsuario, "Função: DiasLicMatAno") : GoTo GoRT0039_SemCnx

        WStr1 = "01/01/" & Year(CDate(W_DtCompetencia))

        W_csql.Append("SELECT sitDataInicio, sitDataFim FROM SITUACAO_PESSOA WHERE")
        W_csql.Append(" sitCodPessoa=" & PES.lCodPess)
        ' Selects every period that overlaps the count window: it starts by the competence date
        ' and is open or ends on or after the window start.
        W_csql.Append(" AND sitDataInicio <= " & oDll.CR_FormatData(W_DtCompetencia, M_iClasseBD))
        W_csql.Append(" AND (sitDataFim is Null ")
        W_csql.Append(" OR  sitDataFim >=" & oDll.CR_FormatData(WStr1, M_iClasseBD) & ")")
        W_csql.Append(" AND sitcodSituacao='7'")
        Dim dataadminIns As System.DateTime = CType("01/12/1999", Date)
        Dim dataadminFim As System.DateTime = CType("01/09/2003", Date)
        ' Leaves out periods whose start lies on or after the first fixed date and before the
        ' second.
        W_csql.Append(" AND (sitDataInicio < " & oDll.CR_FormatData(CStr(dataadminIns), M_iClasseBD))
        W_csql.Append(" OR sitDataInicio >= " & oDll.CR_FormatData(CStr(dataadminFim), M_iClasseBD) & ")")
        W_csql.Append(" ORDER BY sitDataInicio DESC")

        oRst = goCnxA.Execute(W_csql.ToString, , 0)
        ' ADO Field objects follow the current row, so these references give new values after each
        ' MoveNext.
        oDtInic = oRst.Fields(0)
        oDtfim = oRst.Fields(1)

        dIv1 = 0
        WStr3 = 0

        While Not oRst.EOF
            ' A start before the window is clipped to the first of January.
            If DateDiff("d", WStr1, oDtInic.Value) < 0 Then
                DtInic = WStr1
            Else
                DtInic = oDtInic.Value
            End If

            ' An open period counts up to the competence date; a second open period is rejected
            ' with error 256.
            If IsDBNull(oDtfim.Value) Then
                If dIv1 = 0 Then
                    dIv1 = 1
                Else
                    M_fMsgErro(256, , crEnumTipoErro.crErroUsuario, "Função: DiasLicMatAno")
                    GoTo GoRT0039_SemCnx
                End If
                ' Both ends count, hence the +1: a period clipped to the first of January and
                ' ending on the tenth gives 10 days.
                WStr3 = WStr3 + (DateDiff("d", DtInic, W_DtCompetencia) + 1)
            Else
                ' A period ending after the competence date is cut at that date.
                If DateDiff("d", oDtfim.Value, W_DtCompetencia) < 0 Then
                    WStr2 = W_DtCompetencia
                Else
                    WStr2 = oDtfim.Value
                End If
                WStr3 = WStr3 + (DateDiff("d", DtInic, WStr2) + 1)
            End If

            oRst.MoveNext()
            System.Windows.Forms.Application.DoEvents()
        End While
        f0039 = WStr3

GoRT0039_1:
        If Not oRst Is Nothing Then
            oRst.Close()
        End If
        oRst = Nothing
        Exit Function

RT0039:
        M_fMsgErro(Err.Number, Err.Description, , "Função: DiasLicMatAno")
        f0039 = 0
        M_fMaqRTErro = True
        Resume GoRT0039_1

GoRT0039_SemCnx:
        f0039 = 0
        M_fMaqRTErro = True
        GoTo GoRT0039_1
    End Function

    ''' <summary>
    ''' Sums the reference and value of the person's MOVIMENTO rows for one secondary payroll type
    ''' and competence month. The sums cover one rubric or all rubrics that are incident on a base
    ''' rubric, and they are stored in two BVR slots.
    ''' </summary>
    Public Sub c0046()
        Dim oRst As ADODB.Recordset
        On Error GoTo RT0046
        Dim W_csql As New StringBuilder
        Dim W_Ok As Integer
        Dim dIv1 As Short
        Dim dIv2 As Short
        Dim dIv3 As Short
        Dim dIv4 As Short

        Dim Dt5 As String = ""
        Dim W_DtCompet As String = ""
        Dim W_sArg As String = ""

        M_fMsgErro(0)
        '----------------------------------------------------------------------
        M_s76Pop(1)
        ' Arguments, in order: the dIv1 slot for the value sum, the dIv2 slot for the reference
        ' sum, the dIv3 mode, the dIv4 rubric code, an optional validity date, the payroll type
        ' and the competence date.
        dIv1 = M_SArg.Num
        M_s76Pop(1)
        dIv2 = M_SArg.Num
        M_s76Pop(1)
        dIv3 = M_SArg.Num
        M_s76Pop(1)
        dIv4 = M_SArg.Num

        M_s76Pop(0)
        Dt5 = M_SArg.Data
        M_s76Pop(2)
        W_sArg = M_SArg.Str
        M_s76Pop(0)
        W_DtCompet = M_SArg.Data

        If Not IsDate(W_DtCompet) Then M_fMsgErro(535, , crEnumTipoErro.crErroUsuario, "Comando: BuscaMovimento") : GoTo GoRT0046_SemCnx

        ' An empty Dt5 drops the movDtInicVigencial filter; text that is not empty must be a valid
        ' date.
        If Dt5 <> "" Then
            If Not IsDate(Dt5) Then M_fMsgErro(22, , crEnumTipoErro.crErroUsuario, "Comando: BuscaMovimento") : GoTo GoRT0046_SemCnx
        End If

        If Len(W_sArg) = 0 Then M_fMsgErro(42, , crEnumTipoErro.crErroUsuario, "Comando: BuscaMovimento") : GoTo GoRT0046_SemCnx

        ' Builds a six-digit number to compare with movDataCompetencia: the year digits followed
        ' by the zero-padded month, so month 3 ends in 03.
        W_Ok = Year(W_DtCompet) & VB6Methods.Format6(Month(W_DtCompet), "0#", 0, 0)

        ' When dIv3 is 0, the query sums every rubric that BASE lists as incident on base rubric
        ' dIv4 for company '000'. Any other value sums rubric dIv4 alone.
        If dIv3 = 0 Then
            W_csql.Clear()
            W_csql.Append("SELECT sum(movReferencia) AS R,sum(movValor) as V")
            W_csql.Append(" FROM MOVIMENTO,BASE")
            W_csql.Append(" WHERE movCodRubrica=basCodigoRubricaIncid")
            W_csql.Append(" AND basCodEmpresa='000'")
            W_csql.Append(" AND basCodigoRubricaBase=" & dIv4)
            W_csql.Append(" AND movCodPessoa=" & PES.lCodPess)
            ' Quotes are doubled so that the payroll type stays a single SQL literal.
            W_csql.Append(" AND movTipoFolhaSecund='" & Replace(W_sArg, "'", "''") & "'")
            W_csql.Append(" AND movDataCompetencia=" & W_Ok)
            If Dt5 <> "" Then
                W_csql.Append(" AND movDtInicVigencial=" & oDll.CR_FormatData(Dt5, M_iClasseBD))
            End If
        Else
            W_csql.Clear()
            W_csql.Append("SELECT sum(movReferencia) as R,sum(movValor) as V")
            W_csql.Append(" FROM MOVIMENTO")
            W_csql.Append(" WHERE movCodPessoa=" & PES.lCodPess)
            W_csql.Append(" AND movTipoFolhaSecund='" & Replace(W_sArg, "'", "''") & "'")
            W_csql.Append(" AND movDataCompetencia=" & W_Ok)
            If Dt5 <> "" Then
                W_csql.Append(" AND movDtInicVigencial=" & oDll.CR_FormatData(Dt5, M_iClasseBD))
            End If
            W_csql.Append(" AND movCodRubrica=" & dIv4)


        End If
        oRst = goCnxA.Execute(W_csql.ToString, , 0)
        '----------------------------------------------------------------------
        If oRst.EOF Then
            BVR(dIv2).Num = VB6Methods.Format6(0.0, "#,##0.0000", 0, 0)
            BVR(dIv1).Num = VB6Methods.Format6(0.0, "#,##0.0000", 0, 0)
        Else
            If IsDBNull(oRst.Fields.Item("R").Value) Then
                BVR(dIv2).Num = VB6Methods.Format6(0.0, "#,##0.0000", 0, 0)
            Else
                BVR(dIv2).Num = VB6Methods.Format6(oDll.CR_fFormataValor(oRst.Fields.Item("R").Value), "#,##0.0000", 0, 0)
            End If

            If IsDBNull(oRst.Fields.Item("v").Value) Then
                BVR(dIv1).Num = VB6Methods.Format6(0.0, "#,##0.0000", 0, 0)
            Else
                BVR(dIv1).Num = VB6Methods.Format6(oDll.CR_fFormataValor(oRst.Fields.Item("v").Value), "#,##0.0000", 0, 0)
            End If
        End If

        '----------------------------------------------------------------------
RT0046_1:
        If Not oRst Is Nothing Then
            oRst.Close()
        End If
        oRst = Nothing
        Exit Sub

' Errors zero both slots and set the flag.
RT0046:
        M_fMsgErro(Err.Number, Err.Description, , "Comando: BuscaMovimento")
        BVR(dIv2).Num = 0.0
        BVR(dIv1).Num = 0.0
        M_fMaqRTErro = True
        Resume RT0046_1

GoRT0046_SemCnx:
        BVR(dIv2).Num = 0.0
        BVR(dIv1).Num = 0.0
        M_fMaqRTErro = True
        GoTo RT0046_1
    End Sub

    ''' <summary>
    ''' Stores a number, a text and a date in PESSOA_STATUS for the current person under a parameter
    ''' number. It updates the row for that person and parameter when one exists and inserts a new
    ''' row otherwise.
    ''' </summary>
    Public Sub c0048()
        Dim oRst As ADODB.Recordset
        On Error GoTo RT0048
        Dim W_csql As New StringBuilder
        Dim W_str As String = ""
        Dim W_dat As String = ""
        Dim W_Str1 As String = ""
        Dim W_Dat1 As String = ""
        Dim W_Vlr As Double
        Dim WTpStatus As Short

        M_fMsgErro(0)

        ' Arguments are taken as text, date, number, then parameter number; each pop kind matches
        ' the M_SArg member read after it.
        M_s76Pop(2)
        W_Str1 = M_SArg.Str
        M_s76Pop(0)
        W_Dat1 = M_SArg.Data
        M_s76Pop(1)
        W_Vlr = M_SArg.Num
        M_s76Pop(1)
        WTpStatus = M_SArg.Num

        ' A blank date is written as SQL NULL; a date that is not blank must be valid and is
        ' formatted for the database class.
        If Trim(W_Dat1) <> "" Then
            If Not IsDate(W_Dat1) Then M_fMsgErro(22, , crEnumTipoErro.crErroUsuario, "Comando: GravaStatus") : GoTo GoRT0048_SemCnx
            W_dat = oDll.CR_FormatDataEdit(W_Dat1, M_iClasseBD, "")
        Else
            W_dat = "NULL"
        End If

        ' A nonzero number passes through CR_DesformatVlr; zero is written as the literal 0.
        If W_Vlr <> 0 Then
            W_str = oDll.CR_DesformatVlr(CStr(W_Vlr))
        Else
            W_str = "0"
        End If

        ' This select only decides between INSERT and UPDATE.
        W_csql.Append("SELECT * FROM PESSOA_STATUS")
        W_csql.Append(" WHERE pstCodPessoa=" & PES.lCodPess)
        W_csql.Append(" AND pstNroParametro=" & WTpStatus)
        oRst = goCnxA.Execute(W_csql.ToString, , 0)
        '----------------------------------------------------------------------
        If oRst.EOF Then
            W_csql.Clear()
            W_csql.Append("INSERT INTO PESSOA_STATUS (")
            W_csql.Append("pstCodPessoa,pstNroParametro,pstValorNumerico,")
            W_csql.Append("pstValorString,pstValorData)")
            W_csql.Append(" VALUES (")
            W_csql.Append(PES.lCodPess & ",")
            W_csql.Append(WTpStatus & ",")
            W_csql.Append(W_str & ",'" & Replace(W_Str1, "'", "''") & "'," & W_dat & ")")
        Else
            W_csql.Clear()
            W_csql.Append("UPDATE PESSOA_STATUS SET ")
            W_csql.Append("pstValorNumerico=" & W_str & ",")
            W_csql.Append("pstValorString=" & "'" & Replace(W_Str1, "'", "''") & "'" & ",")
            W_csql.Append("pstValorData=" & W_dat)
            W_csql.Append(" WHERE pstCodPessoa=" & PES.lCodPess)
            W_csql.Append(" AND pstNroParametro=" & WTpStatus)
        End If
        goCnxA.Execute(W_csql.ToString())

        '----------------------------------------------------------------------
RT0048_1:
        If Not oRst Is Nothing Then
            oRst.Close()
        End If
        oRst = Nothing
        Exit Sub

' Errors here are reported and flagged; there are no result slots to reset.
RT0048:
        M_fMsgErro(Err.Number, Err.Description, , "Comando: GravaStatus")
        M_fMaqRTErro = True
        Resume RT0048_1

GoRT0048_SemCnx:
        M_fMaqRTErro = True
        GoTo RT0048_1
    End Sub
End Module
