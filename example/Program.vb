Imports Connet
Imports FuntionalWords.Util
''' <summary>
''' The host's part: Example CONNECTION-STRING DOMAIN TEXT-FILE loads the domain and its trees,
''' prints the tree, then the subjects of the text, highest Relative first.
''' </summary>
Module Program
    Sub Main(ByVal Args() As String)
        MainModel.MainServer = New Server(Args(0))
        MainModel.MainDomain = New Domain(Args(1), MainModel.MainServer)
        MainModel.MainDomain.DBLoad()
        MainModel.Subject = New KnowledgeTree(MainModel.MainDomain)
        MainModel.Subject.LoadTree()
        Dim Top As New TreeNode
        For Each Root As KnowledgeNode In MainModel.Subject.Root
            Root.ShowOnNode(Top, True)
        Next
        PrintNodes(Top.Nodes, "")
        Dim Eval As New TextEval(New Text(MainModel.MainDomain), MainModel.Subject)
        Eval.Parsing(IO.File.ReadAllText(Args(2)))
        Console.WriteLine()
        For Each Count As SubjectCount In Eval.SubjectList
            Console.WriteLine(Count.Relative.ToString("0.000") + "  " + Count.Subject.SubjectName)
        Next
    End Sub
    Private Sub PrintNodes(ByVal Nodes As TreeNodeCollection, ByVal Indent As String)
        For Each Node As TreeNode In Nodes
            Console.WriteLine(Indent + Node.Text)
            PrintNodes(Node.Nodes, Indent + "  ")
        Next
    End Sub
End Module
