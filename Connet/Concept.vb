''' <summary>
''' A sense of a word. Several concepts may share one word (ConcName); each has a code unique in
''' its domain, and equality and order go by that code.
''' </summary>
Public Class Concept
    Inherits Meaning
    Implements IComparable
    ''' <summary>
    ''' The concept's identity. Equals, CompareTo and both database calls go by it, and
    ''' Variable.GetObjectName gives it as the stored name of a concept part.
    ''' </summary>
    Private _Code As String
    Private _ConcName As String
    Public Sub New(ByVal dm As Domain, ByVal Code As String, ByVal Word As String)
        MyBase.New(dm)
        _Code = Code
        _ConcName = Word
    End Sub
    Public ReadOnly Property ConcName() As String
        Get
            Return _ConcName
        End Get
    End Property
    Friend ReadOnly Property Code() As String
        Get
            Return _Code
        End Get
    End Property
    Friend Overrides Function Show(ByVal WithCode As Boolean) As String
        ' With codes, the word "苹果" and the code "c1" give "苹果[c1]". This is the form ToString
        ' gives, and the form compounds embed in their stored names.
        If WithCode Then Return _ConcName + "[" + _Code + "]"
        Return _ConcName
    End Function
    Friend Overrides Function Parts() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Two concepts are equal when their codes are, whatever their words. Any other object, Nothing
    ''' included, gives False.
    ''' </summary>
    Public Overloads Function Equals(ByVal Obj As Object) As Boolean
        If TypeOf Obj Is Concept Then Return _Code.Equals(CType(Obj, Concept)._Code)
        Return False
    End Function
    Public Function CompareTo(ByVal Obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf Obj Is Concept Then Return _Code.CompareTo(CType(Obj, Concept)._Code)
        Return -1
    End Function
    ''' <summary>
    ''' Inserts the row only if the domain has none with this code, so a second save never changes
    ''' the stored word. All goes unused, since a concept has no parts. A failure is logged and
    ''' gives False instead of throwing.
    ''' </summary>
    Public Overrides Function DBSave(ByVal Trans As SqlClient.SqlTransaction, ByVal All As Boolean) As Boolean
        Try
            _Domain.Command("insert into concept (domain,code,word) select @domain,@code,@word where not exists (select * from concept where domain=@domain and code=@code)", Trans, "@code", _Code, "@word", _ConcName).ExecuteNonQuery()
        Catch ex As Exception
            Domain.LogError("保存概念：" + ToString() + "时出错：" + ex.ToString)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Removes the stored row only. Domain keeps the concept in memory until RemoveConcept is
    ''' called.
    ''' </summary>
    Public Overloads Function DBDelete(ByVal Trans As SqlClient.SqlTransaction) As Boolean
        Try
            _Domain.Command("delete from concept where domain=@domain and code=@code", Trans, "@code", _Code).ExecuteNonQuery()
        Catch ex As Exception
            Domain.LogError("删除概念：" + ToString() + "时出错：" + ex.ToString)
            Return False
        End Try
        Return True
    End Function
End Class
