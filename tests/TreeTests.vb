''' <summary>
''' Parsing a text, and reading and writing the tree, through the library as a host calls it,
''' against the stand-in.
''' </summary>
Public Class TreeTests
    Inherits StandIn

    ''' <summary>
    ''' Each phrase becomes its text and anything else, such as punctuation, is taken as is; the
    ''' parts are joined by spaces.
    ''' </summary>
    Private Shared Function Words(ByVal Snt As Sentence) As String
        Dim S As New ArrayList
        For Each O As Object In Snt.Member
            S.Add(If(TypeOf O Is Phrase, CType(O, Phrase).Phrase, O))
        Next
        Return String.Join(" ", CType(S.ToArray(GetType(String)), String()))
    End Function

    <Fact>
    Public Sub TextParsingMatchesTheLongestWordsOfTheDomain()
        Dim T As New Text(MainModel.MainDomain)
        ' Two line feeds start a new paragraph, so the text yields two. Within the first group, 。
        ' ends the first sentence and the rest forms the second.
        T.Parsing("新鲜水果的红苹果，香蕉。他喝茶" + vbLf + vbLf + "苹果手机")
        Assert.Equal(2, T.Member.Count)
        Dim Group As SentGroup = CType(T.Member(0), Paragraph).Member(0)
        ' 新鲜水果 stays one phrase instead of 新鲜 plus 水果, because the longest word of the domain is
        ' taken.
        Assert.Equal("新鲜水果 的 红 苹果 ， 香蕉 。", Words(Group.Member(0)))
        Assert.Equal("他 喝 茶", Words(Group.Member(1)))
        Dim Apple As Phrase = CType(Group.Member(0), Sentence).Member(3)
        ' 苹果 carries two meanings, k03 and k04, while 的 at index 1 carries none.
        Assert.Equal(New Object() {Conc("k03"), Conc("k04")}, Apple.Meaning.ToArray)
        Assert.Empty(CType(CType(Group.Member(0), Sentence).Member(1), Phrase).Meaning)
    End Sub

    <Fact>
    Public Sub LoadTreeLinksNodesAndRegistersTheirConcepts()
        Assert.Equal("00 01", Serials(MainModel.Subject.Root))
        Dim Fruit As KnowledgeNode = Node("000000")
        Assert.Equal("0000000000 0000000001", Serials(Fruit.Children))
        Assert.Equal("000000FF00", Serials(Fruit.Member))
        Assert.Same(Node("00"), Fruit.Parent)
        Assert.Same(Conc("k02"), Fruit.Key)
        Dim RedApple As KnowledgeNode = Node("00000000000000")
        ' GetObject by the compound text returns the very instance the node holds as its key;
        ' SemLen of this two-part bind is 2.
        Assert.Same(MainModel.MainDomain.GetObject(Variable.ObjectType.MeanBind, "(红[k10]+苹果[k03])"), RedApple.Key)
        Assert.Equal(2, RedApple.SemLen)
        ' The fruit 苹果 is used by 红苹果 and 苹果, longest first; 红 by 红苹果 alone.
        Assert.Equal(New Object() {RedApple, Node("0000000000")}, MainModel.GetSubject(Conc("k03")).AssocList.ToArray)
        Assert.Equal(New Object() {RedApple}, MainModel.GetSubject(Conc("k10")).AssocList.ToArray)
    End Sub

    <Fact>
    Public Sub DBLoadReattachesAParentMadeBeforeItsRowAndGoesOnPastAMissingKey()
        ' Row 0E names 0F as its parent, a row loaded after it, so the parent must be made first
        ' and filled in later. The key k99 of 0F is not in the domain, and the one message this
        ' raises is answered OK.
        Exec("insert into KnowledgeNode values ('示例', '0E', '甲', 'k05', 0, '0F', 0, '')")
        Exec("insert into KnowledgeNode values ('示例', '0F', '乙', 'k99', 0, '', 1, '')")
        Array.Clear(MainModel.SubjectSet, 0, MainModel.SubjectSet.Length)
        Dim Tree As New KnowledgeTree(MainModel.MainDomain)
        Answering(Sub() Tree.DBLoad(), DialogResult.OK)
        MainModel.Subject = Tree
        ' 0F has an empty parent, so it joins the roots after 01 and keeps its name with no key.
        Assert.Equal("00 01 0F", Serials(Tree.Root))
        Assert.Equal("乙", Node("0F").SubjectName)
        Assert.Null(Node("0F").Key)
        Assert.Same(Node("0F"), Node("0E").Parent)
        Assert.Equal("0E", Serials(Node("0F").Children))
        ' A query that fails is shown, and the load reports it.
        Exec("drop view knownode")
        Answering(Sub() Assert.False(Tree.DBLoad()), DialogResult.OK)
        Answering(Sub() Assert.False(Tree.LoadTree()), DialogResult.OK)
    End Sub

    <Fact>
    Public Sub TextEvalRanksSubjectsAndCreditsParents()
        ' 红苹果 and 香蕉 are each found once and take half each. 红苹果 has no sibling, so its parent 苹果
        ' gets half of 0.5, which is 0.25.
        Dim Eval As New TextEval(New Text(MainModel.MainDomain), MainModel.Subject)
        Eval.Parsing("我买了新鲜的红苹果和香蕉。")
        Dim Ranked As New ArrayList
        For Each Count As SubjectCount In Eval.SubjectList
            Ranked.Add(Count.Subject.SubjectName + "=" + Count.Relative.ToString)
        Next
        ' Two subjects found, half each; a child passes half its share, split among its siblings.
        Ranked.Sort(0, 2, StringComparer.Ordinal)
        Assert.Equal(New Object() {"红苹果=0.5", "香蕉=0.5", "苹果=0.25", "水果=0.125"}, Ranked.ToArray)
        ' A text with no known subject leaves the list empty, so results of the earlier parse are
        ' not kept.
        Eval.Parsing("今天天气很好。")
        Assert.Empty(Eval.SubjectList)
    End Sub

    <Fact>
    Public Sub AddChildSavesRootsChildrenAndMembers()
        ' The extra root 03 leaves 02 as the first gap, so the new root takes 02.
        Exec("insert into KnowledgeNode values ('示例', '03', '丙', 'k01', 0, '', 1, '')")
        Load()
        Dim Root As KnowledgeNode = MainModel.Subject.AddChild("饮品", Conc("k06"))
        Assert.Equal("02", Root.Serial)
        ' The root that filled the gap is kept in order, so the next one goes after the others.
        Assert.Equal("04", MainModel.Subject.GetRootSerial())
        Dim RedJuice As New MeanBind(MainModel.MainDomain, Conc("k10"), Conc("k07"))
        ' A child gets its parent's serial, 00 and an index; a member gets the serial, FF and an
        ' index. That gives 020000, 02FF00 and 02FF01.
        Assert.Equal("020000", Root.AddChild("红果汁", True, RedJuice).Serial)
        Assert.Equal("02FF00", Root.AddChild("茶", False, Conc("k12")).Serial)
        Assert.Equal("02FF01", Root.AddChild("果汁", False, Conc("k07")).Serial)
        ' A compound key associates the node with each of its concepts.
        Assert.Equal(New Object() {Node("020000")}, MainModel.Subject.GetAssoc(Conc("k10")).AssocList.ToArray)
        Assert.Equal(New Object() {Node("020000")}, MainModel.Subject.GetAssoc(Conc("k07")).AssocList.ToArray)
        ' Member keys add no association: k12 has no entry, and k07 lists only the child 020000.
        Assert.Null(MainModel.Subject.GetAssoc(Conc("k12")))
        ' The subject list stays in the order that loading searches it in.
        Dim Sorted As ArrayList = MainModel.Subject.SubjectList.Clone
        Sorted.Sort()
        Assert.Equal(Serials(Sorted), Serials(MainModel.Subject.SubjectList))
        ' The bind exists only in memory until it is saved here, which lets the reload rebuild the
        ' key of 020000.
        Assert.True(RedJuice.DBSave(Nothing, True))
        Load()
        Assert.Equal("00 01 02 03", Serials(MainModel.Subject.Root))
        Assert.Equal("020000", Serials(Node("02").Children))
        Assert.Equal("02FF00 02FF01", Serials(Node("02").Member))
        Assert.Equal(RedJuice.ToString, Node("020000").Key.ToString)
        ' A serial that another caller stored first: rolled back, nothing added.
        Exec("insert into KnowledgeNode values ('示例', '04', '丙', 'k01', 0, '', 1, '')")
        Exec("insert into KnowledgeNode values ('示例', '020001', '丁', 'k01', 0, '02', 0, '')")
        Dim Count As Integer = MainModel.Subject.SubjectList.Count
        Assert.Null(MainModel.Subject.AddChild("戊", Conc("k01")))
        Assert.Null(Node("02").AddChild("戊", True, Conc("k01")))
        Assert.Equal("00 01 02 03", Serials(MainModel.Subject.Root))
        Assert.Equal("020000", Serials(Node("02").Children))
        Assert.Equal(Count, MainModel.Subject.SubjectList.Count)
    End Sub

    <Fact>
    Public Sub ChangeRelationMovesASubtreeBetweenChildrenAndMembers()
        ' ChangeRelation writes inside the caller's transaction; Load after Commit rereads the
        ' tree from the database.
        Dim Trans As SqlClient.SqlTransaction = MainModel.MainServer.Database.BeginTransaction
        ' Making 0000000000 a member renames it 000000FF01, the next member index, and its child
        ' 红苹果 is renamed under it. Moving it back restores both serials.
        Assert.True(Node("000000").ChangeRelation(Node("0000000000"), False, Trans))
        Trans.Commit()
        Load()
        Dim Fruit As KnowledgeNode = Node("000000")
        Assert.Equal("0000000001", Serials(Fruit.Children))
        Assert.Equal("000000FF00 000000FF01", Serials(Fruit.Member))
        Assert.Equal("苹果", Node("000000FF01").SubjectName)
        Assert.Same(Fruit, Node("000000FF01").Parent)
        Assert.Same(Node("000000FF01"), Node("000000FF010000").Parent)
        Assert.Equal("红苹果", Node("000000FF010000").SubjectName)
        Trans = MainModel.MainServer.Database.BeginTransaction
        Assert.True(Fruit.ChangeRelation(Node("000000FF01"), True, Trans))
        Trans.Commit()
        Load()
        Assert.Equal("0000000000 0000000001", Serials(Node("000000").Children))
        Assert.Equal("000000FF00", Serials(Node("000000").Member))
        Assert.Same(Node("000000"), Node("0000000000").Parent)
        Assert.Same(Node("0000000000"), Node("00000000000000").Parent)
        ' The moved node takes its parent's serial at once, so the children stay in order.
        Trans = MainModel.MainServer.Database.BeginTransaction
        Assert.True(Node("01").ChangeRelation(Node("01FF00"), True, Trans))
        Trans.Commit()
        ' This is checked without a reload, so the list in memory already holds both children in
        ' serial order.
        Assert.Equal("010000 010001", Serials(Node("01").Children))
    End Sub

    <Fact>
    Public Sub CompoundMeaningsComeBackFromTheDatabase()
        ' The nesting is a logic holding a state, whose object is a bind and whose extra is k10.
        ' One save with Trans stores the inner parts too, as the reload finds the bind by its
        ' text.
        Dim Fresh As New MeanBind(MainModel.MainDomain, Conc("k11"), Conc("k07"))
        Dim State As New MeanState(MainModel.MainDomain, Conc("k06"), Nothing, Fresh, New ArrayList(New Object() {Conc("k10")}))
        Dim Either As New Logic(MainModel.MainDomain, LogicType.Exists, New ArrayList(New Object() {State, Conc("k12")}))
        Dim Trans As SqlClient.SqlTransaction = MainModel.MainServer.Database.BeginTransaction
        Assert.True(Either.DBSave(Trans, True))
        Trans.Commit()
        Load()
        Dim Loaded As Logic = MainModel.MainDomain.GetObject(Variable.GetObjectType(Either), Variable.GetObjectName(Either))
        Assert.Equal(Either.ToString, Loaded.ToString)
        Assert.Equal(LogicType.Exists, Loaded.Operator)
        Dim LoadedState As MeanState = Loaded.Parameter(0)
        ' The empty subject comes back as Nothing, and the inner bind resolves to the domain's
        ' shared instance.
        Assert.Null(LoadedState.Subject)
        Assert.Same(MainModel.MainDomain.GetObject(Variable.ObjectType.MeanBind, Fresh.ToString), LoadedState.ActObject)
        Assert.Same(Conc("k12"), Loaded.Parameter(1))
        Trans = MainModel.MainServer.Database.BeginTransaction
        ' Deleting the logic removes the inner bind as well, but the plain concept k11 remains.
        Assert.True(Loaded.DBDelete(Trans, True))
        Trans.Commit()
        Load()
        Assert.Null(MainModel.MainDomain.GetObject(Variable.ObjectType.Logic, Either.ToString))
        Assert.Null(MainModel.MainDomain.GetObject(Variable.ObjectType.MeanBind, Fresh.ToString))
        Assert.NotNull(Conc("k11"))
    End Sub
End Class
