''' <summary>
''' Showing, searching and content analysis on Windows Forms controls and dialogs, against the
''' stand-in, under Xvfb.
''' </summary>
Public Class FormTests
    Inherits StandIn

    <Fact>
    Public Sub ShowOnNodeDrawsChildrenBlueAndMembersRed()
        ' ShowOnNode appends under Top, so Nodes(0) holds what the first call drew and Nodes(1)
        ' what the second call drew.
        Dim Top As New TreeNode
        ' The synonym is added before drawing, so the label of 000000 shows it in brackets after
        ' the name, as the 水果(新鲜) check expects.
        Node("000000").Synonym.Add(Conc("k11"))
        Try
            Node("000000").ShowOnNode(Top, True)
            ' With ShowWithCode off, the second call drops the serial prefix, as the bare 电子产品
            ' label shows. Finally restores the shared flag so later tests see serials again.
            KnowledgeNode.ShowWithCode = False
            Node("01").ShowOnNode(Top, True)
        Finally
            KnowledgeNode.ShowWithCode = True
        End Try
        ' Children are drawn blue and members red. Index 2 is the member 新鲜水果 because it comes
        ' after both children of 000000.
        Dim Fruit As TreeNode = Top.Nodes(0)
        Assert.Equal("000000__水果(新鲜)", Fruit.Text)
        Assert.Same(Node("000000"), Fruit.Tag)
        Assert.Equal(Color.Blue, Fruit.ForeColor)
        Assert.Equal("0000000000__苹果", Fruit.Nodes(0).Text)
        Assert.Equal("00000000000000__红苹果", Fruit.Nodes(0).Nodes(0).Text)
        Assert.Equal("000000FF00__新鲜水果", Fruit.Nodes(2).Text)
        Assert.Equal(Color.Red, Fruit.Nodes(2).ForeColor)
        Dim Phone As TreeNode = Top.Nodes(1)
        Assert.Equal("电子产品", Phone.Text)
        Assert.Equal(New String() {"手机", "苹果"}, {Phone.Nodes(0).Text, Phone.Nodes(1).Text})
        Assert.Equal(Color.Red, Phone.Nodes(1).ForeColor)
    End Sub

    ''' <summary>
    ''' Searches into a fresh ListView and flattens it, joining cells by commas and rows by
    ''' semicolons, so one string compares a whole result. A search with no hits gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function Search(ByVal Str As String, ByVal Part As Boolean) As String
        Dim View As New ListView
        MainModel.Subject.Search(Str, View, Part)
        Dim Rows As New ArrayList
        For Each Item As ListViewItem In View.Items
            Dim Cells As New ArrayList
            For Each Cell As ListViewItem.ListViewSubItem In Item.SubItems
                Cells.Add(Cell.Text)
            Next
            Rows.Add(String.Join(",", CType(Cells.ToArray(GetType(String)), String())))
        Next
        Return String.Join(";", CType(Rows.ToArray(GetType(String)), String()))
    End Function

    <Fact>
    Public Sub SearchFindsNamesAndSynonymsWholeOrPart()
        ' A whole search matches only a name or synonym equal to the text. A part search also
        ' finds 红苹果, whose name contains it.
        Assert.Equal("苹果,0000000000,苹果,水果;苹果,01FF00,苹果,电子产品", Search("苹果", False))
        Assert.Equal("苹果,0000000000,苹果,水果;红苹果,00000000000000,(红+苹果),苹果;苹果,01FF00,苹果,电子产品", Search("苹果", True))
        ' Once 新鲜 is a synonym of 香蕉, a whole search finds that node, while 新鲜水果 turns up only in
        ' a part search.
        Node("0000000001").Synonym.Add(Conc("k11"))
        Assert.Equal("香蕉,0000000001,香蕉,水果", Search("新鲜", False))
        Assert.Equal("香蕉,0000000001,香蕉,水果;新鲜水果,000000FF00,新鲜水果,水果", Search("鲜", True))
        Assert.Equal("", Search("汽车", True))
    End Sub

    <Fact>
    Public Sub ContentAnalysisReplacesAConceptByACompound()
        ' 新鲜水果: Yes, one word (refused), then two; 电子产品: No.
        Answering(Sub()
                      For Each Root As KnowledgeNode In MainModel.Subject.Root
                          Assert.True(Root.ContentAnanlysis())
                      Next
                  End Sub, DialogResult.Yes, "新鲜", DialogResult.OK, "新鲜 水果", DialogResult.No)
        ' The old concept leaves the domain at once. After a reload, the member's key is the bind
        ' of the two typed words, and the database row is gone too.
        Assert.Null(Conc("k13"))
        Load()
        Dim Fresh As KnowledgeNode = Node("000000FF00")
        Assert.Equal(Variable.ObjectType.MeanBind, Variable.GetObjectType(Fresh.Key))
        Assert.Equal("(新鲜[k11]+水果[k02])", Variable.GetObjectName(Fresh.Key))
        Assert.Null(Conc("k13"))
        Assert.Equal(0, Exec("select count(*) from concept where code = 'k13'"))
        ' 电子产品, answered No, keeps its key.
        Assert.Same(Conc("k09"), Node("01").Key)
    End Sub

    <Fact>
    Public Sub ContentAnalysisCancelledInTheDialogSavesNothing()
        ' Cancelling frmCompound after Yes makes the analysis return False, and the key stays k13
        ' both in memory and after a reload.
        Answering(Sub() Assert.False(Node("000000FF00").ContentAnanlysis()), DialogResult.Yes, Nothing)
        Assert.Same(Conc("k13"), Node("000000FF00").Key)
        Load()
        Assert.Same(Conc("k13"), Node("000000FF00").Key)
    End Sub
End Class
