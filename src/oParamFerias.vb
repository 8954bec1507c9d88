Option Strict Off
Option Explicit On
''' <summary>
''' Vacation parameters, table PARAM_FERIAS: one row per parameter number (pfeNroParametro) and
''' occurrence (pfeNroOcorrencia) with a value (pfeValor) and a limit (pfeLimite). Set Cnx,
''' NroParametro and NroOcorPar (0 = every occurrence, in order; else that one) and call MontaSet;
''' LeProximo moves to the next occurrence. Retorno: 0 row read, 1 none or past the last, 2 error.
''' </summary>
Class oParamFerias
    Private mDset As ADODB.Recordset = Nothing
    Private mRetorno As Short
    Private mTotalSet As Boolean

    Public Cnx As ADODB.Connection = Nothing
    Public NroParametro As Integer
    Public NroOcorPar As Integer
    Public Valor As Double
    Public Limite As Double

    Public ReadOnly Property Retorno() As Short
        Get
            Retorno = mRetorno
        End Get
    End Property

    ''' <summary>
    ''' As in o77PontoMovel, True keys the set on its first column only: every occurrence of
    ''' NroParametro, whatever NroOcorPar says.
    ''' </summary>
    Public WriteOnly Property TotalSet() As Boolean
        Set(ByVal Value As Boolean)
            mTotalSet = Value
        End Set
    End Property

    Public Sub MontaSet()
        On Error GoTo Method_Error
        Dim sSql As String

        sSql = "SELECT pfeNroParametro, pfeValor, pfeLimite FROM PARAM_FERIAS"
        sSql = sSql & " WHERE pfeNroParametro=" & NroParametro
        If NroOcorPar <> 0 And Not mTotalSet Then
            sSql = sSql & " AND pfeNroOcorrencia=" & NroOcorPar
        End If
        sSql = sSql & " ORDER BY pfeNroOcorrencia"
        If Not mDset Is Nothing AndAlso mDset.State = ADODB.ObjectStateEnum.adStateOpen Then mDset.Close()
        mDset = Cnx.Execute(sSql, , 0)
        sMoveDados()
        Exit Sub

Method_Error:
        MsgBox(Err.Description, vbInformation + vbOKOnly, "Método: MontaSet")
        mRetorno = 2
    End Sub

    Public Sub LeProximo()
        On Error GoTo Method_Error
        If mDset Is Nothing Then
            mRetorno = 1
            Exit Sub
        End If
        If Not mDset.EOF Then mDset.MoveNext()
        sMoveDados()
        Exit Sub

Method_Error:
        MsgBox(Err.Description, vbInformation + vbOKOnly, "Método: LeProximo")
        mRetorno = 2
    End Sub

    ' Loads the current row; at the end of the set only Retorno changes (1).
    Private Sub sMoveDados()
        If mDset.EOF Then
            mRetorno = 1
            Exit Sub
        End If
        NroParametro = mDset.Fields("pfeNroParametro").Value
        If IsDBNull(mDset.Fields("pfeValor").Value) Then
            Valor = 0
        Else
            Valor = mDset.Fields("pfeValor").Value
        End If
        If IsDBNull(mDset.Fields("pfeLimite").Value) Then
            Limite = 0
        Else
            Limite = mDset.Fields("pfeLimite").Value
        End If
        mRetorno = 0
    End Sub
End Class
