Namespace Tools
    ''' <summary>
    ''' Reads tagged text (the command line, PlayDatos commands, SIMGES.INFO, aqtplay.info). Not an
    ''' XML parser: values are the raw text between the tags, line ends included.
    ''' </summary>
    Public Class LectorComandos
        Private _texto As String = String.Empty

        ''' <summary>
        ''' False when the text holds no element, as an empty command line.
        ''' </summary>
        Public Function Lee(texto As String) As Boolean
            _texto = If(texto, String.Empty)
            Return Text.RegularExpressions.Regex.IsMatch(_texto, "<(\w+)>[\s\S]*</\1>")
        End Function

        Public Function LeeArchivo(archivo As String) As Boolean
            If Not IO.File.Exists(archivo) Then Return False
            Return Lee(IO.File.ReadAllText(archivo))
        End Function

        ''' <summary>
        ''' The text between the n-th (from 0) opening tag and the closing tag that follows it, or
        ''' "False" when there is none.
        ''' </summary>
        Public Function DameValor(etiqueta As String, n As Integer) As String
            Dim inicio As Integer = -1
            For i As Integer = 0 To n
                inicio = _texto.IndexOf("<" & etiqueta & ">", inicio + 1, StringComparison.Ordinal)
                If inicio < 0 Then Return "False"
            Next
            inicio += etiqueta.Length + 2
            Dim fin As Integer = _texto.IndexOf("</" & etiqueta & ">", inicio, StringComparison.Ordinal)
            If fin < 0 Then Return "False"
            Return _texto.Substring(inicio, fin - inicio)
        End Function

        ''' <summary>
        ''' The value as a whole number; 0 when it is missing or not a number.
        ''' </summary>
        Public Function DameValorI(etiqueta As String, n As Integer) As Integer
            Return CInt(Val(DameValor(etiqueta, n)))
        End Function

        Public Function DameNumeroNodos(etiqueta As String) As Integer
            Return Text.RegularExpressions.Regex.Matches(_texto, Text.RegularExpressions.Regex.Escape("<" & etiqueta & ">")).Count
        End Function
    End Class
End Namespace
