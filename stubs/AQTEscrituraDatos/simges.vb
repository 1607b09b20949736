' Stand-in for the AQTEscrituraDatos writer of the SIMGES model: reads one scenario of the .bda (SQLite)
' and writes simges.dat and costos.dat into the current folder for the simges.exe stand-in.
' simges.dat lines (values with '.', separated by spaces, monthly values in calendar months 1..12):
'   ANIOS y0 nAnios | EMBALSE cod cap1..cap12 | APORTACION cod v1..v(12*nAnios) from month 10 of y0
'   DEMANDA cod tot1..tot12 | TOMA cod demanda gtDotAnual pico1..pico12
Public Class simges
    Public Function EscribeSimges(rutaBda As String, escenario As Integer) As String
        Try
            Using cn As New SqliteConnection("Data Source=" & rutaBda)
                cn.Open()
                If Filas(cn, "SELECT 1 FROM Escenario WHERE CodEscenario=@p0", escenario).Count = 0 Then
                    Return "No existe el escenario " & escenario
                End If
                Dim ini = Filas(cn, "SELECT MIN(Annio), (SELECT MIN(n) FROM (SELECT COUNT(*) AS n FROM TAuxMensualHistor " &
                    "WHERE CodEscenario=@p0 AND TipoDato=202 GROUP BY CodElemento)) / 12 FROM TAuxMensualHistor " &
                    "WHERE CodEscenario=@p0 AND TipoDato=202", escenario)(0)
                If IsDBNull(ini(0)) Then Return "El escenario " & escenario & " no tiene series de aportaciones"
                Dim nAnios = CInt(ini(1))
                Dim sb As New Text.StringBuilder
                sb.AppendLine("ANIOS " & CInt(ini(0)) & " " & nAnios)
                For Each el In Filas(cn, "SELECT CodElemento, CodTipoElem, NudoDestino FROM TAuxEscElem WHERE CodEscenario=@p0 " &
                                     "AND CodTipoElem IN (12, 20, 30, 40) ORDER BY CodTipoElem, CodElemento", escenario)
                    Dim cod = CInt(el(0))
                    Select Case CInt(el(1))
                        Case 12 : sb.AppendLine("EMBALSE " & cod & Mensual(cn, escenario, cod, 120))
                        Case 30 : sb.AppendLine("DEMANDA " & cod & Mensual(cn, escenario, cod, 214))
                        Case 20
                            Dim v = Filas(cn, "SELECT Valor FROM TAuxMensualHistor WHERE CodEscenario=@p0 AND CodElemento=@p1 " &
                                          "AND TipoDato=202 ORDER BY Annio, Mes LIMIT @p2", escenario, cod, 12 * nAnios)
                            sb.AppendLine("APORTACION " & cod & String.Concat(v.Select(Function(f) " " & Num(f(0)))))
                        Case 40
                            Dim gt = Filas(cn, "SELECT gtDotAnual FROM TomaDemanda WHERE CodEscenario=@p0 AND CodElemento=@p1", escenario, cod)
                            sb.AppendLine("TOMA " & cod & " " & CInt(el(2)) & " " & If(gt.Count = 0, "0", Num(gt(0)(0))) &
                                          Mensual(cn, escenario, cod, 210))
                    End Select
                Next
                File.WriteAllText("simges.dat", sb.ToString())
                File.WriteAllText("costos.dat", "COSTOS" & vbCrLf & "0")
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The body is empty and the class does not implement IDisposable. Calling this releases
    ''' nothing, and a Using block over an instance does not compile.
    ''' </summary>
    Public Sub Dispose()
    End Sub

    Private Shared Function Num(v As Object) As String
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Mensual(cn As SqliteConnection, esc As Integer, cod As Integer, tipo As Integer) As String
        Dim m(11) As Object
        For Each f In Filas(cn, "SELECT Mes, Valor FROM TAuxMensualMedio WHERE CodEscenario=@p0 AND CodElemento=@p1 AND TipoDato=@p2", esc, cod, tipo)
            m(CInt(f(0)) - 1) = f(1)
        Next
        Return String.Concat(m.Select(Function(v) " " & If(v Is Nothing, "0", Num(v))))
    End Function

    Private Shared Function Filas(cn As SqliteConnection, sql As String, ParamArray p() As Object) As List(Of Object())
        Dim res As New List(Of Object())
        Using cmd As New SqliteCommand(sql, cn)
            For i = 0 To p.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, p(i))
            Next
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim f(rd.FieldCount - 1) As Object
                    rd.GetValues(f)
                    res.Add(f)
                End While
            End Using
        End Using
        Return res
    End Function
End Class
