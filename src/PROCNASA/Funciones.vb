Namespace PROCNASA
    Public Module Funciones
        ''' <summary>The folder with its closing separator, ready for a file name.</summary>
        Public Function mod_path_(ByVal path As String) As String
            If path.EndsWith(IO.Path.DirectorySeparatorChar) Then Return path
            Return path & IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>The password as PASET stores it: each character mixed with its place, in four hex digits.</summary>
        Public Function Codifica_(ByVal texto As String) As String
            Dim result As New Text.StringBuilder
            For i As Integer = 0 To Len(texto) - 1
                result.Append(Hex(AscW(texto(i)) Xor (i * 7 + 13)).PadLeft(4, "0"c))
            Next
            Return result.ToString
        End Function

        ''' <summary>The password back from PASET.</summary>
        Public Function Decodifica_(ByVal texto As String) As String
            Dim result As New Text.StringBuilder
            For i As Integer = 0 To Len(texto) \ 4 - 1
                result.Append(ChrW(Convert.ToInt32(texto.Substring(i * 4, 4), 16) Xor (i * 7 + 13)))
            Next
            Return result.ToString
        End Function
    End Module
End Namespace
