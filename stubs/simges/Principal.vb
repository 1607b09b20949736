' Stand-in for the SIMGES simulation model: reads simges.dat (written by the AQTEscrituraDatos stand-in)
' in the current folder, simulates one pool of stored water month by month from month 10 of the first
' year and writes SIMGES.INFO and tabla.txt (303 deficit per demand, 322 stored volume per reservoir).
Module Principal
    Function Main() As Integer
        Dim ci = CultureInfo.InvariantCulture
        Dim y0, nAnios As Integer
        Dim codEmb As New List(Of Integer), cap As New List(Of Double())
        Dim aport As New List(Of Double())
        Dim codDem As New List(Of Integer), dem As New List(Of Double())
        Dim destToma As New List(Of Integer), pico As New List(Of Double())
        For Each linea In File.ReadAllLines("simges.dat")
            Dim t = linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If t.Length < 2 Then Continue For
            Dim v = t.Skip(1).Select(Function(s) Double.Parse(s, ci)).ToArray()
            Select Case t(0)
                Case "ANIOS" : y0 = CInt(v(0)) : nAnios = CInt(v(1))
                Case "EMBALSE" : codEmb.Add(CInt(v(0))) : cap.Add(v.Skip(1).ToArray())
                Case "APORTACION" : aport.Add(v.Skip(1).ToArray())
                Case "DEMANDA" : codDem.Add(CInt(v(0))) : dem.Add(v.Skip(1).ToArray())
                Case "TOMA" : destToma.Add(CInt(v(1))) : pico.Add(v.Skip(3).ToArray())
            End Select
        Next
        Dim sep = " " & vbTab
        Dim vol As Double = cap.Sum(Function(c) c(9))
        Dim tabla As New Text.StringBuilder
        For t = 0 To 12 * nAnios - 1
            Dim m = (9 + t) Mod 12
            Dim campos As New List(Of String)
            For Each a In aport
                vol += a(t)
            Next
            For d = 0 To codDem.Count - 1
                Dim maxToma As Double = 0
                For k = 0 To destToma.Count - 1
                    If destToma(k) = codDem(d) Then maxToma += pico(k)(m)
                Next
                Dim servido = Math.Min(Math.Min(dem(d)(m), maxToma), vol)
                vol -= servido
                campos.Add((dem(d)(m) - servido).ToString("0.###", ci))
            Next
            Dim capTotal = cap.Sum(Function(c) c(m))
            If vol > capTotal Then vol = capTotal
            For Each c In cap
                campos.Add(If(capTotal > 0, vol * c(m) / capTotal, 0).ToString("0.###", ci))
            Next
            tabla.Append(String.Join(sep, campos) & vbCrLf)
        Next
        File.WriteAllText("tabla.txt", tabla.ToString())
        ' The caller skips the first line inside CODELEMENTOS (series names); element and data codes follow.
        Dim nombres = codDem.Select(Function(c) "Deficit").Concat(codEmb.Select(Function(c) "Volumen"))
        Dim codigos = codDem.Concat(codEmb)
        Dim datos = codDem.Select(Function(c) 303).Concat(codEmb.Select(Function(c) 322))
        File.WriteAllText("SIMGES.INFO", "<CODELEMENTOS>" & vbCrLf & String.Join(sep, nombres) & vbCrLf &
            String.Join(sep, codigos) & vbCrLf & String.Join(sep, datos) & vbCrLf & "</CODELEMENTOS>" & vbCrLf &
            "<NUMEROSERIES>" & codigos.Count() & "</NUMEROSERIES>" & vbCrLf & "<ANIINI>" & y0 & "</ANIINI>" & vbCrLf &
            "<ANIFIN>" & (y0 + nAnios) & "</ANIFIN>" & vbCrLf)
        Return 0
    End Function
End Module
