' Holds one row of table CST_PONTO_MOVEL in private fields exposed as properties, and reads and
' writes that row through a caller-supplied ADO connection. To read, a caller calls MontaSet,
' which opens a recordset filtered by CodPes, DataProc and Tipo and copies the first row via
' sMoveDados; LeProximo then moves through any further rows. To write, a caller calls BuscaChave
' to learn whether the key exists, then calls Salva, which uses that result to choose between
' INSERT and UPDATE. Each statement is written with type markers (% numbers, @ dates, $[ ]
' strings) and passed to M_PdrLib.oSql.CR_Traduz; the text it returns has its table name swapped
' for sLink before it runs. Outcomes are reported through Retorno, and errors are shown with
' MsgBox instead of being raised.
Option Strict Off
Option Explicit On
Class o77PontoMovel
    Implements IDisposable
'--------------------------------------------------------------------------------
' vb_name: o77PontoMovel
'--------------------------------------------------------------------------------
   Private Const ctObj = "o77PontoMovel"
   ''' <summary>
   ''' Four-part table name that replaces every occurrence of CST_PONTO_MOVEL in the translated SQL,
   ''' so every statement runs against this table rather than a local one.
   ''' </summary>
   Private Const sLink = "Linkhpm.hpm.dbo.CST_PONTO_MOVEL"
   ''' <summary>
   ''' Set by BuscaChave: True when its query found at least one row. Salva uses it to decide
   ''' between INSERT and UPDATE.
   ''' </summary>
   Private mChaveExiste As Boolean = False
   ''' <summary>
   ''' True only after a BuscaChave query has run to completion. Salva refuses to run while it is
   ''' False.
   ''' </summary>
   Private mBuscaChave As Boolean = False
   ''' <summary>
   ''' Supplied by the caller through BDConexao; MontaSet and BuscaChave stop with a message while
   ''' it is Nothing.
   ''' </summary>
   Private mCnx As ADODB.Connection = Nothing
   ''' <summary>
   ''' Recordset opened by MontaSet and kept open so that LeProximo can keep reading from it.
   ''' </summary>
   Private mDset As ADODB.Recordset = Nothing
   ''' <summary>
   ''' Result of the last operation: 0 means success, 1 means no row or end of data, 2 means a
   ''' rejected call or an error.
   ''' </summary>
   Private mRetorno As Short
   ''' <summary>
   ''' When True, BuscaChave matches on CodPes alone; setting BDConexao turns it on.
   ''' </summary>
   Private mTotalSet As Boolean
   Private mOrdemSet As Short
   ''' <summary>
   ''' -1 means the database type was never set; MontaSet and BuscaChave refuse to run while it has
   ''' this value.
   ''' </summary>
   Private mTipoBanco As Short = -1
    '---> Variaveis Locais que armazenas as colunas do SET
   Private mCodPes As Integer
    '---> Primária com máscara %@
   Private mDataProc As Object
    '---> Primária com máscara %@
   Private mTipo As Short
    '---> Primária com máscara %@
   Private mStatus As Short
    '---> Sem máscara
   Private mIDe As Integer
    '---> Sem máscara
   Private mEmpresa As String = ""
    '---> Com mascara $[X]
   Private mFilial As Integer
    '---> Sem máscara
   Private mName As String = ""
    '---> Com mascara $[X]
   Private mCPF As String = ""
    '---> Com mascara $[X]
   Private mPIS As String = ""
    '---> Com mascara $[X]
   Private mCTPS As String = ""
    '---> Com mascara $[X]
   Private mCell As String = ""
    '---> Com mascara $[X]
   Private mEmail As String = ""
    '---> Com mascara $[X]
   Private mDepName As String = ""
    '---> Com mascara $[X]
   Private mIvrRoute As Short
    '---> Sem máscara
   Private mTelAllow As String = ""
    '---> Com mascara $[X]
   Private mCarNumber As String = ""
    '---> Com mascara $[X]
   Private mState As String = ""
    '---> Com mascara $[X]
   Private mDtAdmissao As Object
    '---> Sem máscara
   Private mApiKey As String = ""
    '---> Com mascara $[X]
   Public Property codPes() As Integer
      Get
            '---> Retorna valor da propriedade
            codPes = mCodPes
      End Get
      Set(ByVal Value As Integer)
            '---> Atribui valor da propriedade
            mCodPes = Value
      End Set
   End Property
   ''' <summary>
   ''' Part of the key used by MontaSet, by BuscaChave (unless TotalSet is on) and by the WHERE
   ''' clause of the UPDATE in Salva.
   ''' </summary>
   Public Property DataProc() As Object
      Get
            '---> Retorna valor da propriedade
            DataProc = mDataProc
      End Get
      Set(ByVal Value As Object)
            '---> Atribui valor da propriedade
            mDataProc = Value
      End Set
   End Property
   Public Property Tipo() As Short
      Get
            '---> Retorna valor da propriedade
            Tipo = mTipo
      End Get
      Set(ByVal Value As Short)
            '---> Atribui valor da propriedade
            mTipo = Value
      End Set
   End Property
   Public Property Status() As Short
      Get
            '---> Retorna valor da propriedade
            Status = mStatus
      End Get
      Set(ByVal Value As Short)
            '---> Atribui valor da propriedade
            mStatus = Value
      End Set
   End Property
   Public Property id() As Integer
      Get
            '---> Retorna valor da propriedade
            id = mIDe
      End Get
      Set(ByVal Value As Integer)
            '---> Atribui valor da propriedade
            mIDe = Value
      End Set
   End Property
   Public Property Filial() As Integer
      Get
            '---> Retorna valor da propriedade
            Filial = mFilial
      End Get
      Set(ByVal Value As Integer)
            '---> Atribui valor da propriedade
            mFilial = Value
      End Set
   End Property
   Public Property Name() As String
      Get
            '---> Retorna valor da propriedade
            Name = mName
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mName = Value
      End Set
   End Property
   Public Property Empresa() As String
      Get
            '---> Retorna valor da propriedade
            Empresa = mEmpresa
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mEmpresa = Value
      End Set
   End Property
   Public Property CPF() As String
      Get
            '---> Retorna valor da propriedade
            CPF = mCPF
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mCPF = Value
      End Set
   End Property
   Public Property PIS() As String
      Get
            '---> Retorna valor da propriedade
            PIS = mPIS
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mPIS = Value
      End Set
   End Property
   Public Property CTPS() As String
      Get
            '---> Retorna valor da propriedade
            CTPS = mCTPS
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mCTPS = Value
      End Set
   End Property
   Public Property Cell() As String
      Get
            '---> Retorna valor da propriedade
            Cell = mCell
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mCell = Value
      End Set
   End Property
   Public Property Email() As String
      Get
            '---> Retorna valor da propriedade
            Email = mEmail
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mEmail = Value
      End Set
   End Property

    Public Property ApiKey() As String
        Get
            '---> Retorna valor da propriedade
            ApiKey = mApiKey
        End Get
        Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mApiKey = Value
        End Set
    End Property
    Public Property DepName() As String
      Get
            '---> Retorna valor da propriedade
            DepName = mDepName
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mDepName = Value
      End Set
   End Property
   Public Property IvrRoute() As Short
      Get
            '---> Retorna valor da propriedade
            IvrRoute = mIvrRoute
      End Get
      Set(ByVal Value As Short)
            '---> Atribui valor da propriedade
            mIvrRoute = Value
      End Set
   End Property
   Public Property TelAllow() As String
      Get
            '---> Retorna valor da propriedade
            TelAllow = mTelAllow
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mTelAllow = Value
      End Set
   End Property
   Public Property CarNumber() As String
      Get
            '---> Retorna valor da propriedade
            CarNumber = mCarNumber
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mCarNumber = Value
      End Set
   End Property
   Public Property State() As String
      Get
            '---> Retorna valor da propriedade
            State = mState
      End Get
      Set(ByVal Value As String)
            '---> Atribui valor da propriedade
            mState = Value
      End Set
   End Property
   ''' <summary>
   ''' Object so it can hold "" for a NULL column. An INSERT writes NULL only for blank text, while
   ''' an UPDATE writes NULL for any value that is not a date.
   ''' </summary>
   Public Property DtAdmissao() As Object
      Get
            '---> Retorna valor da propriedade
            DtAdmissao = mDtAdmissao
      End Get
      Set(ByVal Value As Object)
            '---> Atribui valor da propriedade
            mDtAdmissao = Value
      End Set
   End Property
    Public Property BDConexao() As ADODB.Connection
        Get
            ' Returns the same connection object the caller supplied, not a copy.
            BDConexao = mCnx
        End Get
        Set(ByVal Value As ADODB.Connection)
            mCnx = New ADODB.Connection
            mCnx = Value
            ' Any assignment of a connection also switches TotalSet on, so a caller who wants
            ' BuscaChave to match the full key must set TotalSet to False after setting BDConexao.
            mTotalSet = True
        End Set
    End Property
   Public ReadOnly Property Retorno() As Short
    Get
            ' 0, 1 or 2, as described on mRetorno; each public method overwrites it.
            Retorno = mRetorno
    End Get
   End Property
   Public WriteOnly Property TotalSet() As Boolean
    Set(ByVal Value As Boolean)
            ' Can be set after BDConexao to override the True value that setter stores.
            mTotalSet = Value
    End Set
   End Property
   Public WriteOnly Property BDClasse() As Short
    Set(ByVal Value As Short)
            ' The shown code only compares this value with -1, as a guard in MontaSet and
            ' BuscaChave.
            mTipoBanco = Value
    End Set
   End Property
   Public WriteOnly Property OrdemSet() As Short
    Set(ByVal Value As Short)
            mOrdemSet = Value
    End Set
   End Property
   ''' <summary>
   ''' Loads the row for the current CodPes, DataProc and Tipo into the fields, leaving the
   ''' recordset open so LeProximo can continue from it.
   ''' </summary>
   Public Sub MontaSet()
'--------------------------------------------------------------------------------
' vb_Name: MontaSet
'--------------------------------------------------------------------------------
      On Error GoTo Method_Error
    Dim sSql As String = ""

    If mCnx Is Nothing Then
            ' On either missing setting it returns with Retorno 2 and runs no query.
            MsgBox("Conexão com o Banco de Dados não informado!", _
         MsgBoxStyle.Information, "Método: MontaSet")
            mRetorno = 2
        Exit Sub
    End If

    If mTipoBanco = -1 Then
        MsgBox("Tipo de Banco de Dados não informado!", _
               MsgBoxStyle.Information, "Método: MontaSet")
        mRetorno = 2
        Exit Sub
    End If
        ' Closes the previous recordset before it is replaced, so repeated calls do not leave an
        ' earlier cursor open.
        If Not mDset Is Nothing Then
            If mDset.State = ADODB.ObjectStateEnum.adStateOpen Then mDset.Close()
        End If
        mDset = Nothing
        mDset = New ADODB.Recordset
    sSql = "SELECT * FROM CST_PONTO_MOVEL"
    sSql = sSql & " WHERE "
        ' Values are joined in as text. For example, CodPes 15 and Tipo 2 give "CodPes = %15 AND
        ' DataProc = @<date text> AND Tipo = %2", with the date in its default string form.
        sSql = sSql & " CodPes = %" & mCodPes
        sSql = sSql & " AND DataProc = @" & mDataProc
        sSql = sSql & " AND Tipo = %" & mTipo
        With M_PdrLib.oSql
            ' CR_Traduz returns False when it cannot translate; CR_SQLGerado then holds the text
            ' shown to the user, and the call ends with Retorno 2.
            If .CR_Traduz(sSql, False) Then
            ' The table name is replaced after translation, so CR_Traduz only ever sees the plain
            ' table name.
            sSql = Replace(.CR_SQLGerado, "CST_PONTO_MOVEL", sLink)
            mDset = mCnx.Execute(sSql, , 0)
            Else
                MsgBox(.CR_SQLGerado, vbInformation, "Método: MontaSet")
                mRetorno = 2
                Exit Sub
            End If
            End With
        ' When no row matches, Retorno becomes 1 and the fields keep whatever values they held
        ' before.
        If mDset.EOF Then
            mRetorno = 1
            Exit Sub
        End If
        
    ' Copies the first row into the fields and sets Retorno to 0, or to 2 if a column read fails.
    sMoveDados()
       Exit Sub

Method_Error:
      ' Any ADO or conversion error ends the method with Retorno 2 after the message box.
      MsgBox(Err.Description, vbInformation + vbOKOnly, "Método: MontaSet")
        mRetorno = 2
    Exit Sub

   End Sub
   ''' <summary>
   ''' Returns True when at least one row matches the key, and records the outcome for Salva. It
   ''' does not change Retorno.
   ''' </summary>
   Public Function BuscaChave() As Boolean
'--------------------------------------------------------------------------------
' vb_Name: BuscaChave
'--------------------------------------------------------------------------------
      On Error GoTo Method_Error
    Dim sSql As String = ""
    Dim oRs As ADODB.Recordset

    ' Cleared first, so any failure below leaves Salva blocked until a later call succeeds.
    mBuscaChave = False
    BuscaChave = False
    If mCnx Is Nothing Then
        MsgBox("Conexão com o Banco de Dados não informado!", _
               MsgBoxStyle.Information, "Método: BuscaChave")
        Exit Function
    End If

    If mTipoBanco = -1 Then
        MsgBox("Tipo de Banco de Dados não informado!", _
               MsgBoxStyle.Information, "Método: BuscaChave")
        Exit Function
    End If

    sSql = "SELECT CodPes FROM CST_PONTO_MOVEL"
    sSql = sSql & " WHERE "
        sSql = sSql & " CodPes = %" & mCodPes
        ' With TotalSet on, any row for this CodPes counts as existing, so Salva's choice between
        ' insert and update then depends on CodPes alone.
        If Not mTotalSet Then
            sSql = sSql & " AND DataProc = @" & mDataProc
            sSql = sSql & " AND Tipo = %" & mTipo
        End If
        With M_PdrLib.oSql
            If .CR_Traduz(sSql, False) Then
            sSql = Replace(.CR_SQLGerado, "CST_PONTO_MOVEL", sLink)
            oRs = mCnx.Execute(sSql, , 0)
            Else
                MsgBox(.CR_SQLGerado, vbInformation, "Método: BuscaChave")
                ' A translation failure skips to cleanup with both flags still False.
                GoTo Method_Error_Resume
            End If
            End With
    If oRs.EOF Then
        mChaveExiste = False
        BuscaChave = False
    Else
        mChaveExiste = True
        BuscaChave = True
    End If
    ' Reached only after the query has run, whether or not it found a row.
    mBuscaChave = True
' Shared cleanup for success, translation failure and the error handler; it closes the temporary
' recordset if it is open.
Method_Error_Resume:
    If Not oRs Is Nothing Then
        If oRs.State = ADODB.ObjectStateEnum.adStateOpen Then oRs.Close()
    End If
    oRs = Nothing
    Exit Function

Method_Error:
    MsgBox(Err.Description, vbInformation + vbOKOnly, "Método: BuscaChave")
    mBuscaChave = False
    BuscaChave = False
    ' Resume clears the error state and returns into the cleanup block.
    Resume Method_Error_Resume
   End Function
   ''' <summary>
   ''' pModo 1 asks for an INSERT and any other value asks for an UPDATE. The request must agree
   ''' with the last BuscaChave: a new key with 1 inserts, an existing key with anything else
   ''' updates, and any other pairing returns Retorno 2 without a message.
   ''' </summary>
   Public Sub Salva(ByVal pModo As Short)
'--------------------------------------------------------------------------------
' vb_Name: Salva
'--------------------------------------------------------------------------------
      On Error GoTo Method_Error
    Dim sSql As String = ""
    Dim lMode As Short
    Dim iTentativa As Short

    ' Needs a completed BuscaChave. Salva never clears the flags, so repeated calls reuse the same
    ' existence result.
    If Not mBuscaChave Then
        MsgBox("Conexão com o Banco de Dados não informado!", _
               MsgBoxStyle.Information, "Método: Salva")
        mRetorno = 2
        Exit Sub
    End If
        If Not mChaveExiste Then
            If pModo = 1 Then
        lMode = 1
            Else
                mRetorno = 2
                Exit Sub
            End If
        Else
            If pModo = 1 Then
                mRetorno = 2
        Exit Sub
            Else
        lMode = 0
            End If
        End If

' Restart point used by the error handler; lMode 1 builds an INSERT and 0 builds an UPDATE.
Method_Retry:
    If lMode = 1 Then
      sSql = "INSERT INTO CST_PONTO_MOVEL("
      sSql = sSql & "CodPes,"
      sSql = sSql & "DataProc,"
      sSql = sSql & "Tipo,"
      sSql = sSql & "Status,"
      sSql = sSql & "Empresa,"
      sSql = sSql & "Filial,"
      sSql = sSql & "ID,"
      sSql = sSql & "Name,"
      sSql = sSql & "CPF,"
      sSql = sSql & "PIS,"
      sSql = sSql & "CTPS,"
      sSql = sSql & "Cell,"
      sSql = sSql & "Email,"
      sSql = sSql & "DepName,"
      sSql = sSql & "IvrRoute,"
      sSql = sSql & "TelAllow,"
      sSql = sSql & "CarNumber,"
      sSql = sSql & "State,"
      sSql = sSql & "DtAdmissao,"
      sSql = sSql & "ApiKey)"
        sSql = sSql & " VALUES ("
        sSql = sSql & "%" & mCodPes & ","
        ' Trim turns the Object into text, so an empty DataProc (as set by sMoveDados for NULL) is
        ' written as NULL and any other value gets the @ date marker.
        If Trim(mDataProc) = "" Then
            sSql = sSql & "NULL,"
        Else
            sSql = sSql & "@" & mDataProc & ","
        End If
        sSql = sSql & "%" & mTipo & ","
        sSql = sSql & "%" & mStatus & ","
        ' Text values are placed inside $[ ] exactly as held, with no escaping applied here.
        sSql = sSql & "$[" & mEmpresa & "],"
        sSql = sSql & "%" & mFilial & ","
        sSql = sSql & "%" & mIDe & ","
        sSql = sSql & "$[" & mName & "],"
        sSql = sSql & "$[" & mCPF & "],"
        sSql = sSql & "$[" & mPIS & "],"
        sSql = sSql & "$[" & mCTPS & "],"
        sSql = sSql & "$[" & mCell & "],"
        sSql = sSql & "$[" & mEmail & "],"
        sSql = sSql & "$[" & mDepName & "],"
        sSql = sSql & "%" & mIvrRoute & ","
        sSql = sSql & "$[" & mTelAllow & "],"
        sSql = sSql & "$[" & mCarNumber & "],"
        sSql = sSql & "$[" & mState & "],"
        ' Same blank test as DataProc: "" becomes NULL and anything else is sent with the @
        ' marker.
        If Trim(mDtAdmissao) = "" Then
            sSql = sSql & "NULL,"
        Else
            sSql = sSql & "@" & mDtAdmissao & ","
        End If
        sSql = sSql & "$[" & mApiKey & "])"
     Else
      ' The key columns CodPes, DataProc and Tipo are not updated; they only select the row in the
      ' WHERE clause.
      sSql = "UPDATE CST_PONTO_MOVEL SET "
        sSql = sSql & "Status = %" & mStatus & ","
        sSql = sSql & "Empresa = $[" & mEmpresa & "],"
        sSql = sSql & "Filial = %" & mFilial & ","
        sSql = sSql & "ID = %" & mIDe & ","
        sSql = sSql & "Name =$[" & mName & "],"
        sSql = sSql & "CPF =$[" & mCPF & "],"
        sSql = sSql & "PIS =$[" & mPIS & "],"
        sSql = sSql & "CTPS =$[" & mCTPS & "],"
        sSql = sSql & "Cell =$[" & mCell & "],"
        sSql = sSql & "Email =$[" & mEmail & "],"
        sSql = sSql & "DepName =$[" & mDepName & "],"
        sSql = sSql & "IvrRoute = %" & mIvrRoute & ","
        sSql = sSql & "TelAllow =$[" & mTelAllow & "],"
        sSql = sSql & "CarNumber =$[" & mCarNumber & "],"
        sSql = sSql & "State =$[" & mState & "],"
      ' Here the test is IsDate, so "" and any other non-date value both become NULL, which
      ' differs from the blank-only test used for the INSERT.
      If Not IsDate(mDtAdmissao) Then
            sSql = sSql & "DtAdmissao = NULL"
      Else
            sSql = sSql & "DtAdmissao = @" & mDtAdmissao
      End If
        sSql = sSql & ",ApiKey =$[" & mApiKey & "]"
        sSql = sSql & " WHERE "
        sSql = sSql & " CodPes = %" & mCodPes
        ' The current DataProc is used in the match, so an UPDATE finds the row only if DataProc
        ' still equals the stored value.
        sSql = sSql & " AND DataProc = @" & mDataProc
        sSql = sSql & " AND Tipo = %" & mTipo
    End If
        With M_PdrLib.oSql
            If .CR_Traduz(sSql, False) Then
            sSql = Replace(.CR_SQLGerado, "CST_PONTO_MOVEL", sLink)
            ' The affected-row count is not checked, so an UPDATE that matches no row still ends
            ' with Retorno 0.
            mCnx.Execute(sSql)
            Else
                MsgBox(.CR_SQLGerado, vbInformation, "Método: Salva")
                mRetorno = 2
                Exit Sub
            End If
   End With
       ' Set only after Execute returns without error.
       mRetorno = 0
Method_Exit:
   Exit Sub

' Shows the error and returns Retorno 2. The statement is rebuilt from Method_Retry only when
' iTentativa equals 4.
Method_Error:
    MsgBox(Err.Description, vbInformation + vbOKOnly, "Método: Salva")
    If iTentativa = 4 Then
               Resume Method_Retry
    End If
    mRetorno = 2
        Resume Method_Exit
   End Sub
   ''' <summary>
   ''' Copies every column of the current row into its field, replacing DBNull with 0 for numbers
   ''' and "" for text and dates. A missing column or a failed conversion goes to the handler with
   ''' Retorno 2, and the fields already copied keep their new values.
   ''' </summary>
   Private Sub sMoveDados()
'--------------------------------------------------------------------------------
' vb_Name: sMoveDados
'--------------------------------------------------------------------------------
    On Error GoTo Method_Error
       
    If mDset Is Nothing Then
        mRetorno = 1
        Exit Sub
    End If
    If mDset.EOF Then
        mRetorno = 1
        Exit Sub
    End If
    ' Columns are read by name, so a renamed column in the result raises an error here and ends
    ' the copy.
    If IsDBNull(mDset.Fields("codPes").Value) Then
            mCodPes = 0
    Else
            mCodPes = mDset.Fields("codPes").Value
    End If
    If IsDBNull(mDset.Fields("DataProc").Value) Then
            ' "" here is the same empty marker that Salva later turns back into NULL.
            mDataProc = ""
    Else
            mDataProc = mDset.Fields("DataProc").Value
    End If
    If IsDBNull(mDset.Fields("Tipo").Value) Then
            mTipo = 0
    Else
            ' Option Strict Off converts the value implicitly; a value outside the Short range
            ' raises an overflow that ends in Retorno 2.
            mTipo = mDset.Fields("Tipo").Value
    End If
    If IsDBNull(mDset.Fields("Status").Value) Then
            mStatus = 0
    Else
            mStatus = mDset.Fields("Status").Value
    End If
    If IsDBNull(mDset.Fields("Empresa").Value) Then
            mEmpresa = ""
    Else
            mEmpresa = mDset.Fields("Empresa").Value
    End If
    If IsDBNull(mDset.Fields("Filial").Value) Then
            mFilial = 0
    Else
            mFilial = mDset.Fields("Filial").Value
    End If
    If IsDBNull(mDset.Fields("id").Value) Then
            mIDe = 0
    Else
            mIDe = mDset.Fields("id").Value
    End If
    If IsDBNull(mDset.Fields("Name").Value) Then
            mName = ""
    Else
            mName = mDset.Fields("Name").Value
    End If
    If IsDBNull(mDset.Fields("CPF").Value) Then
            mCPF = ""
    Else
            mCPF = mDset.Fields("CPF").Value
    End If
    If IsDBNull(mDset.Fields("PIS").Value) Then
            mPIS = ""
    Else
            mPIS = mDset.Fields("PIS").Value
    End If
    If IsDBNull(mDset.Fields("CTPS").Value) Then
            mCTPS = ""
    Else
            mCTPS = mDset.Fields("CTPS").Value
    End If
    If IsDBNull(mDset.Fields("Cell").Value) Then
            mCell = ""
    Else
            mCell = mDset.Fields("Cell").Value
    End If
    If IsDBNull(mDset.Fields("Email").Value) Then
            mEmail = ""
    Else
            mEmail = mDset.Fields("Email").Value
    End If
    If IsDBNull(mDset.Fields("DepName").Value) Then
            mDepName = ""
    Else
            mDepName = mDset.Fields("DepName").Value
    End If
    If IsDBNull(mDset.Fields("IvrRoute").Value) Then
            mIvrRoute = 0
    Else
            mIvrRoute = mDset.Fields("IvrRoute").Value
    End If
    If IsDBNull(mDset.Fields("TelAllow").Value) Then
            mTelAllow = ""
    Else
            mTelAllow = mDset.Fields("TelAllow").Value
    End If
    If IsDBNull(mDset.Fields("CarNumber").Value) Then
            mCarNumber = ""
    Else
            mCarNumber = mDset.Fields("CarNumber").Value
    End If
    If IsDBNull(mDset.Fields("State").Value) Then
            mState = ""
    Else
            mState = mDset.Fields("State").Value
    End If
    If IsDBNull(mDset.Fields("DtAdmissao").Value) Then
            ' As with DataProc, a NULL date becomes "", so the field holds either a date or an
            ' empty string.
            mDtAdmissao = ""
    Else
            mDtAdmissao = mDset.Fields("DtAdmissao").Value
    End If
    If IsDBNull(mDset.Fields("ApiKey").Value) Then
            mApiKey = ""
    Else
            mApiKey = mDset.Fields("ApiKey").Value
    End If
    ' Reached only after every column has been copied.
    mRetorno = 0
    Exit Sub

Method_Error:
    MsgBox(Err.Description, vbInformation + vbOKOnly, "Método: sMoveDados")
    mRetorno = 2
   End Sub
   ''' <summary>
   ''' Moves mDset to the next row and loads it, setting Retorno 1 at the end of data. On Error
   ''' Resume Next means a failed MoveNext is not reported and the code goes straight to the EOF
   ''' check.
   ''' </summary>
   Public Sub LeProximo()
'--------------------------------------------------------------------------------
' vb_Name: LeProximo
'--------------------------------------------------------------------------------
      On Error Resume Next
    If mDset Is Nothing Then
        mRetorno = 1
        Exit Sub
    End If
        mDset.MoveNext()
    ' At the end of the data the fields keep the values of the last row loaded.
    If mDset.EOF Then
        mRetorno = 1
        Exit Sub
    End If
     sMoveDados()

   End Sub


   Private Sub Class_Initialize_VB6()

   End Sub
   ''' <summary>
   ''' Drops the references to the recordset and the connection; On Error Resume Next lets any
   ''' failure pass silently.
   ''' </summary>
   Private Sub Class_Terminate_VB6()
      '--------------------------------------------------------------------------------
      ' vb_Name: Class_Terminate
      '--------------------------------------------------------------------------------
      On Error Resume Next
      mDset = Nothing
      mCnx = Nothing
   End Sub

    Sub New()
        MyBase.New()
        ' Kept as the constructor hook; the called routine is empty, so fields start from their
        ' declared defaults, including mTipoBanco -1.
        Class_Initialize_VB6()
    End Sub

    ''' <summary>
    ''' Runs the termination routine and suppresses finalization, since the class declares no
    ''' finalizer work beyond this.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposing flag is not checked; both paths run the same routine.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Class_Terminate_VB6()
    End Sub
End Class
