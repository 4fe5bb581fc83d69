''' <summary>
''' The database server that holds the domains of the concept network, reached through one open
''' connection.
''' </summary>
Public Class Server
    Private _Database As SqlClient.SqlConnection
    Public Sub New(ByVal ConnStr As String)
        _Database = New SqlClient.SqlConnection(ConnStr)
        _Database.Open()
    End Sub
    Public ReadOnly Property Database() As SqlClient.SqlConnection
        Get
            Return _Database
        End Get
    End Property
End Class
