' Declares shared state for the Transferencias class, including SQL connections, a command, a
' transaction, readers, tables and string cost fields; the constructor creates the helpers,
' tables, command and both connections.
Imports System.Data.SqlClient

Partial Public Class Transferencias
    Dim funcion As New Funcion.Funcion
    Dim ser As BD.ABD
    Dim sqlc As SqlConnection
    Dim sqlc2 As SqlConnection
    Dim auditoria As SentAuditoria.Auditoria
    Dim cmd As SqlCommand
    Dim myTrans As SqlTransaction
    Dim sql As String


    Dim dtCodigo As DataTable
    Dim dtDescripcion As DataTable

    Dim dt As DataTable
    Dim dr As SqlDataReader
    Dim dr2 As SqlDataReader
    Dim da As SqlDataAdapter

    Dim costo_promedio As String
    Dim cantidad As String
    Dim costo As String
    Dim poriva As String
    Dim ultimocosto As String

    ''' <summary>
    ''' Connections get no connection string here, and the transaction, readers, adapter and string
    ''' fields remain Nothing.
    ''' </summary>
    Sub New()

        auditoria = New SentAuditoria.Auditoria
        ser = New BD.ABD
        dtCodigo = New DataTable("CODIGO")
        dtDescripcion = New DataTable("DESCRIPCION")
        dt = New DataTable
        cmd = New SqlCommand
        sqlc = New SqlConnection
        sqlc2 = New SqlConnection
    End Sub

End Class
