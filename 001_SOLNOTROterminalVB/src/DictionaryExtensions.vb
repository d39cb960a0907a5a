''' <summary>
''' .NET Framework 4.8 の Dictionary にない TryAdd を補います
''' </summary>
Module DictionaryExtensions
    ''' <summary>
    ''' キーがないときだけ追加します
    ''' </summary>
    ''' <returns>追加したときTrue</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function TryAdd(Of TKey, TValue)(dic As Dictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
        If dic.ContainsKey(key) Then
            Return False
        End If
        dic.Add(key, value)
        Return True
    End Function
End Module
