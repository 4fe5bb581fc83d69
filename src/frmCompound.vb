Imports Connet
Imports FuntionalWords.Util
''' <summary>
''' Asks for the words of the compound meaning that takes the place of a subject's concept, with
''' spaces between them. The first word binds to the meaning of the rest, each word standing for its
''' first concept in MainModel.MainDomain: "大 红 苹果" gives MeanBind(大, MeanBind(红, 苹果)).
''' </summary>
Public Class frmCompound
    Inherits Form
    Private lblSubject As New Label
    Private txtWords As New TextBox
    Private WithEvents btnOK As New Button
    Private btnCancel As New Button
    Private _Meaning As Meaning

    Public Sub New()
        Text = "定义复合语义"
        lblSubject.SetBounds(12, 12, 300, 20)
        txtWords.SetBounds(12, 40, 300, 20)
        btnOK.SetBounds(156, 72, 75, 25)
        btnOK.Text = "确定"
        btnCancel.SetBounds(237, 72, 75, 25)
        btnCancel.Text = "取消"
        btnCancel.DialogResult = DialogResult.Cancel
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(324, 109)
        Controls.AddRange(New Control() {lblSubject, txtWords, btnOK, btnCancel})
    End Sub
    Public Property SubjectText() As String
        Get
            Return lblSubject.Text
        End Get
        Set(ByVal Value As String)
            lblSubject.Text = Value
        End Set
    End Property
    Public ReadOnly Property Meaning() As Meaning
        Get
            Return _Meaning
        End Get
    End Property
    ''' <summary>
    ''' Fewer than two words, or a word the domain lacks, keeps the dialog open.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim Words() As String = txtWords.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If Words.Length < 2 Then
            MsgBox("请输入至少两个词，以空格分开。")
            Exit Sub
        End If
        Dim Mean As Meaning = Nothing
        For i As Integer = Words.Length - 1 To 0 Step -1
            Dim Conc As ArrayList = MainModel.MainDomain.GetConcepts(Words(i))
            If Conc.Count = 0 Then
                MsgBox("领域中没有词：" + Words(i))
                Exit Sub
            End If
            If Mean Is Nothing Then
                Mean = Conc(0)
            Else
                Mean = New MeanBind(MainModel.MainDomain, Conc(0), Mean)
            End If
        Next
        _Meaning = Mean
        DialogResult = DialogResult.OK
    End Sub
End Class
