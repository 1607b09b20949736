' Stand-in for the exTopo scheme drawing program: reads <Comandos><ArchivoProy>..</ArchivoProy><Escenario>..</Escenario>..
' from its argument and writes a small AQT_Esquema.svg naming the project file and scenario in the current folder.
Module Principal
    Function Main(args() As String) As Integer
        Dim cmd = String.Join(" ", args)
        Dim texto = "Proyecto: " & Path.GetFileName(Valor(cmd, "ArchivoProy")) & " - Escenario " & Valor(cmd, "Escenario")
        File.WriteAllText("AQT_Esquema.svg", "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
            "<svg xmlns=""http://www.w3.org/2000/svg"" width=""400"" height=""60"" viewBox=""0 0 400 60"">" &
            "<rect x=""1"" y=""1"" width=""398"" height=""58"" fill=""white"" stroke=""black""/>" &
            "<text x=""10"" y=""35"" font-size=""14"">" & Security.SecurityElement.Escape(texto) & "</text></svg>" & vbCrLf)
        Return 0
    End Function

    Private Function Valor(cmd As String, etiqueta As String) As String
        Dim i = cmd.IndexOf("<" & etiqueta & ">")
        If i < 0 Then Return ""
        i += etiqueta.Length + 2
        Return cmd.Substring(i, cmd.IndexOf("</" & etiqueta & ">", i) - i)
    End Function
End Module
