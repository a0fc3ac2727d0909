''' <summary>
''' The script editor of Form1 (RTB). It also splits script lines into tokens for
''' ReinitTransferLists.
''' </summary>
Public Class ScriptRichTextBox
    Inherits RichTextBox

    ''' <summary>
    ''' Cuts from the comment mark ' to the end of the line, and trims.
    ''' </summary>
    Friend Sub RemoveComments(ByRef s As String)
        Dim i As Integer = s.IndexOf("'"c)
        If i >= 0 Then s = s.Substring(0, i)
        s = s.Trim
    End Sub

    ''' <summary>
    ''' Lower-case tokens split on spaces. A double-quoted part is one token, without its quotes:
    ''' baudrates "1m 500k 115200" gives two tokens.
    ''' </summary>
    Friend Function Tokenize(ByVal line As String) As String()
        Dim s As String = ReplaceMultipleSpacesAndTabAndTrim(line).ToLower
        RemoveComments(s)
        Dim tokens As New List(Of String)
        Dim parts() As String = s.Split(""""c)
        For i As Integer = 0 To parts.Length - 1
            If i Mod 2 = 1 Then
                tokens.Add(parts(i).Trim)
            Else
                For Each t As String In parts(i).Split(" "c)
                    If t <> "" Then tokens.Add(t)
                Next
            End If
        Next
        Return tokens.ToArray
    End Function

End Class
