' Holds two payroll database helpers. M_fCompactaMemCalc deletes calculation-memory rows for one
' payroll type at or before the competence two months earlier than the one given. f0014 reads the
' reference or monetary value for the current person from the financial detail table. Both clear
' the error state through M_fMsgErro before working and report failures through it. f0014 also
' sets M_fMaqRTErro on errors or bad parameters.
Imports ADODB
Imports CRLib80
Imports CRLibFAD80
Imports System.Text
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib

    Public Function M_fCompactaMemCalc(ByVal pCompet As String, ByVal pCdFolha As String) As Boolean
        On Error GoTo L_FuncERR

        Dim intTempo As Short
        Dim intMes As Short
        Dim sUmTempo As String

        Call M_fMsgErro(0, "", gcQuameViaTipoErro_1, "")

        sUmTempo = pCompet
        intTempo = Val(Left(sUmTempo, 4))
        ' Steps the month back by two and borrows a year when needed. For example, "202402" gives
        ' 0, which becomes month 12 of 2023. "202401" gives -1, which becomes month 11 of 2023.
        intMes = Val(Right(sUmTempo, 2)) - 2
        If intMes < 0 Then
            intMes = 11
            intTempo = intTempo - 1
        ElseIf intMes = 0 Then
            intMes = 12
            intTempo = intTempo - 1
        End If
        ' Pads the month to two digits to form a yyyymm number, which is compared unquoted with
        ' memDataCompet.
        sUmTempo = intTempo & Format6(intMes, "0#", 0, 0)

        ' Single quotes in the payroll code are doubled so the literal stays intact.
        goCnxA.Execute("DELETE FROM MEMORIA_CALCULO WHERE memTipoFolhaSecund='" & Replace(pCdFolha, "'", "''") & "' AND memDataCompet<=" & sUmTempo)
        M_fCompactaMemCalc = True
        Exit Function
L_FuncERR:
        Call M_fMsgErro(Err.Number, Err.Description, gcQuameViaTipoErro_1, "Compacta Memória de Cálculo")
        M_fCompactaMemCalc = False
        Exit Function
    End Function

    '================================================================================
    ' F0014() - Busca valores não mensais (Código em VB)
    '--------------------------------------------------------------------------------
    ' Objetivo.....: Buscar valores anteriores a megração da ficha financeira (valores nao mensais)
    ' Data/Versão..: 04/01/2001
    '================================================================================
    Public Function f0014(ByVal lTpVlrAbono As Short, ByVal lCodRubStr As Short, _
                        ByVal sDtIniVigenciaStr As String, ByVal szCaracFolhaStr As String, _
                        ByVal sTipoFolhaStr As String, ByVal sCompetStr As String) As Double

        On Error GoTo L_F0014_Err

        Dim Res3 As Recordset
        Dim lTemFat As Double
        Dim vCompet As Single
        Dim sAno As Short
        Dim sMes As Short
        Dim szSQL As New StringBuilder
        Dim cmdBusca As New ADODB.Command

        Call M_fMsgErro(0, "", gcQuameViaTipoErro_1, "")

        ' An empty start date skips both this check and the vigency filter below.
        If sDtIniVigenciaStr <> vbNullString Then
            If Not IsDate6(sDtIniVigenciaStr) Then
                Call M_fMsgErro(22, "", gcQuameViaTipoErro_2, "Função: Busca")
                GoTo L_F0014_Param
            End If
        End If

        If Len6(sTipoFolhaStr) = 0 Then
            Call M_fMsgErro(42, "", gcQuameViaTipoErro_2, "Função: Busca")
            GoTo L_F0014_Param
        End If


        lTemFat = 0
        ' sCompetStr must be a string that Year and Month can parse as a date.
        sAno = Year(sCompetStr)
        sMes = Month(sCompetStr)
        ' Builds yyyymm as a number, so March 2024 becomes 202403.
        vCompet = CInt(sAno & Format6(sMes, "0#", 0, 0))

        szSQL.Append("SELECT finValorReferencia,finValorMonetario")
        szSQL.Append(" FROM FICHAFINANC_DETALHE WHERE ")
        szSQL.Append(" finCodPessoa=" & PES.lCodPess)
        szSQL.Append(" AND finDataCompet = " & vCompet)
        szSQL.Append(" AND finTipoFolhaSecund='" & Replace(sTipoFolhaStr, "'", "''") & "'")
        If sDtIniVigenciaStr <> vbNullString Then _
            szSQL.Append(" AND finDtInicVigencia=" & oDll.CR_FormatData(sDtIniVigenciaStr, M_iClasseBD))

        If szCaracFolhaStr <> vbNullString Then
            ' This placeholder is only bound when the same condition below appends its parameter,
            ' so the two checks must stay in step.
            szSQL.Append(" AND finCaracFolha=?")
        End If

        szSQL.Append(" AND finCodigoRubrica=" & Val(lCodRubStr))
        ' Only the first row is read, so the row with the earliest vigency start wins.
        szSQL.Append(" ORDER BY finDtInicVigencia")

        'Esta associado ao "Código de Utilização do Campo Específico" do CCI -  Plano de Cálculo
        'CC = 1 -> Sal. Contrib. (isto é, nao calcula como porcentagem nem como quantidade)
        cmdBusca.ActiveConnection = goCnxA
        cmdBusca.CommandText = szSQL.ToString
        If szCaracFolhaStr <> vbNullString Then
            cmdBusca.Parameters.Append(cmdBusca.CreateParameter("finCaracFolha", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, szCaracFolhaStr.Length, szCaracFolhaStr))
        End If
        Res3 = cmdBusca.Execute()

        If Not Res3.EOF Then
            ' A type of 0 returns the reference column, and any other value returns the monetary
            ' column.
            If lTpVlrAbono = 0 Then
                lTemFat = oDll.CR_fFormataValor(Res3.Fields(0).Value)
            Else
                lTemFat = oDll.CR_fFormataValor(Res3.Fields(1).Value)
            End If
        End If
        f0014 = lTemFat

L_F0014_Exit:
        ' The success, error and parameter paths all end here. Res3 may be Nothing if the query
        ' never ran.
        If Not (Res3 Is Nothing) Then Res3.Close()
        Res3 = Nothing
        Exit Function

L_F0014_Err:
        Call M_fMsgErro(Err.Number, Err.Description, gcQuameViaTipoErro_1, "Função: Busca")
        M_fMaqRTErro = True

        ' The function then returns whatever value was already assigned, which is 0 if nothing was
        ' assigned.
        Resume L_F0014_Exit

L_F0014_Param:
        ' An invalid date or an empty payroll type yields 0, with the error flag set.
        f0014 = 0
        M_fMaqRTErro = True
        GoTo L_F0014_Exit

    End Function


End Module
