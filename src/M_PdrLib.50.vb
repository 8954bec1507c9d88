' Counts, for one work schedule and a date range, the calendar days of given occurrence types,
' combining the schedule's calendar with the calendar of the current company's branch. With type 0
' the function starts from the number of days in the range and subtracts excluded days. With a
' given type it counts days of that type. The branch query skips days that the schedule calendar
' already holds, so each day counts once. Invalid dates, a bad range or any runtime error return 0
' and set M_fMaqRTErro.
Option Strict Off
Option Explicit On

Imports CRLib80
Imports System.Reflection

Partial Module M_PdrLib

    '   **********************************************************************************
    '   ROTINAS DIVERSAS
    '   **********************************************************************************

    '   ********************************************************************************
    '   Conta os dias do calendario do horario no periodo
    '   ********************************************************************************

    Public Function M_f76DiasCalendario(ByVal pCodHorar As String, ByVal pOcor As Short, ByVal pDtFim As String, ByVal pDtInicio As String) As Short
        On Error GoTo TrataErro

        Dim sSQL As New System.Text.StringBuilder
        Dim fi_Dias As Short = 0

        ' Starts the message result as a non-error; the value the caller actually gets is fi_Dias,
        ' returned at Fim.
        M_f76DiasCalendario = M_fMsgErro(0, "", crEnumTipoErro.crOkOnly, "")

        Dim oRs As ADODB.Recordset = Nothing
        If Not IsDate(pDtFim) Or Not IsDate(pDtInicio) Then
            M_f76DiasCalendario = M_fMsgErro(22, "", crEnumTipoErro.crErroFatal, "Função: DiasCalendario")
            GoTo TrataErro0
        End If

        ' Inclusive day count: from the 1st to the 10th gives 9 + 1 = 10. An end date one day
        ' before the start gives 0, which passes the checks below.
        fi_Dias = DateDiff("d", pDtInicio, pDtFim) + 1
        ' Negative counts and ranges over 60 days go to TrataErro0, which returns 0 and raises the
        ' error flag.
        If fi_Dias < 0 Then
            M_f76DiasCalendario = M_fMsgErro(238, "", crEnumTipoErro.crErroFatal, "Função: DiasCalendario")
            GoTo TrataErro0
        ElseIf fi_Dias > 60 Then
            M_f76DiasCalendario = M_fMsgErro(473, "", crEnumTipoErro.crErroFatal, "Função: DiasCalendario")
            GoTo TrataErro0
        End If

        sSQL.Append("SELECT Count(HC.TipoOcorrencia) As C ")
        sSQL.Append(" FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
        sSQL.Append(" WHERE HC.CodEmpresa=H.CodEmpresa")
        sSQL.Append(" AND HC.CodGrupo=H.CodGrupo")
        ' EMPRESA_DESCRITOR links the current company (FPG.CodEmpresa) to the company whose
        ' schedules it uses, through dcrCodEmpHorar.
        sSQL.Append(" AND HC.CodEmpresa=dcrCodEmpHorar")
        ' Single quotes are doubled so the values stay inside the SQL literals.
        sSQL.Append(" AND dcrCodEmpresa='" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        sSQL.Append(" AND H.CodHorario='" & Replace(pCodHorar, "'", "''") & "'")
        sSQL.Append(" AND HC.Dia BETWEEN " & oDll.CR_FormatData(pDtInicio, M_iClasseBD))
        sSQL.Append(" AND " & oDll.CR_FormatData(pDtFim, M_iClasseBD))
        If pOcor = 0 Then
            sSQL.Append(" AND (HC.TipoOcorrencia=1 OR HC.TipoOcorrencia=2 OR HC.TipoOcorrencia=3)")
        Else
            sSQL.Append(" AND HC.TipoOcorrencia=" & pOcor)
        End If
        oRs = goCnxA.Execute(sSQL.ToString, Missing.Value, 0)
        If Not oRs.EOF Then
            If pOcor = 0 Then
                ' With no type given, excluded days are subtracted from the range: 10 days, 2
                ' schedule rows and 1 branch row give 7. A day listed in both calendars is
                ' subtracted once.
                fi_Dias = fi_Dias - oRs.Fields("c").Value
            Else
                ' With a type given, the count replaces the range length instead of being
                ' subtracted from it.
                fi_Dias = oRs.Fields("c").Value
            End If
        End If
        oRs.Close()
        sSQL.Clear()
        sSQL.Append("select COUNT(CodEmpresa) as Tot from FILIAL_CALENDARIO")
        sSQL.Append(" where CodEmpresa = '" & Replace(FPG.CodEmpresa, "'", "''") & "'")
        ' The branch comes from PES.iNroFilial, so the result depends on the currently loaded
        ' person.
        sSQL.Append(" and NroFilial = " & PES.iNroFilial)
        sSQL.Append(" AND Dia BETWEEN " & oDll.CR_FormatData(pDtInicio, M_iClasseBD))
        sSQL.Append(" AND " & oDll.CR_FormatData(pDtFim, M_iClasseBD))
        Dim cmdFilial As New ADODB.Command
        If pOcor = 0 Then
            ' With no type given, the branch calendar excludes only types 2 and 3; type 1 is taken
            ' from the schedule calendar alone.
            sSQL.Append(" AND (TipoOcorrencia=2 OR TipoOcorrencia=3)")
        Else
            sSQL.Append(" AND TipoOcorrencia=" & pOcor)
        End If
        ' A day the schedule calendar already counted is not counted again.
        sSQL.Append(" AND Dia NOT IN (SELECT HC.Dia FROM RGL_HORARIO_CALENDARIO HC,RGL_HORARIO H,EMPRESA_DESCRITOR")
        sSQL.Append(" WHERE HC.CodEmpresa=H.CodEmpresa AND HC.CodGrupo=H.CodGrupo AND HC.CodEmpresa=dcrCodEmpHorar")
        ' The schedule code is bound as the ? parameter instead of being concatenated into the
        ' text.
        sSQL.Append(" AND dcrCodEmpresa=FILIAL_CALENDARIO.CodEmpresa AND H.CodHorario=?")
        If pOcor = 0 Then
            sSQL.Append(" AND (HC.TipoOcorrencia=1 OR HC.TipoOcorrencia=2 OR HC.TipoOcorrencia=3))")
        Else
            sSQL.Append(" AND HC.TipoOcorrencia=FILIAL_CALENDARIO.TipoOcorrencia)")
        End If
        ' Max keeps the declared parameter size at least 1 when the schedule code is empty.
        cmdFilial.Parameters.Append(cmdFilial.CreateParameter("CodHorario", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, System.Math.Max(1, Len(pCodHorar)), pCodHorar))
        cmdFilial.ActiveConnection = goCnxA
        cmdFilial.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmdFilial.CommandText = sSQL.ToString
        oRs = cmdFilial.Execute()
        If Not oRs.EOF Then
            If Not IsDBNull(oRs.Fields("Tot").Value) Then
                If pOcor = 0 Then
                    fi_Dias = fi_Dias - oRs.Fields("Tot").Value
                Else
                    ' With a type given, the result is schedule rows plus branch rows of that
                    ' type on other days.
                    fi_Dias = fi_Dias + oRs.Fields("Tot").Value
                End If
            End If
        End If

Fim:
        ' The normal and error paths both end here, closing the recordset if it is still open.
        If oRs IsNot Nothing AndAlso oRs.State = ADODB.ObjectStateEnum.adStateOpen Then oRs.Close()
        oRs = Nothing
        Return fi_Dias
TrataErro:
        ' Unexpected errors are reported with their number and text; Resume Fim clears the error
        ' state and still returns 0.
        M_f76DiasCalendario = M_fMsgErro(Err.Number, Err.Description, crEnumTipoErro.crOkOnly, "Função: DiasCalendario")
        fi_Dias = 0
        M_fMaqRTErro = True
        Resume Fim
TrataErro0:
        fi_Dias = 0
        M_fMaqRTErro = True
        GoTo Fim
    End Function

End Module
