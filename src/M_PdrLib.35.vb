Option Strict Off
Option Explicit On
Imports ADODB
Imports VBLibrary

Partial Module M_PdrLib

    Public Sub c0064() 'EstAcidTrabPrev

        Dim vSQL As String
        Dim rs As ADODB.Recordset
        Dim rc As Short
        Dim sComando As String
        Dim i As Short
        Dim siPonteiro As Short
        Dim sifPonteiro As Short
        Dim sMesesGozoFerias As Short
        Dim siBPonteiro As Short
        Dim siBPonteiroAquisitivo As Short
        Dim siBvrPesoTrab As Short
        Dim iDiasEstabil As Short
        Dim iRet As Short
        Dim svDataFimEstabil As Object
        Dim vDtAux As Object
        Dim svDtFimAviso As Object
        Dim iDiaInicioVig As Short
        Dim vDtAux2 As Object
        Dim vDtAux3 As Object
        Dim vDtAux4 As Object
        Dim iMesesDecimos As Short


        On Error GoTo L1
        sComando = ""

        iRet = M_fMsgErro(0, "", , "")
        ' Arguments are popped in the reverse of their push order; the command string is popped
        ' last, as type 2.
        Call M_s76Pop(1)
        siPonteiro = M_SArg.Num
        Call M_s76Pop(1)
        siBvrPesoTrab = M_SArg.Num
        Call M_s76Pop(1)
        siBPonteiroAquisitivo = M_SArg.Num
        Call M_s76Pop(1)
        sifPonteiro = M_SArg.Num
        Call M_s76Pop(1)
        siBPonteiro = M_SArg.Num
        Call M_s76Pop(1)
        i = M_SArg.Num
        Call M_s76Pop(2)
        sComando = M_SArg.Str

        ' Outputs are cleared first, so when no leave matches, the formula sees blanks and zeros.
        BVR(siPonteiro).Data = ""
        BVR(siBvrPesoTrab).Str = ""
        BVR(siBPonteiroAquisitivo).Num = 0
        BVR(sifPonteiro).Num = 0
        BVR(siBPonteiro).Num = 0

        ' With indemnified notice the end is start + DiasAviso - 1 (e.g. start 01/03 with 30 days
        ' gives 30/03). Otherwise the worked notice end is used, or the dismissal date when there
        ' is no notice.
        If RSC.DiasAviso <> 0 Then
            If RSC.AvInden = 1 Then
                vDtAux = DateAdd("d", CDbl(RSC.DiasAviso - 1), RSC.dtIniAvi)
            Else
                vDtAux = RSC.dtFimAvi
            End If
        Else
            vDtAux = RSC.dtResc
        End If

        vSQL = "SELECT hafTipoAfastamento, hafDataFimEstabil FROM HIST_AFASTAMENTO"
        vSQL = vSQL & " WHERE hafCodPessoa = " & PES.lCodPess
        vSQL = vSQL & " AND hafTipoAfastamento = '" & Replace(sComando, "'", "''") & "'"
        vSQL = vSQL & " AND hafDataInicioAfast < " & oDll.CR_FormatData(vDtAux, M_iClasseBD)
        vSQL = vSQL & " AND hafDataFimEstabil is not Null"
        vSQL = vSQL & " AND hafDataFimEstabil >" & oDll.CR_FormatData(vDtAux, M_iClasseBD)

        ' Newest leave first, so only the latest matching leave is used.
        vSQL = vSQL & " ORDER BY hafDataInicioAfast DESC"

        rs = goCnxA.Execute(vSQL, , 0)

        If Not rs.EOF Then
            iDiasEstabil = DateDiff("d", vDtAux, rs.Fields("hafDataFimEstabil").Value)
            If iDiasEstabil < 0 Then iDiasEstabil = 0

            svDataFimEstabil = rs.Fields("hafDataFimEstabil").Value
            svDtFimAviso = vDtAux
            sMesesGozoFerias = 0

            ' Finds the last acquisition-day anniversary on or before the reference date (day 10,
            ' reference 05/06 gives 10/05). The string is day first, so CDate needs a day-first
            ' culture. A day the month lacks, such as 31 in June, falls on that month's last day.
            If Day(PES.dtIniAqs) <= Day(vDtAux) Then
                vDtAux2 = CDate(CStr(Day(PES.dtIniAqs)) & "/" & VB6Methods.Format6(Month(vDtAux), "0#", 0, 0) & "/" & Year(vDtAux)).ToString("dd/MM/yyyy")
            Else
                vDtAux2 = CDate(CStr(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(DateAdd("m", -1, vDtAux)), Year(DateAdd("m", -1, vDtAux)))))) & "/" & VB6Methods.Format6(Month(DateAdd("m", -1, vDtAux)), "0#", 0, 0) & "/" & Year(DateAdd("m", -1, vDtAux))).ToString("dd/MM/yyyy")
            End If

            rc = 0
            ' Inclusive test: a period starting on the stability end date still counts.
            Do While DateDiff("d", svDtFimAviso, svDataFimEstabil) >= 0
                rc = rc + 1
                vDtAux3 = DateAdd("d", -1, DateAdd("m", 1, vDtAux2))

                'Enquanto o periodo de fruicao estiver dentro do periodo de estabilidade
                'calcular os direitos normalmente. Se ultrapassar a data fim dentro do estabilidade
                'direita ao periodo seguinte so ate aquela data e comecar o do ponto do aviso-previo
                'para contar o período incompleto de fruição. 04/04/2007
                If DateDiff("d", vDtAux3, svDataFimEstabil) < 0 Then
                    ' A period may not run past the stability end.
                    vDtAux3 = svDataFimEstabil
                End If

                If rc = 1 Then
                    ' For the first period, only when fewer than 15 days are already worked are
                    ' the remaining days checked. Example: anniversary 10/05, reference 20/05
                    ' gives 11 worked days; 20/05 to 09/06 is 20 days, so one month counts.
                    i = CShort(DateDiff("d", vDtAux2, svDtFimAviso) + 1)
                    'Cálculo dos meses do periodo incompleto de férias
                    If i < 15 Then
                        i = CShort(DateDiff("d", svDtFimAviso, vDtAux3))
                        If i >= 15 Then
                            'PERIODO INCOMPLETO >= 15 DIAS
                            sMesesGozoFerias = sMesesGozoFerias + 1
                        End If
                    End If
                Else
                    i = CShort(DateDiff("d", svDtFimAviso, vDtAux3) + 1)
                    If i >= 15 Then
                        'PERIODO INCOMPLETO >= 15 DIAS
                        sMesesGozoFerias = sMesesGozoFerias + 1
                    End If
                End If

                vDtAux2 = DateAdd("m", 1, vDtAux2)
                ' The next start is rebuilt on the acquisition day, not taken from the month-added
                ' date; in a shorter month it falls on that month's last day.
                svDtFimAviso = CDate(CStr(Math.Min(Day(PES.dtIniAqs), CInt(oDll.CR_fUltimoDiaMes(Month(vDtAux2), Year(vDtAux2))))) & "/" & VB6Methods.Format6(Month(vDtAux2), "0#", 0, 0) & "/" & Year(vDtAux2)).ToString("dd/MM/yyyy")

            Loop

            svDataFimEstabil = rs.Fields("hafDataFimEstabil").Value
            svDtFimAviso = vDtAux
            iMesesDecimos = 0
            rc = 0

            ' Strict test, unlike the vacation loop; these fractions follow calendar months.
            Do While DateDiff("d", svDtFimAviso, svDataFimEstabil) > 0
                rc = rc + 1
                vDtAux3 = CDate("01" & "/" & VB6Methods.Format6(Month(svDtFimAviso), "0#", 0, 0) & "/" & Year(svDtFimAviso)).ToString("dd/MM/yyyy")
                iDiaInicioVig = oDll.CR_fUltimoDiaMes(Month(svDtFimAviso), Year(svDtFimAviso))

                'Monta data final do mes de vigencia
                vDtAux4 = CDate(CStr(iDiaInicioVig) & "/" & VB6Methods.Format6(Month(svDtFimAviso), "0#", 0, 0) & "/" & Year(svDtFimAviso)).ToString("dd/MM/yyyy")

                If DateDiff("d", vDtAux4, svDataFimEstabil) < 0 Then
                    vDtAux4 = svDataFimEstabil
                End If

                'CALCULO NUMERO DE AVOS
                If rc = 1 Then
                    i = CShort(DateDiff("d", vDtAux3, svDtFimAviso) + 1)
                    If i < 15 Then
                        i = CShort(DateDiff("d", svDtFimAviso, vDtAux4))
                        If i >= 15 Then
                            'PERIODO INCOMPLETO >= 15 DIAS
                            iMesesDecimos = iMesesDecimos + 1
                        End If
                    End If
                Else
                    i = CShort(DateDiff("d", svDtFimAviso, vDtAux4) + 1)
                    If i >= 15 Then
                        'PERIODO INCOMPLETO >= 15 DIAS
                        iMesesDecimos = iMesesDecimos + 1
                    End If
                End If

                vDtAux3 = DateAdd("m", 1, svDtFimAviso)
                ' Later iterations start on the 1st of each month.
                svDtFimAviso = CDate("01" & "/" & VB6Methods.Format6(Month(vDtAux3), "0#", 0, 0) & "/" & Year(vDtAux3)).ToString("dd/MM/yyyy")

            Loop

            BVR(siPonteiro).Data = "" & rs.Fields("hafDataFimEstabil").Value
            BVR(siBvrPesoTrab).Str = rs.Fields("hafTipoAfastamento").Value
            BVR(siBPonteiroAquisitivo).Num = iMesesDecimos
            BVR(sifPonteiro).Num = sMesesGozoFerias
            BVR(siBPonteiro).Num = iDiasEstabil
        End If

L0:
        If Not rs Is Nothing Then rs.Close()
        rs = Nothing

        Exit Sub

' On error, the flag is set and control resumes at L0, so the recordset is still closed.
L1:
        M_fMaqRTErro = True
        iRet = M_fMsgErro(Err.Number, Err.Description, , "Comando: EstAcidTrabPrev " & sComando & " Linha: " & Erl())
        Resume L0

    End Sub

End Module
