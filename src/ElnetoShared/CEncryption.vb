Namespace Global.ElnetoShared

    ''' <summary>Stored values keep each letter rotated forward by a key within its alphabet.</summary>
    Public Class CEncryption

        ''' <summary>Rotates each letter back by key places; other characters stay.</summary>
        Public Function Decrypt(ByVal text As String, ByVal key As Integer) As String
            Return New String(text.Select(Function(c) Rotate(c, 26 - key Mod 26)).ToArray)
        End Function

        Private Shared Function Rotate(ByVal c As Char, ByVal places As Integer) As Char
            For Each first As Char In {"a"c, "A"c}
                If c >= first AndAlso AscW(c) < AscW(first) + 26 Then Return ChrW(AscW(first) + (AscW(c) - AscW(first) + places) Mod 26)
            Next
            Return c
        End Function

    End Class

End Namespace
