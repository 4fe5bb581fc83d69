''' <summary>
''' The matching rules of KnowledgeNode.IsRelative and the gap search of GetRootSerial, on concepts
''' and phrases made by hand: no database.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' Shared concepts made with no domain, so nothing here reaches a database; every test reuses
    ''' the same instances.
    ''' </summary>
    Private Shared Red As New Concept(Nothing, "c1", "红")
    Private Shared Apple As New Concept(Nothing, "c2", "苹果")
    Private Shared Banana As New Concept(Nothing, "c3", "香蕉")
    Private Shared He As New Concept(Nothing, "c4", "他")
    Private Shared Slowly As New Concept(Nothing, "c5", "慢慢")
    Private Shared Drink As New Concept(Nothing, "c6", "喝")
    Private Shared Juice As New Concept(Nothing, "c7", "果汁")

    ''' <summary>
    ''' A sentence of concepts: a string is punctuation, "的" a phrase with no meaning.
    ''' </summary>
    Private Shared Function Snt(ByVal ParamArray Parts() As Object) As ArrayList
        ' A concept becomes a phrase named after it whose meaning list holds just that concept.
        ' Any other string stays bare, as punctuation.
        Dim Lst As New ArrayList
        For Each P As Object In Parts
            If TypeOf P Is Concept Then
                Lst.Add(New Phrase(CType(P, Concept).ConcName, New ArrayList(New Object() {P})))
            ElseIf P = "的" Then
                Lst.Add(New Phrase("的", New ArrayList))
            Else
                Lst.Add(P)
            End If
        Next
        Return Lst
    End Function
    ''' <summary>
    ''' Wraps Key in a throwaway node and returns its score; Len gets what IsRelative writes back,
    ''' the count of sentence items the match spans.
    ''' </summary>
    Private Shared Function Relative(ByVal Key As Meaning, ByVal Sentence As ArrayList, Optional ByRef Len As Integer = 0) As Double
        Return New KnowledgeNode("主题", Key).IsRelative(Sentence, Len)
    End Function

    <Fact>
    Public Sub MeanBindMatchesAcrossDeAndPunctuation()
        Dim Key As New MeanBind(Nothing, Red, Apple)
        Dim Len As Integer
        ' Red 的 Apple scores 1.0 over three items, with 的 between the parts. Red followed by
        ' Banana matches one part of two, which gives 0.5.
        Assert.Equal(1.0, Relative(Key, Snt(Red, "的", Apple, Banana), Len))
        Assert.Equal(3, Len)
        Assert.Equal(1.0, Relative(Key, Snt(Red, "，", Apple), Len))
        Assert.Equal(0.5, Relative(Key, Snt(Red, Banana)))
    End Sub

    <Fact>
    Public Sub MeanStateMatchesPartsInOrder()
        Dim Key As New MeanState(Nothing, Drink, He, Juice, New ArrayList(New Object() {Slowly}))
        Dim Len As Integer
        ' He, Slowly, Drink and Juice fill all four parts in order, giving 1.0 over four items.
        ' Drink He Juice scores 0.25.
        Assert.Equal(1.0, Relative(Key, Snt(He, Slowly, Drink, Juice), Len))
        Assert.Equal(4, Len)
        Assert.Equal(0.25, Relative(Key, Snt(Drink, He, Juice)))
    End Sub

    <Fact>
    Public Sub LogicScoresByItsOperator()
        Dim Both As New ArrayList(New Object() {Red, Apple})
        ' Exists scores 1.0 with both parameters present in either order and 0.5 with one of two.
        ' And scores 0.5 and Nothing 0.0 on the same pair.
        Assert.Equal(1.0, Relative(New Logic(Nothing, LogicType.Exists, Both), Snt(Apple, Red)))
        Assert.Equal(0.5, Relative(New Logic(Nothing, LogicType.Exists, Both), Snt(Apple, Banana)))
        Assert.Equal(0.5, Relative(New Logic(Nothing, LogicType.And, Both), Snt(Red, Apple)))
        Assert.Equal(0.0, Relative(New Logic(Nothing, LogicType.Nothing, Both), Snt(Apple, Red)))
    End Sub

    <Fact>
    Public Sub NoMatchUnlessASynonymStartsTheSentence()
        Dim Node As New KnowledgeNode("苹果", Apple)
        Dim Len As Integer
        ' With no synonym heading the sentence the score is 0.0. Once Banana is a synonym, it
        ' matches at item 0, reported as -1.0 with Len 1.
        Assert.Equal(0.0, Node.IsRelative(Snt(Banana, Apple), Len))
        Node.Synonym.Add(Banana)
        Assert.Equal(-1.0, Node.IsRelative(Snt(Banana, Apple), Len))
        Assert.Equal(1, Len)
    End Sub

    <Fact>
    Public Sub GetRootSerialFindsTheFirstGap()
        ' An empty tree yields 00. With 00, 01 and 03 the first free serial is 02; once 02 is
        ' inserted in place, the next is 04, past the last root.
        Dim Tree As New KnowledgeTree(Nothing)
        Assert.Equal("00", Tree.GetRootSerial())
        For Each S As String In {"00", "01", "03"}
            Tree.Root.Add(New KnowledgeNode(S, "根"))
        Next
        Assert.Equal("02", Tree.GetRootSerial())
        Tree.Root.Insert(2, New KnowledgeNode("02", "根"))
        Assert.Equal("04", Tree.GetRootSerial())
    End Sub

    <Fact>
    Public Sub AssocObjectReachesEveryConceptOfACompound()
        Dim Tree As New KnowledgeTree(Nothing)
        Dim Node As New KnowledgeNode("0000", "主题")
        Dim Either As New Logic(Nothing, LogicType.Exists, New ArrayList(New Object() {Juice, New MeanBind(Nothing, Red, Apple)}))
        ' AssocObject reaches the act Drink, the concepts inside Either, including both halves of
        ' the bind, and the extra Slowly. The subject Nothing is passed over.
        Tree.AssocObject(New MeanState(Nothing, Drink, Nothing, Either, New ArrayList(New Object() {Slowly})), Node)
        ' Red was already reached through the bind, yet its list still holds Node once.
        Tree.AddAssoc(Red, Node)
        For Each C As Concept In {Drink, Juice, Red, Apple, Slowly}
            Assert.Equal(New Object() {Node}, Tree.GetAssoc(C).AssocList.ToArray)
        Next
        Assert.Null(Tree.GetAssoc(He))
        ' Contains finds a newly made AssocSubjects for Red, so entries compare by their concept.
        Assert.True(Tree.AssocSubjectList.Contains(New AssocSubjects(Red)))
    End Sub
End Class
