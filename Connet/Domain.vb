''' <summary>
''' A domain of the concept network: its concepts, found by code or by word, and the compound
''' meanings built from them, as stored on one server.
''' </summary>
Public Class Domain
    Private _Name As String
    Private _Server As Server
    Private _Concepts As New Hashtable  'code -> Concept
    Private _Words As New Hashtable     'word -> ArrayList of Concept
    Private _Compounds As New Hashtable 'name -> compound Meaning
    Private _Rows As New Hashtable      'name -> ArrayList of its part rows, while loading

    Public Sub New(ByVal Name As String, ByVal Srv As Server)
        _Name = Name
        _Server = Srv
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public ReadOnly Property WhichServer() As Server
        Get
            Return _Server
        End Get
    End Property
    ''' <summary>
    ''' Reads all the domain's concepts and compound meanings before any is resolved, so that a
    ''' caller may call GetObject while a reader of its own is open.
    ''' </summary>
    Public Function DBLoad() As Boolean
        _Concepts.Clear()
        _Words.Clear()
        _Compounds.Clear()
        For Each Row As DataRow In Fill("select code,word from concept where domain=@domain").Rows
            Dim Conc As New Concept(Me, Row("code"), Row("word"))
            _Concepts(Conc.Code) = Conc
            If Not _Words.ContainsKey(Conc.ConcName) Then _Words(Conc.ConcName) = New ArrayList
            CType(_Words(Conc.ConcName), ArrayList).Add(Conc)
        Next
        For Each Row As DataRow In Fill("select name,swtype,seq,parttype,partname from meaning where domain=@domain order by name,seq").Rows
            If Not _Rows.ContainsKey(Row("name")) Then _Rows(Row("name")) = New ArrayList
            CType(_Rows(Row("name")), ArrayList).Add(Row)
        Next
        For Each Name As String In _Rows.Keys
            Build(Name)
        Next
        _Rows.Clear()
        Return True
    End Function
    Private Function Build(ByVal Name As String) As Meaning
        If _Compounds.ContainsKey(Name) Then Return _Compounds(Name)
        Dim Rows As ArrayList = _Rows(Name)
        If Rows Is Nothing Then Return Nothing
        ' Parts of type -2 are empty and of type -1 plain values; the others are meanings.
        Dim P As New ArrayList
        For Each Row As DataRow In Rows
            Select Case CInt(Row("parttype"))
                Case -2
                    P.Add(Nothing)
                Case -1
                    P.Add(Row("partname"))
                Case Else
                    P.Add(GetObject(Row("parttype"), Row("partname")))
            End Select
        Next
        Dim Mean As Meaning
        Select Case CInt(CType(Rows(0), DataRow)("swtype"))
            Case Variable.ObjectType.MeanBind
                Mean = New MeanBind(Me, P(0), P(1))
            Case Variable.ObjectType.MeanState
                Mean = New MeanState(Me, P(0), P(1), P(2), P.GetRange(3, P.Count - 3))
            Case Else
                Mean = New Logic(Me, CInt(P(0)), P.GetRange(1, P.Count - 1))
        End Select
        _Compounds(Name) = Mean
        Return Mean
    End Function
    ''' <summary>
    ''' The one instance the domain holds for a stored kind (Variable.GetObjectType) and name
    ''' (Variable.GetObjectName), or Nothing.
    ''' </summary>
    Public Function GetObject(ByVal Rank As Integer, ByVal Name As String) As Meaning
        If Rank = Variable.ObjectType.Concept Then Return _Concepts(Name)
        Return Build(Name)
    End Function
    ''' <summary>
    ''' Every concept of the domain whose word is Word, in a list of the caller's own.
    ''' </summary>
    Public Function GetConcepts(ByVal Word As String) As ArrayList
        If _Words.ContainsKey(Word) Then Return CType(_Words(Word), ArrayList).Clone
        Return New ArrayList
    End Function
    Public Sub RemoveConcept(ByVal Conc As Concept)
        _Concepts.Remove(Conc.Code)
        If _Words.ContainsKey(Conc.ConcName) Then CType(_Words(Conc.ConcName), ArrayList).Remove(Conc)
    End Sub
    Public Shared Sub LogError(ByVal Message As String)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Connet.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + Message + vbCrLf)
    End Sub
    ''' <summary>
    ''' A command on the domain's server with @domain set, then each name and value pair of Values.
    ''' </summary>
    Friend Function Command(ByVal Sql As String, ByVal Trans As SqlClient.SqlTransaction, ByVal ParamArray Values() As Object) As SqlClient.SqlCommand
        Dim Cmd As New SqlClient.SqlCommand(Sql, _Server.Database, Trans)
        Cmd.Parameters.AddWithValue("@domain", _Name)
        For i As Integer = 0 To Values.Length - 1 Step 2
            Cmd.Parameters.AddWithValue(Values(i), Values(i + 1))
        Next
        Return Cmd
    End Function
    Private Function Fill(ByVal Sql As String) As DataTable
        Dim Tbl As New DataTable
        Dim Adapter As New SqlClient.SqlDataAdapter(Command(Sql, Nothing))
        Adapter.Fill(Tbl)
        Return Tbl
    End Function
End Class
