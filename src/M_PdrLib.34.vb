' Computes, for an employee leaving the company, the stability-end and birth dates of a matching
' absence, plus how many months and days of stability remain after the termination reference date.
' c0063 pops result slot numbers and an absence type from the argument stack, clears those BVR
' slots and picks a reference date from the RSC notice fields. It then reads the most recent
' HIST_AFASTAMENTO row whose stability outlasts that date. When such a row exists, it counts
' months twice, once by periods anchored on the day of PES.dtIniAqs and once by calendar months,
' and writes the results back to BVR. Errors set M_fMaqRTErro and go through the exit that closes
' the recordset.
Imports VBLibrary.VB6Methods

Partial Module M_PdrLib


    Public Sub c0063()
        'Sub CR_CmdEstGestante(HLE:=63, LE1:=3, LS1:=29, LS2:=30, LS3:=31, LS4:=32, LS5:=33)

        'Retorna as datas de estabilidade e parto do funcionário gestante

        Dim rs As ADODB.Recordset
        Dim iResult As Short
        Dim sTpFar As String
        Dim iLE1, iLS1, iLS2, iLS3, iLS4, iLS5, iLS6 As Short
        Dim iNbMesNv As Short
        Dim iDiasResc As Short
        Dim sSqlCmd As New System.Text.StringBuilder
        Dim dtRes As Object
        Dim dtD1 As Object
        Dim dtD2 As Object
        Dim dtD3 As Object
        Dim iNbMesAtu As Short
        Dim iCont As Short
        Dim iDias As Short
        Dim dtD4 As Object

        Dim sParFer As String

        On Error GoTo LbErro

        M_fMsgErro()

        ' Pops run in a fixed order: six result slot numbers LS1..LS6, then LE1, then the absence
        ' type string via M_s76Pop(2). Reordering them shifts every output slot.
        Call M_s76Pop(1)
        iLS1 = M_SArg.Num
        Call M_s76Pop(1)
        iLS2 = M_SArg.Num
        Call M_s76Pop(1)
        iLS3 = M_SArg.Num
        Call M_s76Pop(1)
        iLS4 = M_SArg.Num
        Call M_s76Pop(1)
        iLS5 = M_SArg.Num
        Call M_s76Pop(1)
        iLS6 = M_SArg.Num
        Call M_s76Pop(1)
        iLE1 = M_SArg.Num
        Call M_s76Pop(2)
        sTpFar = M_SArg.Str

        ' Outputs are cleared first, so the caller gets empty values when no row matches or an
        ' error stops the command early.
        BVR(iLS1).Str = ""
        BVR(iLS2).Data = ""
        BVR(iLS3).Data = ""
        BVR(iLS4).Str = ""
        BVR(iLS5).Num = 0
        BVR(iLS6).Num = 0
        BVR(iLE1).Num = 0


        'Opcao de calculo "S", que considera o termino do aviso previo (15 de proporcionalidade)
        '(RSC.AvInden = 1 e RSC.DiasAviso <> 0 => Aviso previo Indenizado e com dias
        'Opcao de calculo "N", que NÃO considera o termino do aviso previo ( 15 de proporcionalidade)
        'note que a data final do aviso é igual a data de rescisão

        If RSC.DiasAviso <> 0 Then 'OPÇÃO "S"
            If RSC.AvInden = 1 Then 'INDENIZADO
                ' For example, DiasAviso 30 starting 01/03 gives 30/03, the last day of the
                ' indemnified notice.
                dtRes = DateAdd("d", RSC.DiasAviso - 1, RSC.dtIniAvi)
            Else
                dtRes = RSC.dtFimAvi
            End If
        Else 'OPÇÃO "N"
            dtRes = RSC.dtResc
        End If


        sSqlCmd.Append("SELECT hafTipoAfastamento, hafDataFimEstabil, hafDataParto FROM HIST_AFASTAMENTO")
        sSqlCmd.Append(" WHERE hafCodPessoa = " & PES.lCodPess)
        ' Single quotes in the type are doubled so the value stays inside the SQL literal.
        sSqlCmd.Append(" AND hafTipoAfastamento = '" & Replace(sTpFar, "'", "''") & "'")
        ' The absence must start before dtRes, and its stability must still run past dtRes.
        ' Descending start order makes the first row the most recent absence.
        sSqlCmd.Append(" AND hafDataInicioAfast < " & oDll.CR_FormatData(dtRes, M_iClasseBD))
        sSqlCmd.Append(" AND hafDataFimEstabil is not Null")
        sSqlCmd.Append(" AND hafDataFimEstabil >" & oDll.CR_FormatData(dtRes, M_iClasseBD))
        sSqlCmd.Append(" ORDER BY hafDataInicioAfast DESC")

        rs = goCnxA.Execute(sSqlCmd.ToString, , 0)

        ' 12/05/2003. Entrevista 59971
        If Not rs.EOF Then
            ' Remaining stability days counted from dtRes, floored at 0.
            iDias = DateDiff("d", dtRes, rs.Fields.Item("hafDataFimEstabil").Value)
            If iDias < 0 Then iDias = 0

            dtD3 = rs.Fields.Item("hafDataFimEstabil").Value
            dtD4 = dtRes

            iNbMesAtu = 0

            ' The first period starts on the day of PES.dtIniAqs in dtRes's month. If that day has
            ' not been reached yet, it starts in the previous month, capped at that month's last
            ' day. For example, day 31 with dtRes 10/03 gives 28/02 in a non-leap year.
            If Day(PES.dtIniAqs) <= Day(dtRes) Then
                dtD1 = CDate(Day(PES.dtIniAqs) & "/" & Format6(Month(dtRes), "0#", 0, 0) & "/" & Year(dtRes)).ToString("dd/MM/yyyy")
            Else
                dtD1 = CDate(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(DateAdd("m", -1, dtRes)), Year(DateAdd("m", -1, dtRes))))) & "/" & Format6(Month(DateAdd("m", -1, dtRes)), "0#", 0, 0) & "/" & Year(DateAdd("m", -1, dtRes))).ToString("dd/MM/yyyy")
            End If

            iCont = 0
            ' Each pass covers a period dtD1..dtD2, capped at dtD3, and counts it when it holds 15
            ' or more days. The first period counts only if fewer than 15 days passed before dtD4
            ' and at least 15 remain. Trace with day 10, dtRes 20/05 and end 05/08: 11 days
            ' elapsed and 20 remaining (counted), then 30, then 27, giving 3.
            Do While DateDiff("d", dtD4, dtD3) >= 0
                iCont = iCont + 1
                dtD2 = DateAdd("d", -1, DateAdd("m", 1, dtD1))
                If DateDiff("d", dtD2, dtD3) < 0 Then
                    dtD2 = dtD3
                End If
                If iCont = 1 Then
                    iDiasResc = DateDiff("d", dtD1, dtD4) + 1
                    If iDiasResc < 15 Then
                        iDiasResc = DateDiff("d", dtD4, dtD2)
                        If iDiasResc >= 15 Then
                            iNbMesAtu = iNbMesAtu + 1
                        End If
                    End If
                Else
                    iDiasResc = DateDiff("d", dtD4, dtD2) + 1
                    If iDiasResc >= 15 Then
                        iNbMesAtu = iNbMesAtu + 1
                    End If
                End If
                dtD1 = DateAdd("m", 1, dtD1)
                ' The next period start is clamped to the last day of its month.
                dtD4 = CDate(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(dtD1), Year(dtD1)))) & "/" & Format6(Month(dtD1), "0#", 0, 0) & "/" & Year(dtD1)).ToString("dd/MM/yyyy")
            Loop

            dtD3 = rs.Fields.Item("hafDataFimEstabil").Value
            dtD4 = dtRes

            iNbMesNv = 0
            iCont = 0

            ' Same rule over calendar months; the strict comparison ends the loop once dtD4
            ' reaches dtD3. With dtRes 20/05 and end 05/08: May already has 20 elapsed days, June
            ' and July count, August has 5, giving 2.
            Do While DateDiff("d", dtD4, dtD3) > 0
                iCont = iCont + 1
                dtD1 = CDate("01/" & Format6(Month(dtD4), "0#", 0, 0) & "/" & Year(dtD4)).ToString("dd/MM/yyyy")
                iDiasResc = oDll.CR_fUltimoDiaMes(Month(dtD4), Year(dtD4))
                dtD2 = CDate(iDiasResc & "/" & Format6(Month(dtD4), "0#", 0, 0) & "/" & Year(dtD4)).ToString("dd/MM/yyyy")
                If DateDiff("d", dtD2, dtD3) < 0 Then dtD2 = dtD3
                If (iCont = 1) Then
                    iDiasResc = DateDiff("d", dtD1, dtD4) + 1
                    If iDiasResc < 15 Then
                        iDiasResc = DateDiff("d", dtD4, dtD2)
                        If iDiasResc >= 15 Then iNbMesNv = iNbMesNv + 1
                    End If
                Else
                    iDiasResc = DateDiff("d", dtD4, dtD2) + 1
                    If iDiasResc >= 15 Then iNbMesNv = iNbMesNv + 1
                End If
                dtD1 = DateAdd("m", 1, dtD4)
                dtD4 = CDate("01/" & Format6(Month(dtD1), "0#", 0, 0) & "/" & Year(dtD1)).ToString("dd/MM/yyyy")
            Loop

            'Nao ha necessidade de calcular por dias, pois a regra foi
            ' o calculo por mes. - 18/08/2003 - Processo 73225

            sParFer = ""
            ' Company parameter 62 is read into sParFer and returned in LS1.
            iResult = oFAD.CR_fGetParamGEF(1, FPG.CodEmpresa, 0, 62, sParFer)
            BVR(iLS1).Str = sParFer
            BVR(iLS2).Data = "" & rs.Fields.Item("hafDataParto").Value
            BVR(iLS3).Data = "" & rs.Fields.Item("hafDataFimEstabil").Value
            BVR(iLS4).Str = rs.Fields.Item("hafTipoAfastamento").Value
            BVR(iLS5).Num = iNbMesNv
            BVR(iLS6).Num = iNbMesAtu
            BVR(iLE1).Num = iDias
        End If

LbExit:

        ' Also reached from the error handler, where rs may never have been assigned.
        If rs Is Nothing = False Then
            rs.Close()
        End If

        rs = Nothing

        Exit Sub

LbErro:
        M_fMaqRTErro = True
        ' The message carries the LS6 slot number.
        Call M_fMsgErro(Err.Number, Err.Description, , "Comando: EstGestante " & iLS6)
        Resume LbExit

    End Sub
End Module
