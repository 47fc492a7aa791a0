Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class Traduzioni

#Region " Variables "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Both the key and the language are lowercased first, so "EN" reads the same entries as "en".
    ''' The lines of tabella are read in order, and the first non-empty translation found is
    ''' returned.
    ''' </summary>
    Public Shared Function Traduci(ByVal valore As String, ByVal lingua As String) As String
        Dim chiave As String = valore.ToLower()
        Dim lng As String = lingua.ToLower()

        ' For "en" this is (en)="([^"]*)", which takes Cancel out of en="Cancel". Group 2 is the
        ' text between the quotes and cannot itself contain a quote.
        Dim pattern As String = "(" & Regex.Escape(lng) & ")=""([^""]*)"""

        Using reader As StringReader = New StringReader(tabella)
            While reader.Peek() <> -1
                Dim line As String = reader.ReadLine()
                Dim risultato As Match = Regex.Match(line, pattern)
                ' The key is found anywhere in the line as a case-sensitive substring. Keys in
                ' tabella must therefore be written in lower case to be found.
                If (line.Contains(chiave) AndAlso risultato.Success) Then
                    If risultato.Groups(1).Value = lng Then
                        Dim trad As String = risultato.Groups(2).Value
                        ' Empty translations are skipped so that a later line can still supply
                        ' one.
                        If trad <> String.Empty Then
                            Return trad
                        End If
                    End If
                End If
            End While
        End Using

        ' An unknown key, or one with only empty texts for this language, gives an empty string
        ' rather than Nothing.
        Return String.Empty
    End Function

#End Region

End Class
