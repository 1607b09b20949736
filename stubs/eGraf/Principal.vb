' Stand-in for the eGraf results viewer: reads the aqtplay.info given as argument and prints its
' CONTENIDO text and the result and simulation title of each series held in TITULOS.
Module Principal
    Function Main(args() As String) As Integer
        Dim info = File.ReadAllText(String.Join(" ", args), Text.Encoding.UTF8)
        Console.WriteLine(Valor(info, "CONTENIDO").Trim())
        Dim lineas = Valor(info, "TITULOS").Trim(New Char() {ChrW(13), ChrW(10)}).Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim resultados = lineas(0).Split(ChrW(9)), simulaciones = lineas(1).Split(ChrW(9))
        For i = 0 To resultados.Length - 1
            If resultados(i) <> "" Then Console.WriteLine(resultados(i) & " / " & simulaciones(i))
        Next
        Return 0
    End Function

    Private Function Valor(texto As String, etiqueta As String) As String
        Dim i = texto.IndexOf("<" & etiqueta & ">") + etiqueta.Length + 2
        Return texto.Substring(i, texto.IndexOf("</" & etiqueta & ">", i) - i)
    End Function
End Module
