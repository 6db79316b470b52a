Imports System.Data.SqlClient

''' <summary>
''' One query at a time: Open runs sql as a reader on its own connection, Close ends both.
''' </summary>
Public Class ADO2NET
    Private cn As SqlConnection
    Private rd As SqlDataReader

    Public Sub Open(connect As String, sql As String)
        cn = New SqlConnection(connect)
        cn.Open()
        rd = New SqlCommand(sql, cn).ExecuteReader()
    End Sub

    Public Function Read() As Boolean
        Return rd.Read()
    End Function

    Public Function GetValueI(index As Integer) As Object
        Return rd.GetValue(index)
    End Function

    Public Function GetValueN(name As String) As Object
        Return rd(name)
    End Function

    Public Sub Close()
        rd?.Close()
        cn?.Close()
    End Sub
End Class
