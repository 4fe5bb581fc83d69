<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
''' <summary>
''' Starts the SQL Server stand-in on a free loopback port with a fresh database made of
''' db/schema.sql and db/sample.sql, and loads the domain 示例 and its tree as a host does.
''' </summary>
Public MustInherit Class StandIn
    Implements IDisposable
    Private StandInProcess As Process
    Protected ConnStr As String

    Public Sub New()
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()
        Dim Dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Start As New ProcessStartInfo("mono", String.Format("""{0}/SqlServer.exe"" {1} ""{2}"" ""{0}/schema.sql"" ""{0}/sample.sql""", Dir, Port, IO.Path.GetTempFileName()))
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        StandInProcess = Process.Start(Start)
        StandInProcess.StandardOutput.ReadLine()
        ConnStr = "Data Source=127.0.0.1," & Port & ";User ID=sa;Password=stand-in;Pooling=false"
        Load()
    End Sub
    ''' <summary>
    ''' A fresh connection, domain and tree, as a host sets them at its start.
    ''' </summary>
    Protected Sub Load()
        Array.Clear(MainModel.SubjectSet, 0, MainModel.SubjectSet.Length)
        MainModel.MainServer = New Server(ConnStr)
        MainModel.MainDomain = New Domain("示例", MainModel.MainServer)
        MainModel.MainDomain.DBLoad()
        MainModel.Subject = New KnowledgeTree(MainModel.MainDomain)
        MainModel.Subject.LoadTree()
    End Sub
    Protected Shared Function Node(ByVal Serial As String) As KnowledgeNode
        For Each N As KnowledgeNode In MainModel.Subject.SubjectList
            If N.Serial = Serial Then Return N
        Next
        Return Nothing
    End Function
    Protected Shared Function Conc(ByVal Code As String) As Concept
        Return MainModel.MainDomain.GetObject(Variable.ObjectType.Concept, Code)
    End Function
    Protected Function Exec(ByVal Sql As String) As Object
        Using Conn As New SqlClient.SqlConnection(ConnStr)
            Conn.Open()
            Return New SqlClient.SqlCommand(Sql, Conn).ExecuteScalar()
        End Using
    End Function
    Protected Shared Function Serials(ByVal Nodes As ArrayList) As String
        Dim S As String = ""
        For Each N As KnowledgeNode In Nodes
            S += N.Serial + " "
        Next
        Return S.Trim
    End Function
    ''' <summary>
    ''' Runs Run and answers the modal windows it opens, in order, from a timer: a DialogResult
    ''' answers a message box, a string is typed into frmCompound before its OK is clicked, and
    ''' Nothing cancels frmCompound. A window that no step is left for is cancelled, and every
    ''' step must have been taken.
    ''' </summary>
    Protected Shared Sub Answering(ByVal Run As Action, ByVal ParamArray Steps() As Object)
        Dim Todo As New Queue(Steps)
        Dim T As New Timer With {.Interval = 100}
        AddHandler T.Tick,
            Sub()
                If Application.OpenForms.Count = 0 Then Return
                Dim Top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                If Top.DialogResult <> DialogResult.None Then Return
                If Todo.Count = 0 Then
                    Top.DialogResult = DialogResult.Cancel
                ElseIf TypeOf Todo.Peek Is DialogResult Then
                    If Not TypeOf Top Is frmCompound Then Top.DialogResult = Todo.Dequeue()
                ElseIf TypeOf Top Is frmCompound Then
                    Dim Words As String = Todo.Dequeue()
                    If Words Is Nothing Then
                        Top.DialogResult = DialogResult.Cancel
                        Return
                    End If
                    For Each C As Control In Top.Controls
                        If TypeOf C Is TextBox Then C.Text = Words
                    Next
                    Top.BeginInvoke(New MethodInvoker(AddressOf CType(Top.AcceptButton, Button).PerformClick))
                End If
            End Sub
        T.Start()
        Try
            Run()
        Finally
            T.Dispose()
        End Try
        Assert.Empty(Todo)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        StandInProcess.Kill()
    End Sub
End Class
