Namespace Tools
    ''' <summary>
    ''' Plain queries on the project database, the SQLite file that AQTData also opens.
    ''' </summary>
    Public Class EditorBDA
        Private ReadOnly _archivo As String
        Private _conexion As Mono.Data.Sqlite.SqliteConnection

        Public Sub New(archivo As String, escenario As Integer)
            _archivo = archivo
            EscenarioProy = escenario
        End Sub

        Public Property EscenarioProy As Integer

        ''' <summary>
        ''' The version of the project database, 1 or more; below 1 for any other file.
        ''' </summary>
        Public Function CompruebaVersion() As Integer
            Try
                AbrirBDA()
                Using cmd As New Mono.Data.Sqlite.SqliteCommand("PRAGMA user_version", _conexion)
                    Return CInt(cmd.ExecuteScalar())
                End Using
            Catch ex As Exception
                Return 0
            Finally
                CerrarBDA()
            End Try
        End Function

        Public Sub AbrirBDA()
            _conexion = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & _archivo)
            _conexion.Open()
        End Sub

        ''' <summary>
        ''' Runs sql on the open database; with cerrar True the database is closed afterwards.
        ''' </summary>
        Public Function dtConsultaBD(sql As String, cerrar As Boolean) As DataTable
            Dim dt As New DataTable()
            Using da As New Mono.Data.Sqlite.SqliteDataAdapter(sql, _conexion)
                da.Fill(dt)
            End Using
            If cerrar Then CerrarBDA()
            Return dt
        End Function

        Public Sub CerrarBDA()
            If _conexion IsNot Nothing Then _conexion.Close()
        End Sub
    End Class
End Namespace
