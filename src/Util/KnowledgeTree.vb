' Holds one in-memory knowledge tree: root nodes in _Root, every loaded node in _SubjectList in
' sorted order for binary search, and a sorted list of concept-to-node associations. LoadTree
' reads the KnowTree header rows and calls LoadNode for each tree; LoadNode and DBLoad turn
' knownode rows into nodes, attach each one to its parent by serial, and finish with SortbyLen
' over the shared MainModel.SubjectSet. AddChild creates a new root under a free two-hex-digit
' serial and saves it in a transaction. AssocObject takes a meaning structure apart recursively
' and records each Concept against a node through AddAssoc.
Imports Connet
Namespace Util
Public Class KnowledgeTree
    Private _SubjectList As New ArrayList '主题词列表：ArrayList
    Private _Root As New ArrayList   '词义树列表：ArrayList
    ''' <summary>
    ''' Supplies the connection and the GetObject lookup used by the loaders; AddChild saves through
    ''' MainModel instead.
    ''' </summary>
    Private _Domain As Domain
    Private _AssocSubjectList As New ArrayList  '与之关联的各个概念的集合
    ''' <summary>
    ''' The header fields from here to _TreeComment hold the last KnowTree row LoadTree read, since
    ''' each row overwrites them.
    ''' </summary>
    Private _TreeName As String
    Private _TreeDomain As String
    Private _CoreTree As Boolean
    Private _TreeScript As String
    Private _TreeCreator As String
    Private _CreateTime As DateTime
    Private _UpdateTime As DateTime
    Private _TreeComment As String

    Public Sub New(ByVal dm As Domain)
        _Domain = dm
    End Sub
    Public ReadOnly Property SubjectList() As ArrayList
        Get
            Return _SubjectList
        End Get
    End Property
    Public ReadOnly Property Domain() As Domain
        Get
            Return _Domain
        End Get
    End Property
    Public ReadOnly Property AssocSubjectList() As ArrayList
        Get
            Return _AssocSubjectList
        End Get
    End Property
    Public ReadOnly Property Root() As ArrayList
        Get
            Return _Root
        End Get
    End Property
    Public Function GetRootSerial() As String
        ' Finds the lowest free root serial by scanning _Root in list order for the first index
        ' whose node's last two serial characters, read as hex, differ from that index; with no
        ' gap it takes the count, so an empty _Root gives "00". This relies on _Root being in
        ' serial order, which AddChild restores by sorting.
        Dim k As Integer
        Dim hasgap As Boolean = False
        Dim index As Integer
        For i As Integer = 0 To _Root.Count - 1
            Dim sn As KnowledgeNode = _Root(i)
            ' Example: roots ending 00, 01, 03 give k = 0, 1, 3, so the loop stops at i = 2 and
            ' the result is "02". A serial shorter than two characters or with non-hex digits
            ' makes this line throw.
            k = Integer.Parse(sn.Serial.Substring(sn.Serial.Length - 2), Globalization.NumberStyles.HexNumber)
            If i <> k Then
                index = i
                hasgap = True
                Exit For
            End If
        Next
        If hasgap = False Then
            index = _Root.Count
        End If
        Dim str As String = Hex(index)
        ' Hex gives uppercase digits without padding, so 10 becomes "A" and is padded to "0A";
        ' from 256 on the result has three or more characters and is returned unpadded.
        If str.Length = 1 Then
            str = "0" & str
        End If
        Return str
    End Function
    Public Function AddChild(ByVal Subj As String, ByVal Child As Meaning) As KnowledgeNode
        Dim NewSerial As String
        NewSerial = GetRootSerial()
        Dim cld As New KnowledgeNode(Subj, Child)
        cld.Serial = NewSerial
        Dim trans As SqlClient.SqlTransaction
        ' The transaction is opened on MainModel.MainServer.Database and the save targets
        ' MainModel.MainDomain, not this tree's _Domain.
        trans = MainModel.MainServer.Database.BeginTransaction
        ' The node joins _Root and _SubjectList, both kept sorted by serial, only after the commit.
        ' A failed save is rolled back and returns Nothing, and both lists stay unchanged.
        If (cld.DBSave(MainModel.MainDomain, trans)) Then
            trans.Commit()
            _Root.Add(cld)
            _Root.Sort()
            _SubjectList.Add(cld)
            _SubjectList.Sort()
            Return cld
        Else
            trans.Rollback()
            Return Nothing
        End If
    End Function
    Public Function DBLoadNode() As Boolean
        '参照Knowtree装载树的参数
        Return True
    End Function
    Public Function DBLoad() As Boolean
        ' Reads every knownode row whatever its tree. Columns are read by position: 1 and 2 build
        ' the node, 3 and the 16-bit rank in 4 resolve its Key, 5 is the parent serial and 6 a
        ' flag inverted into Relation.
        Dim cmdstr As String = "select * from knownode "
        Dim cmd As New SqlClient.SqlCommand(cmdstr, _Domain.WhichServer.Database)
        Dim reader As SqlClient.SqlDataReader
        Dim pos As Integer
        Try
            ' A failed query shows the error and returns False before any list is touched.
            reader = cmd.ExecuteReader()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Return False
        End Try
        Dim knowNode As KnowledgeNode
        Dim snode As KnowledgeNode
        Dim parNode As KnowledgeNode
        Dim str As String
        Dim temSbj As KnowledgeNode
        Dim konreln As String
        Dim irank As Integer
        ' One probe node reused for every parent lookup; only its Serial changes between searches.
        temSbj = New KnowledgeNode("100", "test")
        Do While reader.Read
            str = reader.GetString(1).Trim
            'bug,装入的时候如何处理同名的问题,概念主体已经确定了，下面只需要确定概念本身所设定连接的内容，带来的问题是，词义树的装载是否对同形词处理的问题，如果装载过程改变了同形同名词的次序，将会影响判别关联的语义。
            snode = New KnowledgeNode(str, reader.GetString(2).Trim)
            ' BinarySearch needs _SubjectList sorted; inserting at the complement of a miss keeps
            ' it so, e.g. a result of -3 means insert at index 2.
            pos = _SubjectList.BinarySearch(snode)
            If pos >= 0 Then
                ' A match is reused rather than replaced, so children already attached to it, as
                ' to a placeholder added for an earlier row's parent, are kept; only its
                ' SubjectName is refreshed.
                knowNode = SubjectList(pos)
                knowNode.SubjectName = snode.SubjectName
            Else
                pos = Not (pos)
                knowNode = snode
                _SubjectList.Insert(pos, snode)
            End If
            '-------------------
            konreln = reader.GetString(3).Trim
            irank = reader.GetInt16(4)
            knowNode.Key = _Domain.GetObject(irank, konreln)

            ' A missing meaning only raises a message box; the node is still linked and loading
            ' continues.
            If knowNode.Key Is Nothing Then
                MsgBox("主题词：" & knowNode.SubjectName & "没有定义语义!请装载结束后迅速定义，否则系统可能不稳定。")
            End If
            konreln = reader.GetString(5).Trim
            ' An empty parent serial makes the node a root; otherwise it goes under the node found
            ' by that serial.
            If konreln.Length > 0 Then
                temSbj.Serial = konreln
                pos = SubjectList.BinarySearch(temSbj)
                If pos >= 0 Then
                    parNode = SubjectList(pos)
                Else
                    ' When no node has that serial yet, a placeholder is inserted at its sorted
                    ' position so later lookups by the same serial find it.
                    parNode = New KnowledgeNode(konreln, "tmp")
                    pos = Not (pos)
                    SubjectList.Insert(pos, parNode)
                End If
                '最终返回一个KnowledgeNode
                knowNode.Parent = parNode
                ' Column 6 true gives Relation False and puts the node in the parent's Member
                ' list; false puts it in Children.
                knowNode.Relation = Not (reader.GetBoolean(6))
                If knowNode.Relation Then
                    parNode.Children.Add(knowNode)
                Else
                    parNode.Member.Add(knowNode)
                End If
            Else
                _Root.Add(knowNode)
            End If
            knowNode.AddSubject()
        Loop
        reader.Close()
        ' Runs once after the reader closes, over MainModel.SubjectSet rather than this tree's own
        ' lists.
        SortbyLen()
        Return True
    End Function
    Public Function LoadNode(ByVal knowTreeName As String) As Boolean
        ' Same row handling as DBLoad, limited to one tree's rows; the lists aren't cleared first,
        ' so nodes from successive calls accumulate in _SubjectList and _Root.
        Dim cmdstr As String = "select * from knownode where treename = @treename"
        Dim cmd As New SqlClient.SqlCommand(cmdstr, _Domain.WhichServer.Database)
        cmd.Parameters.AddWithValue("@treename", knowTreeName)
        Dim reader As SqlClient.SqlDataReader
        Dim pos As Integer
        Try
            reader = cmd.ExecuteReader()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Return False
        End Try
        Dim knowNode As KnowledgeNode
        Dim snode As KnowledgeNode
        Dim parNode As KnowledgeNode
        Dim str As String
        Dim temSbj As KnowledgeNode
        Dim konreln As String
        Dim irank As Integer
        temSbj = New KnowledgeNode("100", "test")
        Do While reader.Read
            str = reader.GetString(1).Trim

            snode = New KnowledgeNode(str, reader.GetString(2).Trim)

            pos = _SubjectList.BinarySearch(snode)

            If pos >= 0 Then
                knowNode = SubjectList(pos)
                knowNode.SubjectName = snode.SubjectName
            Else
                pos = Not (pos)
                knowNode = snode
                _SubjectList.Insert(pos, snode)
            End If
            konreln = reader.GetString(3).Trim
            irank = reader.GetInt16(4)

            knowNode.Key = _Domain.GetObject(irank, konreln)

            If knowNode.Key Is Nothing Then
                MsgBox("主题词：" & knowNode.SubjectName & "没有定义语义!请装载结束后迅速定义，否则系统可能不稳定。")
            End If
            konreln = reader.GetString(5).Trim
            If konreln.Length > 0 Then
                temSbj.Serial = konreln
                pos = SubjectList.BinarySearch(temSbj)
                If pos >= 0 Then
                    parNode = SubjectList(pos)
                Else
                    parNode = New KnowledgeNode(konreln, "tmp")
                    pos = Not (pos)
                    SubjectList.Insert(pos, parNode)
                End If
                '最终返回一个KnowledgeNode
                knowNode.Parent = parNode
                knowNode.Relation = Not (reader.GetBoolean(6))

                If knowNode.Relation Then
                    parNode.Children.Add(knowNode)
                Else
                    parNode.Member.Add(knowNode)
                End If
            Else
                _Root.Add(knowNode)
            End If
            knowNode.AddSubject()
        Loop
        reader.Close()
        SortbyLen()
        Return True
    End Function
    Public Function LoadTree() As Boolean
        Dim cmdstr As String = "select * from KnowTree"
        ' Reads every KnowTree row into a DataTable, then for each row stores its header fields
        ' and loads that tree's nodes.
        Dim adapter As New SqlClient.SqlDataAdapter(cmdstr, _Domain.WhichServer.Database)
        Dim tbl As New DataTable()
        adapter.Fill(tbl)
        For d As Integer = 0 To tbl.Rows.Count - 1
            _TreeName = tbl.Rows(d)("treename")
            _TreeDomain = tbl.Rows(d)("domain")
            _CoreTree = tbl.Rows(d)("coretree")
            _TreeScript = tbl.Rows(d)("treescript")
            _TreeCreator = tbl.Rows(d)("creator")
            _CreateTime = tbl.Rows(d)("createtime")
            _UpdateTime = tbl.Rows(d)("updatetime")
            _TreeComment = tbl.Rows(d)("comment")
            ' The first tree that fails stops the loop with False; trees before it stay loaded.
            If Not LoadNode(_TreeName) Then
                Return False
            End If
        Next
        Return True
    End Function
    '按从长到短的次序对每个具有多个概念的主题集合进行排序
    Private Sub SortbyLen()
        Dim SubjectSort As New SubjectSortbyLength
        Dim alist As ArrayList
        Dim dalist As AssocSubjects
        ' Walks MainModel.SubjectSet slots 0 through 3755, skipping Nothing; each slot holds
        ' AssocSubjects whose AssocList is reordered by SubjectSortbyLength.
        For i As Integer = 0 To 3755
            alist = MainModel.SubjectSet(i)
            If Not (alist Is Nothing) Then
                For Each dalist In alist
                    dalist.AssocList.Sort(SubjectSort)
                Next
            End If
        Next
    End Sub
    '关联概念
    Public Sub AddAssoc(ByVal Conc As Concept, ByVal sn As KnowledgeNode)
        Dim asc As New AssocSubjects(Conc)
        ' Keeps one entry per concept in sorted order: an existing entry is reused, a new one is
        ' inserted at the complement of the miss (on an empty list -1 gives index 0), and sn is
        ' appended only if that entry doesn't already hold it.
        Dim pos As Integer = _AssocSubjectList.BinarySearch(asc)
        If pos >= 0 Then
            asc = _AssocSubjectList(pos)
            If asc.AssocList.Contains(sn) Then
                Exit Sub
            End If
        Else
            _AssocSubjectList.Insert(Not (pos), asc)
        End If
        asc.AssocList.Add(sn)
    End Sub
    Public Function GetAssoc(ByVal Conc As Concept) As AssocSubjects
        Dim asc As New AssocSubjects(Conc)
        ' Same probe search as AddAssoc; Nothing means the concept has no associated nodes.
        Dim pos As Integer = _AssocSubjectList.BinarySearch(asc)
        If pos < 0 Then
            Return Nothing
        End If
        Return _AssocSubjectList(pos)
    End Function
    '关联主题
    Public Sub AssocObject(ByVal Obj As Object, ByVal sn As KnowledgeNode)
        ' Only Concepts are recorded; MeanBind, MeanState and Logic are taken apart recursively
        ' until Concepts are reached, while Nothing and other types are ignored.
        If Obj Is Nothing Then
            Exit Sub
        ElseIf TypeOf Obj Is Concept Then
            AddAssoc(Obj, sn)
        ElseIf TypeOf Obj Is MeanBind Then
            AssocMeanBind(Obj, sn)
        ElseIf TypeOf Obj Is MeanState Then
            AssocMeanState(Obj, sn)
        ElseIf TypeOf Obj Is Logic Then
            AssocLogic(Obj, sn)
        End If
    End Sub
    Public Sub AssocMeanBind(ByVal mb As MeanBind, ByVal sn As KnowledgeNode)
        AssocObject(mb.Bind, sn)
        AssocObject(mb.Core, sn)
    End Sub
    Public Sub AssocMeanState(ByVal ms As MeanState, ByVal sn As KnowledgeNode)
        AssocObject(ms.Action, sn)
        AssocObject(ms.Subject, sn)
        AssocObject(ms.ActObject, sn)
        For Each o As Object In ms.States
            AssocObject(o, sn)
        Next
    End Sub
    Public Sub AssocLogic(ByVal lg As Logic, ByVal sn As KnowledgeNode)
        For Each o As Object In lg.Parameter
            AssocObject(o, sn)
        Next
    End Sub
    '检索包含长字符串的主题词
    Public Sub Search(ByVal Str As String, ByVal lstView As ListView, ByVal Part As Boolean)
        ' Only root nodes are visited here; any descent into children is left to
        ' KnowledgeNode.Search, which gets the text, ListView and Part flag unchanged.
        For Each sn As KnowledgeNode In _Root
            sn.Search(Str, lstView, Part)
        Next

    End Sub
End Class
End Namespace
