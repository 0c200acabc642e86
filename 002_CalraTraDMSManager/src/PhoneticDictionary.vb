''' <summary>
''' Spoken forms of words, read from PhoneticDictionary.txt in the program's folder: one
''' "Word=Spoken form" a line.
''' </summary>
Public Class PhoneticDictionary
    Private m_Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        Dim DictionaryFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PhoneticDictionary.txt")
        For Each Line As String In IO.File.ReadAllLines(DictionaryFile)
            Dim Parts() As String = Line.Split("="c)
            If Parts.Length = 2 Then m_Words(Parts(0).Trim) = Parts(1).Trim
        Next
    End Sub

    ''' <summary>Name with each word that the dictionary lists replaced by its spoken form.</summary>
    Public Function GetPhonetics(ByVal Name As String) As String
        Dim Words() As String = Name.Split(" "c)
        For I As Integer = 0 To Words.Length - 1
            If m_Words.ContainsKey(Words(I)) Then Words(I) = m_Words(Words(I))
        Next
        Return String.Join(" ", Words)
    End Function
End Class
