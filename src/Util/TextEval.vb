Imports Connet

Namespace Util
Public Class TextEval
    Private _Text As Text
    Private _SubTree As KnowledgeTree                        '使用的知识树
    ''' <summary>
    ''' The entries must follow SubjectCount's own ordering while sentences are scanned, because
    ''' BinarySearch depends on it. Parsing later re-sorts them by relevance and clears them at the
    ''' start of the next call.
    ''' </summary>
    Private _SubjectList As New ArrayList  '文本语义结构找到的的主题列表
    ''' <summary>
    ''' Counts matches, not their strength, and is the divisor that turns summed match values into
    ''' weights.
    ''' </summary>
    Private _TotalMeaning As Integer                        '出现的概念的总次数
    Public Sub New(ByVal txt As Text, ByVal st As KnowledgeTree)
        _Text = txt
        _SubTree = st
    End Sub
    Public ReadOnly Property SubjectList() As ArrayList
        Get
            Return _SubjectList
        End Get
    End Property
    Public ReadOnly Property KnowledgeTree() As KnowledgeTree
        Get
            Return _SubTree
        End Get
    End Property
    ''' <summary>
    ''' Linear scan by Equals that returns Nothing when no entry matches sn.
    ''' </summary>
    Private Function FindSubjectBase(ByVal sn As KnowledgeNode) As SubjectCount
        For Each sc As SubjectCount In _SubjectList
            If sc.Subject.Equals(sn) Then
                Return sc
            End If
        Next
        Return Nothing
    End Function
    '分析判定主题
    Public Sub Parsing(ByVal Str As String)
        ' Both the counter and the list grow across sentences, so they are reset before each new
        ' text.
        _TotalMeaning = 0 '要小心。
        _Text.Parsing(Str)
        ' Clearing also restores an empty list that BinarySearch can work on, since the previous
        ' call left it in relevance order.
        _SubjectList.Clear()
        For Each para As Paragraph In _Text.Member()
            CheckParaSubject(para)
        Next
        ' Only matches add entries, so a zero total means the list is empty.
        If _TotalMeaning = 0 Then
            Exit Sub
        End If
        '计算权重
        For Each sc As SubjectCount In _SubjectList
            ' Base now holds match strength per match. For example, a subject matched twice with
            ' value 1 out of 4 matches overall ends with 2 / 4 = 0.5.
            sc.Base /= _TotalMeaning
        Next
        '计算贡献，计算贡献的次数小于主题的数目，所以有可能提升部分主题的重要性，更新该主题在截获主题集中的位置

        Dim sbc As SubjectCount
        '先按照字符串的长度排序，增强过程产生的新的主题词不会改变该数组的排列次序，较长
        '的字符串代表更细小的概念，代表的概念更重要
        SortByLen()
        Dim tsc As SubjectCount
        Dim c As Single
        ' Parents with no entry of their own collect credit here, so a parent credited by several
        ' children gets one entry, looked up by Serial.
        Dim contributedParents As New ArrayList
        Dim numchi As Integer
        For i As Integer = 0 To _SubjectList.Count - 1
            sbc = _SubjectList(i)
            If sbc.Subject.Parent IsNot Nothing Then
                ' Relation chooses whether siblings are counted from the parent's Children or from
                ' its Member.
                If sbc.Subject.Relation Then
                    numchi = sbc.Subject.Parent.Children.Count
                Else
                    numchi = sbc.Subject.Parent.Member.Count
                End If
                ' A child passes half its share, split among its siblings, to its parent. Example:
                ' Base 0.6 with 3 siblings gives 0.1. Only Base is used, so credit never moves
                ' past one level.
                c = sbc.Base / numchi / 2
                tsc = FindSubjectCount(_SubjectList, sbc.Subject.Parent)
                If tsc Is Nothing Then
                    tsc = FindSubjectCount(contributedParents, sbc.Subject.Parent)
                    If tsc Is Nothing Then
                        tsc = New SubjectCount(sbc.Subject.Parent)
                        ' Naive = False marks an entry that no sentence matched directly.
                        tsc.Naive = False
                        tsc.Contributed = c
                        contributedParents.Add(tsc)
                    Else
                        tsc.Contributed += c
                    End If
                Else
                    tsc.Contributed += c
                End If
            End If
        Next
        ' Parents found only through contribution are appended after the loop, so they pass
        ' nothing on to their own parents.
        For Each sc As SubjectCount In contributedParents
            _SubjectList.Add(sc)
        Next
        '计算相关性
        For Each sc As SubjectCount In _SubjectList
            ' Relevance adds direct weight and credit from children, for example 0.3 + 0.1 = 0.4.
            sc.Relative = sc.Base + sc.Contributed
        Next
        '按照相关性排序，
        SortByRelative()
    End Sub
    ''' <summary>
    ''' Linear scan that returns Nothing when no entry's subject has the same Serial.
    ''' </summary>
    Private Function FindSubjectCount(ByVal Arr As ArrayList, ByVal sc As KnowledgeNode) As SubjectCount
        For Each sbc As SubjectCount In Arr
            ' Matches by Serial, unlike FindSubjectBase, which uses Equals.
            If sbc.Subject.Serial = sc.Serial Then
                Return sbc
            End If
        Next
        Return Nothing
    End Function

    Private Sub CheckParaSubject(ByVal Para As Paragraph)
        For Each sg As SentGroup In Para.Member
            CheckSentGroupSubject(sg)
        Next
    End Sub
    ''' <summary>
    ''' Recurses through nested groups. Every member that is not a SentGroup is treated as a
    ''' Sentence.
    ''' </summary>
    Private Sub CheckSentGroupSubject(ByVal sg As SentGroup)
        Dim o As Object
        For Each o In sg.Member
            If TypeOf o Is SentGroup Then
                CheckSentGroupSubject(o)
            Else
                CheckSentenceSubject(o)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds a list with one concept per phrase and skips members that are not phrases. A phrase
    ''' without meanings fails at Meaning(0).
    ''' </summary>
    Private Function GetConcList(ByVal snt As Sentence) As ArrayList
        Dim alist As New ArrayList
        Dim o As Object
        For Each o In snt.Member
            If TypeOf o Is Phrase Then
                ' Takes only the first meaning of each phrase.
                alist.Add(CType(o, Phrase).Meaning(0))
            End If
        Next
        Return alist
    End Function
    '检查句子中包含的主题
    Private Sub CheckSentenceSubject(ByVal snt As Sentence)
        Dim probe As New SubjectCount
        ' The clone keeps snt.Member intact while elements are removed.
        Dim sentlist As ArrayList = snt.Member.Clone '拷贝语句成份到缓冲主题表中
        Dim subv As Double = 0
        Dim hReadLen As Integer
        Dim conc As Concept
        Dim matchedLen As Integer
        Dim matchSubject As KnowledgeNode
        Dim sc As SubjectCount
        Dim pos As Integer
        Dim lci As Integer
        Dim phr As Phrase
        hReadLen = 1
        matchSubject = Nothing
        Do While sentlist.Count > 0
            If TypeOf sentlist(0) Is Phrase Then
                phr = CType(sentlist(0), Phrase)
                matchSubject = Nothing
                ' These are reset for each head phrase, so no result carries over from the
                ' previous one.
                hReadLen = 0
                subv = 0 '最初的起引导作用的主题词
                For Each conc In phr.Meaning
                    Dim assocs As AssocSubjects = MainModel.GetSubject(conc)
                    If Not (assocs Is Nothing) Then
                        For Each sn As KnowledgeNode In assocs.AssocList

                            matchedLen = 0 '记录第一条关联语义的最大长度
                            Dim eva As Double
                            ' matchedLen is set to 0 before each call and read afterwards as the
                            ' number of elements this node covered.
                            eva = sn.IsRelative(sentlist, matchedLen)

                            If KnowledgeNode.CompletelyMatch(eva) Then
                                subv = eva
                                hReadLen = matchedLen
                                matchSubject = sn
                                Exit For
                            ElseIf KnowledgeNode.NoMatch(eva) Then
                                'noop
                            Else
                                ' Because the comparison is strict, the earlier node keeps a tie.
                                If eva > subv Then
                                    subv = eva
                                    matchSubject = sn
                                    hReadLen = matchedLen
                                End If
                            End If
                        Next
                    End If
                    ' A complete match also skips the phrase's remaining meanings.
                    If KnowledgeNode.CompletelyMatch(subv) Then
                        Exit For
                    End If
                Next
                '对于任何一个Phrase，如果没有找到与之关联的主体，删除它
                If matchSubject Is Nothing Then
                    If sentlist.Count > 0 Then
                        sentlist.RemoveAt(0)
                    End If
                Else

                    probe.Subject = matchSubject
                    ' probe is one SubjectCount reused for every lookup. Only its Subject changes.
                    pos = _SubjectList.BinarySearch(probe)
                    If pos >= 0 Then
                        sc = _SubjectList(pos)
                        sc.Base += subv
                    Else
                        pos = Not (pos)
                        sc = New SubjectCount(matchSubject)
                        sc.Base = subv
                        _SubjectList.Insert(pos, sc)
                    End If


                    ' Removes the matched elements from the front, at most as many as remain. For
                    ' example, hReadLen 3 with 2 elements left removes 2.
                    For lci = 1 To hReadLen
                        If sentlist.Count > 0 Then
                            sentlist.RemoveAt(0)
                        End If
                    Next
                    '概念计算可以同名计数，可以对每一个概念进行单独的分析
                    _TotalMeaning += 1
                End If
            Else
                ' Elements that are not phrases cannot start a match, so they are discarded.
                sentlist.RemoveAt(0)
            End If
        Loop
    End Sub
    '对分析后得到的主题截获集合排序
    Public Sub SortByLen()
        ' ArrayList.Sort is not stable, so entries with equal keys may change places.
        _SubjectList.Sort(New SortedbyLength)
    End Sub
    Public Sub SortByRelative()
        _SubjectList.Sort(New SortedbyRelative)
    End Sub
    Private Class SortedbyLength
        Implements IComparer
        '按路径从长到短排序
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim a As SubjectCount = x
            Dim b As SubjectCount = y
            ' Longest serial first. Equal lengths have no fixed order.
            Return b.Subject.Serial.Length.CompareTo(a.Subject.Serial.Length)
        End Function

    End Class
    Private Class SortedbyRelative
        Implements IComparer
        '按相关性大小排序
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim a As SubjectCount = x
            Dim b As SubjectCount = y
            ' Highest relevance first.
            Return b.Relative.CompareTo(a.Relative)
        End Function

    End Class

End Class
End Namespace
