Imports System.Text.RegularExpressions

Namespace Global.ElnetoShared

    ''' <summary>Shortens a message body for small screens, by the options chosen.</summary>
    Public Class CShrinkText

        Public TakeOutBasicWhiteSpace As Boolean
        Public TakeOutWhiteSpace As Boolean
        Public TakeOutVowels As Boolean
        Public BasicIMTranslationsWanted As Boolean
        Public TakeOutOriginalMessage As Boolean
        Public OriginalMessageMarker As String = ""

        Private Shared ReadOnly m_imTranslations As String(,) = {
            {"you", "u"}, {"are", "r"}, {"for", "4"}, {"to", "2"}, {"please", "pls"},
            {"thanks", "thx"}, {"message", "msg"}, {"tomorrow", "2moro"}, {"before", "b4"}}

        Public Function Execute(ByVal text As String) As String
            ' The quoted original is cut first, from the marker's first occurrence, matched
            ' ignoring case, to the end, so the later steps only shorten the new text.
            If TakeOutOriginalMessage AndAlso OriginalMessageMarker <> "" Then
                Dim markerAt As Integer = text.IndexOf(OriginalMessageMarker, StringComparison.OrdinalIgnoreCase)
                If markerAt >= 0 Then text = text.Substring(0, markerAt)
            End If
            If BasicIMTranslationsWanted Then
                For i = 0 To m_imTranslations.GetUpperBound(0)
                    ' Whole words in any case become the lowercase short forms: "Thanks for You"
                    ' gives "thx 4 u".
                    text = Regex.Replace(text, "\b" & m_imTranslations(i, 0) & "\b", m_imTranslations(i, 1), RegexOptions.IgnoreCase)
                Next
            End If
            If TakeOutVowels Then
                ' A vowel is dropped only after a letter, digit or underscore, so a word's first
                ' vowel stays: "about" gives "abt".
                text = Regex.Replace(text, "(?<=\w)[aeiou]", "", RegexOptions.IgnoreCase)
            End If
            If TakeOutWhiteSpace Then
                text = Regex.Replace(text, "\s+", " ")
            ElseIf TakeOutBasicWhiteSpace Then
                ' Used only when TakeOutWhiteSpace is off: spaces and tabs shrink to one space,
                ' then the blank lines after a break go: "a\r\n\r\n \r\nb" gives "a\r\nb".
                text = Regex.Replace(Regex.Replace(text, "[ \t]+", " "), "(\r?\n)(?:[ \t]*\r?\n)+", "$1")
            End If
            Return text
        End Function

    End Class

End Namespace
