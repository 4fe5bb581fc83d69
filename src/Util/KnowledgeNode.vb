' Models one node of a tree of subject words, each tied to a Meaning key, with children (Relation
' True) and members (Relation False) whose hex serials extend the parent's serial by a
' four-character suffix. Nodes write their own rows through SQL commands inside a transaction,
' re-save whole subtrees when serials change, and draw or search themselves recursively in a
' TreeView or ListView. A chain of private functions scores how well a sentence, an ArrayList of
' Phrase items, matches the key: it walks the Meaning structure and advances a shared ByRef Start
' index past each matched phrase. Another chain measures the key's semantic length and registers
' the node under every Concept it contains in MainModel.SubjectSet.
Imports Connet

Namespace Util
''' <summary>
''' Equality and ordering go by Serial alone, so sorting Children or Member puts them in serial
''' order, which the gap searches in GetChildSerial and GetMemberSerial depend on.
''' </summary>
Public Class KnowledgeNode
    Implements IComparable
    Private _Parent As KnowledgeNode
    ''' <summary>
    ''' True means the node sits in its parent's Children list and False means it sits in Member;
    ''' AddChild and ChangeRelation keep this flag and the list in step.
    ''' </summary>
    Private _Relation As Boolean
    Private _Name As String
    Private _Key As Meaning
    Private _Children As New ArrayList
    Private _Member As New ArrayList
    ''' <summary>
    ''' Although typed as Meaning on save, NodeText, Search, IsRelative and AddSubject cast every
    ''' item to Concept, so only Concepts may be stored here.
    ''' </summary>
    Private _Synonym As New ArrayList
    ''' <summary>
    ''' The parent's serial plus a four-hex-digit suffix per level; for example, a parent "0001"
    ''' whose third child slot is free gives the child "00010002".
    ''' </summary>
    Private _Serial As String
    ''' <summary>
    ''' Cached only by the Key setter through SubLen; the constructors assign _Key directly and
    ''' leave this at 0.
    ''' </summary>
    Private _SemLen As Integer

    ''' <summary>
    ''' Created only by the four-argument constructor; after the other constructors it stays
    ''' Nothing.
    ''' </summary>
    Private _Attribute As ArrayList
    Private _KnowledgeTree As KnowledgeTree

    ''' <summary>
    ''' Tolerance used by CompletelyMatch and NoMatch when comparing match degrees, so that 0.9995
    ''' counts as a full match and 0.0004 counts as none.
    ''' </summary>
    Public Const Epslon As Double = 0.001
    Public Shared ShowWithCode As Boolean = True
    Public Sub New(ByVal Name As String, ByVal MeanObj As Meaning)
        _Name = Name
        _Key = MeanObj
    End Sub
    Public Sub New(ByVal Ser As String, ByVal Name As String)
        _Serial = Ser
        _Name = Name
    End Sub
    Public Sub New(ByVal MeanObj As Meaning, ByVal Parent As KnowledgeNode)
        _Key = MeanObj
        _Parent = Parent
    End Sub
    Public Sub New(ByVal ser As String, ByVal Tree As KnowledgeTree, ByVal name As String)
        _Serial = ser
        _Name = name
        _KnowledgeTree = Tree
        _Attribute = New ArrayList
    End Sub
    Public Shared Function CompletelyMatch(ByVal Degree As Double) As Boolean
        Return Math.Abs(Degree - 1) < Epslon
    End Function
    Public Shared Function NoMatch(ByVal Degree As Double) As Boolean
        Return Math.Abs(Degree) < Epslon
    End Function
    Public ReadOnly Property Synonym() As ArrayList
        Get
            Return _Synonym
        End Get
    End Property
    Public ReadOnly Property SemLen() As Integer
        Get
            Return _SemLen
        End Get
    End Property
    Public Property Key() As Meaning
        Get
            Return _Key
        End Get
        Set(ByVal Value As Meaning)
            _Key = Value
            _SemLen = SubLen()
        End Set
    End Property
    Public Property Relation() As Boolean
        Get
            Return _Relation
        End Get
        Set(ByVal Value As Boolean)
            _Relation = Value
        End Set
    End Property
    Public Property SubjectName() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    Public Property Parent() As KnowledgeNode
        Get
            Return _Parent
        End Get
        Set(ByVal Value As KnowledgeNode)
            _Parent = Value
        End Set
    End Property
    Public Property Serial() As String
        Get
            Return _Serial
        End Get
        Set(ByVal Value As String)
            _Serial = Value
        End Set
    End Property
    Public ReadOnly Property Children() As ArrayList
        Get
            Return _Children
        End Get
    End Property
    Public ReadOnly Property Member() As ArrayList
        Get
            Return _Member
        End Get
    End Property
    ''' <summary>
    ''' Requires _Serial to be set on this node, because String.Equals is called on it.
    ''' </summary>
    Public Overloads Function Equals(ByVal Obj As Object) As Boolean
        If TypeOf Obj Is KnowledgeNode Then
            Return _Serial.Equals(CType(Obj, KnowledgeNode)._Serial)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Any argument that is not a node makes this node sort before it.
    ''' </summary>
    Public Function CompareTo(ByVal Obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf Obj Is KnowledgeNode Then
            Return _Serial.CompareTo(CType(Obj, KnowledgeNode)._Serial)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Left-pads the hex form of srl to four digits: 10 gives "A" and then "000A", and 300 gives
    ''' "12C" and then "012C". Values above &amp;HFFFF come back with more than four digits.
    ''' </summary>
    Private Function GetNewSerial(ByVal srl As Integer) As String
        Dim tmpStr As String = Hex(srl)
        Select Case tmpStr.Length - 1
            Case 0
                Return "000" + tmpStr
            Case 1
                Return "00" + tmpStr
            Case 2
                Return "0" + tmpStr
            Case Else
                Return tmpStr
        End Select
    End Function
    ''' <summary>
    ''' Finds the lowest unused child suffix. After sorting, child i should carry suffix i, so the
    ''' first index whose suffix differs is a free slot; suffixes 0000, 0001 and 0003 stop at index
    ''' 2 and return "0002". This assumes the suffixes are distinct and count up from 0.
    ''' </summary>
    Private Function GetChildSerial() As String
        Dim index As Integer
        Dim srl As Integer
        Dim fnd As Boolean = False
        _Children.Sort()
        For index = 0 To _Children.Count - 1
            srl = Integer.Parse(CType(_Children.Item(index), KnowledgeNode).Serial.Substring(CType(_Children.Item(index), KnowledgeNode).Serial.Length - 4), Globalization.NumberStyles.HexNumber)
            If index <> srl Then
                fnd = True
                Exit For
            End If
        Next
        ' With no gap, the next slot follows the last child; three children 0 to 2 give "0003".
        If Not fnd Then index = _Children.Count
        Return GetNewSerial(index)
    End Function
    Private Function GetMemberSerial() As String
        Dim index As Integer
        Dim srl As Integer
        Dim fnd As Boolean = False
        _Member.Sort()
        For index = 0 To _Member.Count - 1
            ' Same gap search as for children, but only the last two hex digits of each member
            ' serial are read: a member's suffix is FF followed by them, so that no member shares
            ' its serial with a child.
            srl = Integer.Parse(CType(_Member.Item(index), KnowledgeNode).Serial.Substring(CType(_Member.Item(index), KnowledgeNode).Serial.Length - 2), Globalization.NumberStyles.HexNumber)
            If index <> srl Then
                fnd = True
                Exit For
            End If
        Next
        If Not fnd Then index = _Member.Count
        ' Adding &HFF00 turns index 5 into "FF05", which keeps member suffixes apart from child
        ' suffixes.
        Return GetNewSerial(&HFF00 + index)
    End Function
    ''' <summary>
    ''' These four tests classify the key by its runtime type and are False when the key is Nothing.
    ''' </summary>
    Public Function IsConcept() As Boolean
        Return TypeOf _Key Is Concept
    End Function
    Public Function IsMeanBind() As Boolean
        Return TypeOf _Key Is MeanBind
    End Function
    Public Function IsMeanState() As Boolean
        Return TypeOf _Key Is MeanState
    End Function
    Public Function IsLogic() As Boolean
        Return TypeOf _Key Is Connet.Logic
    End Function
    ''' <summary>
    ''' Inserts one row for this node inside the caller's transaction. On any exception the error is
    ''' logged and False is returned; rolling back is left to the caller.
    ''' </summary>
    Public Function DBSave(ByVal dm As Domain, ByVal Trans As Data.SqlClient.SqlTransaction) As Boolean
        Dim DBStr As String
        Dim PSerial As String = ""
        ' The relation flag is written into the SQL as "0" when True and "1" when False.
        Dim Rel As String = IIf(_Relation, "0", "1")
        Dim ConcList As String
        Dim DBCmd As Data.SqlClient.SqlCommand
        ConcList = ""
        ' fnd marks the first synonym so that commas only go between items, giving "A,B,C".
        Dim fnd As Boolean = True
        For Each Conc As Meaning In _Synonym
            If fnd Then
                ConcList = Conc.ToString
                fnd = False
            Else
                ConcList += "," + Conc.ToString
            End If
        Next
        If Not _Parent Is Nothing Then
            PSerial = _Parent.Serial
        End If
        ' swtype and relation are concatenated into the SQL text as numbers; every text value goes
        ' in as a parameter, with Nothing replaced by an empty string.
        DBStr = "insert into KnowledgeNode (domain,serial,subjectword,subjectkey,swtype,parentno,relation,synonym) values (@domain,@serial,@subjectword,@subjectkey," + CInt(Variable.GetObjectType(_Key)).ToString + ",@parentno," + Rel + ",@synonym)"
        Try
            DBCmd = New Data.SqlClient.SqlCommand(DBStr, dm.WhichServer.Database, Trans)
            DBCmd.Parameters.AddWithValue("@domain", If(dm.Name, ""))
            DBCmd.Parameters.AddWithValue("@serial", If(_Serial, ""))
            DBCmd.Parameters.AddWithValue("@subjectword", If(_Name, ""))
            DBCmd.Parameters.AddWithValue("@subjectkey", If(Variable.GetObjectName(_Key), ""))
            DBCmd.Parameters.AddWithValue("@parentno", If(PSerial, ""))
            DBCmd.Parameters.AddWithValue("@synonym", If(ConcList, ""))
            DBCmd.ExecuteNonQuery()
        Catch ex As Exception
            Domain.LogError("保存主题词：" + _Key.ToString + "时出错：" + ex.ToString)
            DBSave = False
            Exit Function
        End Try
        DBSave = True
    End Function
    ''' <summary>
    ''' Rewrites the row found by serial and domain with the same values that DBSave builds. A node
    ''' whose serial changes cannot be updated this way, so ReSave deletes the row and saves it
    ''' again.
    ''' </summary>
    Public Function DBUpdate(ByVal dm As Domain, ByVal Trans As Data.SqlClient.SqlTransaction) As Boolean
        Dim DBStr As String
        Dim PSerial As String = ""
        Dim Rel As String = IIf(_Relation, "0", "1")
        Dim ConcList As String
        Dim DBCmd As Data.SqlClient.SqlCommand
        ConcList = ""
        Dim fnd As Boolean = True
        For Each Conc As Meaning In _Synonym
            If fnd Then
                ConcList = Conc.ToString
                fnd = False
            Else
                ConcList += "," + Conc.ToString
            End If
        Next
        If Not _Parent Is Nothing Then
            PSerial = _Parent.Serial
        End If
        DBStr = "update subjectlist set subjectword=@subjectword,subjectkey=@subjectkey,swtype=" + CInt(Variable.GetObjectType(_Key)).ToString + ",parentno=@parentno,relation=" + Rel + ",synonym=@synonym where serial=@serial and domain=@domain"
        Try
            DBCmd = New Data.SqlClient.SqlCommand(DBStr, dm.WhichServer.Database, Trans)
            DBCmd.Parameters.AddWithValue("@subjectword", If(_Name, ""))
            DBCmd.Parameters.AddWithValue("@subjectkey", If(Variable.GetObjectName(_Key), ""))
            DBCmd.Parameters.AddWithValue("@parentno", If(PSerial, ""))
            DBCmd.Parameters.AddWithValue("@synonym", If(ConcList, ""))
            DBCmd.Parameters.AddWithValue("@serial", If(_Serial, ""))
            DBCmd.Parameters.AddWithValue("@domain", If(dm.Name, ""))
            DBCmd.ExecuteNonQuery()
        Catch ex As Exception
            Domain.LogError("更新主题词：" + _Key.ToString + "时出错：" + ex.ToString)
            DBUpdate = False
            Exit Function
        End Try
        DBUpdate = True
    End Function
    ''' <summary>
    ''' Removes the node's row by serial and domain. With IsAll it also deletes the stored form of a
    ''' MeanBind, MeanState or Logic key and returns that call's result; a Concept key is left in
    ''' place and True is returned.
    ''' </summary>
    Public Function DBDelete(ByVal dm As Domain, ByVal IsAll As Boolean, ByVal Trans As Data.SqlClient.SqlTransaction) As Boolean
        Dim DBStr As String
        Dim DBCmd As Data.SqlClient.SqlCommand
        DBStr = "delete from subjectlist " + " where serial=@serial and domain=@domain"
        Try
            DBCmd = New Data.SqlClient.SqlCommand(DBStr, dm.WhichServer.Database, Trans)
            DBCmd.Parameters.AddWithValue("@serial", If(_Serial, ""))
            DBCmd.Parameters.AddWithValue("@domain", If(dm.Name, ""))
            DBCmd.ExecuteNonQuery()
            If IsAll Then
                If TypeOf _Key Is MeanBind Then
                    Return CType(_Key, MeanBind).DBDelete(Trans, True)
                ElseIf TypeOf _Key Is MeanState Then
                    Return CType(_Key, MeanState).DBDelete(Trans, True)
                ElseIf TypeOf _Key Is Connet.Logic Then
                    Return CType(_Key, Connet.Logic).DBDelete(Trans, True)
                End If
            End If
        Catch ex As Exception
            Domain.LogError("删除主题词：" + _Key.ToString + "时出错：" + ex.ToString)
            DBDelete = False
            Exit Function
        End Try
        DBDelete = True
    End Function
    ''' <summary>
    ''' Adds a TreeNode labelled by NodeText with Tag set to this node, so a selected tree item
    ''' leads back to it. Children are drawn blue and members red, and children are added before
    ''' members at each level.
    ''' </summary>
    Public Sub ShowOnNode(ByVal ParentNode As TreeNode, ByVal Tp As Boolean)
        Dim SubTree As TreeNode = ParentNode.Nodes.Add(NodeText)
        SubTree.ForeColor = IIf(Tp, Color.Blue, Color.Red)
        SubTree.Tag = Me
        For Each C As KnowledgeNode In _Children
            C.ShowOnNode(SubTree, True)
        Next
        For Each M As KnowledgeNode In _Member
            M.ShowOnNode(SubTree, False)
        Next
    End Sub
    ''' <summary>
    ''' Takes a serial from the list that Rel selects and saves the new node in its own transaction
    ''' on MainModel.MainServer. Only after a commit is the node added and sorted into Children or
    ''' Member, added to MainModel.Subject.SubjectList and, for non-Concept meanings, associated
    ''' through AssocObject. On failure the transaction is rolled back, Nothing is returned and this
    ''' node's lists stay unchanged.
    ''' </summary>
    Public Function AddChild(ByVal Subj As String, ByVal Rel As Boolean, ByVal Child As Meaning) As KnowledgeNode
        ' IIf evaluates both arguments, so both serial searches run and both lists get sorted even
        ' though only one result is kept.
        Dim NewSerial As String = IIf(Rel, GetChildSerial, GetMemberSerial)
        Dim KnowN As KnowledgeNode
        KnowN = New KnowledgeNode(Subj, Child)
        KnowN.Parent = Me
        ' For example, parent "0001" with Rel True and children 0 and 1 already present gives
        ' "00010002".
        KnowN.Serial = Serial + NewSerial
        KnowN.Relation = Rel
        Dim Trans As Data.SqlClient.SqlTransaction = MainModel.MainServer.Database.BeginTransaction
        If KnowN.DBSave(MainModel.MainDomain, Trans) Then
            Trans.Commit()
            If Rel Then
                _Children.Add(KnowN)
                _Children.Sort()
            Else
                _Member.Add(KnowN)
                _Member.Sort()
            End If
            MainModel.Subject.SubjectList.Add(KnowN)
            MainModel.Subject.SubjectList.Sort()
            If Not TypeOf Child Is Concept Then
                MainModel.Subject.AssocObject(Child, KnowN)
            End If
            Return KnowN
        Else
            Trans.Rollback()
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Moves sn between Children and Member inside the caller's transaction: its old row is
    ''' deleted, it takes a serial from the other list and is saved, and then every direct child and
    ''' member is re-saved so that descendants pick up new prefixes. A False result can come after
    ''' the lists and sn.Serial have already changed.
    ''' </summary>
    Public Function ChangeRelation(ByVal sn As KnowledgeNode, ByVal Rel As Boolean, ByVal Trans As Data.SqlClient.SqlTransaction) As Boolean
        If sn.Relation = Rel Then Return True
        If Not sn.DBDelete(MainModel.Subject.Domain, False, Trans) Then Return False
        sn.Relation = Rel
        If Rel Then
            ' sn leaves one list and gets its new serial before it joins the other, so its stale
            ' serial never takes part in the gap search of the target list.
            _Member.Remove(sn)
            sn.Serial = Serial + GetChildSerial()
            _Children.Add(sn)
            _Children.Sort()
        Else
            _Children.Remove(sn)
            sn.Serial = Serial + GetMemberSerial()
            _Member.Add(sn)
            _Member.Sort()
        End If
        If Not sn.DBSave(MainModel.Subject.Domain, Trans) Then Return False
        ' sn is in one of these lists, so it is deleted and saved once more with the same serial;
        ' its subtree then gets rebuilt under its new serial.
        For Each KN As KnowledgeNode In _Children
            If Not KN.ReSave(Trans) Then Return False
        Next
        For Each KN As KnowledgeNode In _Member
            If Not KN.ReSave(Trans) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Deletes this node's row under the old serial, rebuilds the serial from the parent's current
    ''' one, saves it and recurses, so a whole subtree follows a moved ancestor.
    ''' </summary>
    Public Function ReSave(ByVal Trans As Data.SqlClient.SqlTransaction) As Boolean
        If Not DBDelete(MainModel.Subject.Domain, False, Trans) Then Return False
        If _Parent Is Nothing Then Return True
        ' Keeps the last four characters of the old serial as the node's own suffix and puts the
        ' parent's current serial in front.
        _Serial = _Parent.Serial + _Serial.Substring(_Serial.Length - 4)
        If Not DBSave(MainModel.Subject.Domain, Trans) Then Return False
        For Each KN As KnowledgeNode In _Children
            If Not KN.ReSave(Trans) Then Return False
        Next
        For Each KN As KnowledgeNode In _Member
            If Not KN.ReSave(Trans) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Always advances at least one place, then skips items that are not Phrase objects; with items
    ''' [Phrase, other, Phrase] and Start 0 it stops at 2, and it stops at Count when no Phrase is
    ''' left.
    ''' </summary>
    Private Sub MoveToNextMeaning(ByVal snt As ArrayList, ByRef Start As Integer)
        Start += 1
        While (snt.Count > Start)
            If TypeOf snt(Start) Is Phrase Then Exit Sub
            Start += 1
        End While
    End Sub
    ''' <summary>
    ''' IsSubclassOf excludes Meaning itself; objects that are not derived from Meaning score 0 and
    ''' leave Start unchanged.
    ''' </summary>
    Private Function IsObjectRelative(ByVal snt As ArrayList, ByVal Obj As Object, ByRef Start As Integer) As Double
        If Obj.GetType.IsSubclassOf(GetType(Meaning)) Then
            Return IsMeaningRelative(snt, CType(Obj, Meaning), Start)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns a degree from 0 to 1 and moves Start past whatever it matched. A Concept scores 1
    ''' when the Phrase at Start lists it among its meanings. Any key that is not a Concept,
    ''' MeanBind or MeanState is handled as a Logic. The item at Start is cast to Phrase.
    ''' </summary>
    Private Function IsMeaningRelative(ByVal snt As ArrayList, ByVal mn As Meaning, ByRef Start As Integer) As Double
        If snt.Count <= Start Then Return 0
        If TypeOf mn Is Concept Then
            Dim c As Concept = mn
            Dim tmp As Phrase = snt(Start)
            If tmp.Meaning.Contains(c) Then
                MoveToNextMeaning(snt, Start)
                Return 1
            Else
                Return 0
            End If
        ElseIf TypeOf mn Is MeanBind Then
            Return IsRelativeInMeanBind(snt, mn, Start)
        ElseIf TypeOf mn Is MeanState Then
            Return IsRelativeInMeanState(snt, mn, Start)
        Else
            Return IsRelativeInLogic(snt, mn, Start)
        End If
    End Function
    ''' <summary>
    ''' Averages the bind score and the core score; a matched bind with an unmatched core gives (1 +
    ''' 0) / 2 = 0.5.
    ''' </summary>
    Private Function IsRelativeInMeanBind(ByVal snt As ArrayList, ByVal mb As MeanBind, ByRef Start As Integer) As Double
        If snt.Count = Start Then Return 0
        Dim tmp As Phrase = snt(Start)
        Dim BindInCmp As Double = 0
        Dim CoreInCmp As Double = 0
        If TypeOf mb.Bind Is Concept Then
            If tmp.Meaning.Contains(mb.Bind) Then
                BindInCmp = 1
                MoveToNextMeaning(snt, Start)
            End If
        Else
            BindInCmp = IsObjectRelative(snt, mb.Bind, Start)
        End If
        ' After a matched bind, a following "的" phrase, the particle between a modifier and its
        ' head, is stepped over so that the core is matched against the next word.
        If snt.Count > Start Then
            If Not NoMatch(BindInCmp) Then
                If TypeOf snt(Start) Is Phrase Then
                    Dim sp As Phrase = snt(Start)
                    If sp.Phrase = "的" Then MoveToNextMeaning(snt, Start)
                End If
            End If
        End If
        If snt.Count > Start Then
            CoreInCmp = IsMeaningRelative(snt, mb.Core, Start)
        End If
        Return (BindInCmp + CoreInCmp) / 2
    End Function
    ''' <summary>
    ''' At each position it tries the elements of Arr in order and adds the first non-zero score; it
    ''' stops at the first phrase that nothing matches. The sum is divided by Arr.Count, so two
    ''' states matched once each give 1, one gives 0.5, and repeated matches of one element can push
    ''' the result above 1. An empty Arr gives 0.
    ''' </summary>
    Private Function IsArrayRelative(ByVal snt As ArrayList, ByVal Arr As ArrayList, ByRef Start As Integer) As Double
        Dim Cnt As Double = Arr.Count
        If Cnt = 0 Then Return 0
        Dim InCmp As Double = 0
        While (snt.Count > Start)
            Dim FndPhr As Phrase = snt(Start)
            Dim Fnd As Boolean = False
            For Each Subj As Concept In FndPhr.Meaning
                For Each S As Object In Arr
                    Dim EachInCmp As Double = IsObjectRelative(snt, S, Start)
                    If Not NoMatch(EachInCmp) Then
                        InCmp += EachInCmp
                        Fnd = True
                        Exit For
                    End If
                Next
                If Fnd Then Exit For
            Next
            If Not Fnd Then Exit While
        End While
        Return InCmp / Cnt
    End Function
    ''' <summary>
    ''' Matches in sentence order (subject, states, action, object) and divides by a count of 1 for
    ''' the action, 1 each for subject and object when present, and 1 per state. With subject and
    ''' action matched and two states both matched, the result is (1 + 1 + 1) / (1 + 1 + 2) = 0.75.
    ''' </summary>
    Private Function IsRelativeInMeanState(ByVal snt As ArrayList, ByVal ms As MeanState, ByRef Start As Integer) As Double
        If snt.Count <= Start Then Return 0
        Dim Cnt As Double = 1
        If Not ms.Subject Is Nothing Then Cnt += 1
        If Not ms.ActObject Is Nothing Then Cnt += 1
        Cnt += ms.States.Count
        Dim InCmp As Double = 0
        If Not ms.Subject Is Nothing Then
            InCmp = IsMeaningRelative(snt, ms.Subject, Start)
        End If
        InCmp += IsArrayRelative(snt, ms.States, Start)
        InCmp += IsMeaningRelative(snt, ms.Action, Start)
        If Not ms.ActObject Is Nothing Then
            InCmp += IsMeaningRelative(snt, ms.ActObject, Start)
        End If
        Return InCmp / Cnt
    End Function
    ''' <summary>
    ''' A Logic with no operator scores its first parameter. Exists repeats array matches and keeps
    ''' the highest score until one scores zero. Every other operator adds the array scores until
    ''' one is zero and divides the total by the parameter count.
    ''' </summary>
    Private Function IsRelativeInLogic(ByVal snt As ArrayList, ByVal ml As Connet.Logic, ByRef Start As Integer) As Double
        If snt.Count <= Start Then Return 0
        Select Case ml.Operator
            Case LogicType.Nothing
                If ml.Parameter.Count > 0 Then
                    Return IsObjectRelative(snt, ml.Parameter.Item(0), Start)
                Else
                    Return 0
                End If
            Case LogicType.Exists
                Dim MaxInCmp As Double = 0
                Dim EachInCmp As Double
                While (snt.Count > Start)
                    EachInCmp = IsArrayRelative(snt, ml.Parameter, Start)
                    If EachInCmp > MaxInCmp Then MaxInCmp = EachInCmp
                    If NoMatch(EachInCmp) Then Exit While
                End While
                Return MaxInCmp
            Case Else
                If ml.Parameter.Count = 0 Then Return 0
                Dim Cnt As Double = ml.Parameter.Count
                Dim CmpDeg As Double = 0
                Dim InCmp As Double
                While (snt.Count > Start)
                    InCmp = IsArrayRelative(snt, ml.Parameter, Start)
                    If NoMatch(InCmp) Then Exit While
                    CmpDeg += InCmp
                End While
                Return CmpDeg / Cnt
        End Select
    End Function
    ''' <summary>
    ''' Matches the key from position 0 and sets Len to the number of positions used; with [P, P, P]
    ''' and a two-concept MeanBind matching the first two, Len becomes 2. When the key does not
    ''' match, a synonym equal to one of the first phrase's concepts sets Len to 1 and returns -1, a
    ''' value that lets callers tell synonym hits apart from key matches. snt must hold at least one
    ''' item.
    ''' </summary>
    Public Function IsRelative(ByVal snt As ArrayList, ByRef Len As Integer) As Double
        Dim InCmp As Double = 0
        Dim Start As Integer = 0
        InCmp = IsMeaningRelative(snt, Key, Start)
        If NoMatch(InCmp) Then
            Dim sp As Phrase = snt(0)
            For Each Subj As Concept In sp.Meaning
                For Each S As Concept In _Synonym
                    If Subj.Equals(S) Then
                        [Len] = 1
                        InCmp = 1
                        Return -1
                    End If
                Next
            Next
        Else
            [Len] = Start
        End If
        Return InCmp
    End Function
    ''' <summary>
    ''' With ShowWithCode, serial "0001", name X and synonyms A and B give "0001__X(A,B)"; without
    ''' it the result is "X(A,B)".
    ''' </summary>
    Public Function NodeText() As String
        Dim str As String
        If ShowWithCode Then
            str = _Serial + "__" + _Name
        Else
            str = _Name
        End If
        If _Synonym.Count > 0 Then
            str += "("
            Dim fst As Boolean = True
            For Each C As Concept In _Synonym
                If fst Then
                    fst = False
                    str += C.ConcName
                Else
                    str += "," + C.ConcName
                End If
            Next
            str += ")"
        End If
        Return str
    End Function
    ''' <summary>
    ''' A node matches when its name, or any synonym's ConcName, contains Str (Part True) or equals
    ''' it (Part False). A match adds a row with the name, serial, plain key text and, except at a
    ''' root, the parent's name. The whole subtree is searched whether or not this node matched.
    ''' </summary>
    Public Sub Search(ByVal Str As String, ByVal lstView As ListView, ByVal Part As Boolean)
        Dim Yes As Boolean
        If Part Then
            Yes = (_Name.IndexOf(Str) >= 0)
        Else
            Yes = _Name.Equals(Str)
        End If
        If Not Yes Then
            For Each c As Concept In _Synonym
                If Part Then
                    Yes = (c.ConcName.IndexOf(Str) >= 0)
                Else
                    Yes = c.ConcName.Equals(Str)
                End If
                If Yes Then Exit For
            Next
        End If
        If Yes Then
            Dim lst As ListViewItem
            lst = lstView.Items.Add(_Name)
            lst.Tag = Me
            lst.SubItems.Add(_Serial)
            lst.SubItems.Add(_Key.ShowNoCode)
            If Not _Parent Is Nothing Then
                lst.SubItems.Add(_Parent.SubjectName)
            End If
        End If
        For Each k As KnowledgeNode In _Children
            k.Search(Str, lstView, Part)
        Next
        For Each k As KnowledgeNode In _Member
            k.Search(Str, lstView, Part)
        Next
    End Sub
    ''' <summary>
    ''' Walks the subtree, and for each node whose name is longer than three characters and whose
    ''' key is a single Concept it asks whether to replace that concept with a compound meaning. No
    ''' skips to the children, while Cancel in either prompt stops the whole walk with False, as
    ''' does any failure while deleting, saving or updating.
    ''' </summary>
    Public Function ContentAnanlysis() As Boolean
        If _Name.Length > 3 Then
            If TypeOf _Key Is Concept Then
                Dim Conc As Concept = _Key
                Dim msg As MsgBoxResult = MsgBox("要删除概念：" + Conc.ConcName + "？", MsgBoxStyle.YesNoCancel, "正在分析由概念**" + _Name + "**定义的主题词")
                If msg = MsgBoxResult.Cancel Then Return False
                If msg = MsgBoxResult.Yes Then
                    ' The concept leaves the domain only once the change is committed.
                    Dim Frm As New frmCompound
                    Frm.SubjectText = _Name
                    Select Case Frm.ShowDialog
                        Case DialogResult.OK
                            ' _Key is set directly rather than through Key, so _SemLen is left as
                            ' it was.
                            _Key = Frm.Meaning
                            Dim Trans As SqlClient.SqlTransaction
                            Trans = MainModel.MainServer.Database.BeginTransaction
                            If Not Conc.DBDelete(Trans) Then
                                Trans.Rollback()
                                MsgBox("删除概念出错，详情见日志。")
                                Return False
                            End If
                            If Not TypeOf _Key Is Concept Then
                                If Not _Key.DBSave(Trans, True) Then
                                    Trans.Rollback()
                                    MsgBox("保存语义表达：" + _Key.ShowNoCode + "失败!")
                                    Return False
                                End If
                            End If
                            If DBUpdate(MainModel.MainDomain, Trans) Then
                                Trans.Commit()
                                MainModel.MainDomain.RemoveConcept(Conc)
                            Else
                                Trans.Rollback()
                                MsgBox("更新出错!")
                                Return False
                            End If
                        Case DialogResult.Cancel
                            Return False
                    End Select
                End If
            End If
        End If
        For Each K As KnowledgeNode In _Children
            If Not K.ContentAnanlysis Then Return False
        Next
        For Each K As KnowledgeNode In _Member
            If Not K.ContentAnanlysis Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Only objects derived from Meaning are registered; anything else is ignored.
    ''' </summary>
    Private Sub AddObjSub(ByVal Obj As Object)
        If Obj.GetType.IsSubclassOf(GetType(Meaning)) Then AddMeanSub(CType(Obj, Meaning))
    End Sub
    Private Function ObjLen(ByVal Obj As Object) As Integer
        If Obj.GetType.IsSubclassOf(GetType(Meaning)) Then
            Return MeanLen(CType(Obj, Meaning))
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' A bind and a core that are both Concepts give 1 + 1 = 2.
    ''' </summary>
    Private Function BindLen(ByVal mb As MeanBind) As Integer
        Return ObjLen(mb.Bind) + MeanLen(mb.Core)
    End Function
    ''' <summary>
    ''' The action counts as 1 whatever its structure. A Concept subject, a two-concept MeanBind
    ''' object and one Concept state give 1 + 1 + 2 + 1 = 5.
    ''' </summary>
    Private Function StateLen(ByVal ms As MeanState) As Integer
        Dim Len As Integer = 1
        If Not ms.Subject Is Nothing Then
            Len += MeanLen(ms.Subject)
        End If
        If Not ms.ActObject Is Nothing Then
            Len += MeanLen(ms.ActObject)
        End If
        For Each st As Meaning In ms.States
            Len += MeanLen(st)
        Next
        Return Len
    End Function
    ''' <summary>
    ''' Uses the longest parameter rather than the sum: parameters of lengths 1 and 3 give 3, and no
    ''' parameters give 0.
    ''' </summary>
    Private Function LogicLen(ByVal ml As Connet.Logic) As Integer
        Dim MaxObjLen As Integer = 0
        For Each obj As Object In ml.Parameter
            MaxObjLen = Math.Max(MaxObjLen, ObjLen(obj))
        Next
        Return MaxObjLen
    End Function
    ''' <summary>
    ''' Counts Concept leaves through the nested structure; unknown Meaning types count 0.
    ''' </summary>
    Private Function MeanLen(ByVal mn As Meaning) As Integer
        If TypeOf mn Is Concept Then
            Return 1
        ElseIf TypeOf mn Is MeanBind Then
            Return BindLen(mn)
        ElseIf TypeOf mn Is MeanState Then
            Return StateLen(mn)
        ElseIf TypeOf mn Is Connet.Logic Then
            Return LogicLen(mn)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' With no key the function falls through and returns 0 as a VB default, leaving _SemLen
    ''' unchanged.
    ''' </summary>
    Private Function SubLen() As Integer
        If Not _Key Is Nothing Then
            _SemLen = MeanLen(_Key)
            Return _SemLen
        End If
    End Function
    ''' <summary>
    ''' Each bucket of MainModel.SubjectSet, chosen by GetSubjectLocation of the concept name, holds
    ''' one AssocSubjects entry per concept, and this node is appended to that entry's AssocList. A
    ''' missing bucket or entry is created first. Nothing checks whether the node is already listed,
    ''' so registering twice lists it twice.
    ''' </summary>
    Private Sub AddConcSub(ByVal Conc As Concept)
        Dim Index As Integer = MainModel.GetSubjectLocation(Conc.ConcName)
        Dim Lst As ArrayList = MainModel.SubjectSet(Index)
        Dim Fnd As Boolean
        Dim fndCnt As Integer
        ' Built in advance but only stored when the bucket has no entry for this concept yet.
        Dim assoc As New AssocSubjects(Conc)
        If Lst Is Nothing Then
            Lst = New ArrayList
            MainModel.SubjectSet(Index) = Lst
            assoc.AssocList.Add(Me)
            Lst.Add(assoc)
        Else
            Fnd = False
            fndCnt = -1
            For i As Integer = 0 To Lst.Count - 1
                Dim tas As AssocSubjects = Lst(i)
                If tas.Concept.Equals(Conc) Then
                    fndCnt = i
                    Fnd = True
                    Exit For
                End If
            Next
            If Fnd Then
                Dim tmp As AssocSubjects = Lst(fndCnt)
                tmp.AssocList.Add(Me)
            Else
                assoc.AssocList.Add(Me)
                Lst.Add(assoc)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Dispatches on the meaning's type; anything that is not a Concept, MeanBind or MeanState is
    ''' handled as a Logic.
    ''' </summary>
    Private Sub AddMeanSub(ByVal mn As Meaning)
        If TypeOf mn Is Concept Then
            AddConcSub(mn)
        ElseIf TypeOf mn Is MeanBind Then
            AddMeanBindSub(mn)
        ElseIf TypeOf mn Is MeanState Then
            AddMeanStateSub(mn)
        Else
            AddMeanLogicSub(mn)
        End If
    End Sub
    Private Sub AddMeanStateSub(ByVal ms As MeanState)
        AddMeanSub(ms.Action)
        Dim obj As Object
        If Not ms.Subject Is Nothing Then AddMeanSub(ms.Subject)
        If Not ms.ActObject Is Nothing Then AddMeanSub(ms.ActObject)
        For Each obj In ms.States
            AddObjSub(obj)
        Next
    End Sub
    Private Sub AddMeanLogicSub(ByVal ml As Connet.Logic)
        For Each obj As Object In ml.Parameter
            AddObjSub(obj)
        Next
    End Sub
    Private Sub AddMeanBindSub(ByVal mb As MeanBind)
        AddObjSub(mb.Bind)
        AddMeanSub(mb.Core)
    End Sub
    ''' <summary>
    ''' Registers the node under every Concept inside its key and under each synonym, so that a
    ''' lookup by concept name reaches it; it should run once per node.
    ''' </summary>
    Public Sub AddSubject()
        If Not _Key Is Nothing Then
            AddMeanSub(_Key)
        End If
        For Each conc As Concept In _Synonym
            AddConcSub(conc)
        Next
    End Sub
End Class
End Namespace
