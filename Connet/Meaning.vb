''' <summary>
''' A meaning of the concept network: a concept, or a compound built of other meanings. ToString
''' is its coded form, unique for what it means; ShowNoCode is the same with words only.
''' </summary>
Public MustInherit Class Meaning
    Protected _Domain As Domain
    Protected Sub New(ByVal dm As Domain)
        _Domain = dm
    End Sub
    Friend MustOverride Function Show(ByVal WithCode As Boolean) As String
    ''' <summary>
    ''' The parts of a compound in their stored order.
    ''' </summary>
    Friend MustOverride Function Parts() As ArrayList
    Public Overrides Function ToString() As String
        Return Show(True)
    End Function
    Public Function ShowNoCode() As String
        Return Show(False)
    End Function
    Friend Shared Function ShowPart(ByVal Obj As Object, ByVal WithCode As Boolean) As String
        If Obj Is Nothing Then Return ""
        If TypeOf Obj Is Meaning Then Return CType(Obj, Meaning).Show(WithCode)
        Return Obj.ToString
    End Function
    Friend Shared Function ShowList(ByVal Lst As ArrayList, ByVal WithCode As Boolean) As String
        Dim Str As New ArrayList
        For Each Obj As Object In Lst
            Str.Add(ShowPart(Obj, WithCode))
        Next
        Return String.Join(",", CType(Str.ToArray(GetType(String)), String()))
    End Function
    ''' <summary>
    ''' Stores a compound as one row a part, under its name; a row already stored stays. All saves
    ''' the meanings among its parts too.
    ''' </summary>
    Public Overridable Function DBSave(ByVal Trans As SqlClient.SqlTransaction, ByVal All As Boolean) As Boolean
        Dim P As ArrayList = Parts()
        Try
            For Seq As Integer = 0 To P.Count - 1
                Dim PartType As Integer = -1
                Dim PartName As String = ""
                If P(Seq) Is Nothing Then
                    PartType = -2
                ElseIf TypeOf P(Seq) Is Meaning Then
                    PartType = Variable.GetObjectType(P(Seq))
                    PartName = Variable.GetObjectName(P(Seq))
                    If All AndAlso Not CType(P(Seq), Meaning).DBSave(Trans, True) Then Return False
                Else
                    PartName = P(Seq).ToString
                End If
                _Domain.Command("insert into meaning (domain,name,swtype,seq,parttype,partname) select @domain,@name,@swtype,@seq,@parttype,@partname where not exists (select * from meaning where domain=@domain and name=@name and seq=@seq)", Trans,
                    "@name", ToString, "@swtype", CInt(Variable.GetObjectType(Me)), "@seq", Seq, "@parttype", PartType, "@partname", PartName).ExecuteNonQuery()
            Next
        Catch ex As Exception
            Domain.LogError("保存语义：" + ToString() + "时出错：" + ex.ToString)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Deletes a stored compound; All deletes the compounds among its parts too, but no concept.
    ''' </summary>
    Public Function DBDelete(ByVal Trans As SqlClient.SqlTransaction, ByVal All As Boolean) As Boolean
        Try
            _Domain.Command("delete from meaning where domain=@domain and name=@name", Trans, "@name", ToString).ExecuteNonQuery()
            If All Then
                For Each Part As Object In Parts()
                    If TypeOf Part Is Meaning AndAlso Not TypeOf Part Is Concept Then
                        If Not CType(Part, Meaning).DBDelete(Trans, True) Then Return False
                    End If
                Next
            End If
        Catch ex As Exception
            Domain.LogError("删除语义：" + ToString() + "时出错：" + ex.ToString)
            Return False
        End Try
        Return True
    End Function
End Class
