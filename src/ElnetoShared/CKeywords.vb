Namespace Global.ElnetoShared

    ''' <summary>A list of phrases kept in one delimited string.</summary>
    Public Class CKeywords

        ''' <summary>
        ''' Splitting happens when KeywordList is set, so a different delimiter must be set first.
        ''' </summary>
        Public KeywordListDelimiter As String = ","
        Private m_phrases As String() = {}

        Public WriteOnly Property KeywordList As String
            Set(ByVal value As String)
                ' Empty pieces are kept and each piece is trimmed: "a, b,,c" gives a, b, an empty
                ' phrase and c; an empty list gives one empty phrase.
                m_phrases = value.Split({KeywordListDelimiter}, StringSplitOptions.None).Select(Function(p) p.Trim).ToArray
            End Set
        End Property

        Public ReadOnly Property PhraseCount As Integer
            Get
                Return m_phrases.Length
            End Get
        End Property

        ''' <summary>The phrase at a 1-based index.</summary>
        Public Function PhraseItem(ByVal index As Integer) As String
            ' Valid indexes run from 1 to PhraseCount; any other index throws.
            Return m_phrases(index - 1)
        End Function

    End Class

End Namespace
