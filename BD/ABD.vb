Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Opens and closes the connections of the data layer. The connection string is the calling
''' program's setting "Conexion" (connectionStrings of its .config file).
''' </summary>
Public Class ABD

    ''' <summary>
    ''' Gives the connection the program's connection string when it has none, and opens it unless
    ''' it is open already, so a connection left open for a reader is used as it is.
    ''' </summary>
    Public Sub Abrir(ByVal conexion As SqlConnection)
        If conexion.ConnectionString = "" Then
            conexion.ConnectionString = ConfigurationManager.ConnectionStrings("Conexion").ConnectionString
        End If
        If conexion.State <> ConnectionState.Open Then
            conexion.Open()
        End If
    End Sub

    Public Sub Cerrar(ByVal conexion As SqlConnection)
        conexion.Close()
    End Sub

End Class
