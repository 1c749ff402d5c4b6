' Holds one INI section as an ordered list of key-value pairs, with key lookups that ignore case
' under the current culture. Set updates the first match or appends a new pair, so keys stay
' unique as long as they are added only through Set. GetValue, KeyExists and RemoveKey each stop
' at the first match.
Namespace Ini

    Public Class IniKeyValue

        Public Key As String
        Public Value As String

        Public Sub New(Key As String, Value As String)
            Me.Key = Key
            Me.Value = Value
        End Sub

    End Class

    Public Class IniSection

        Public Section As String
        ''' <summary>
        ''' Holds IniKeyValue items in insertion order. The list is public, so entries added to it
        ''' directly are not checked for duplicate keys the way Set checks them.
        ''' </summary>
        Public KeyValueList As ArrayList

        Public Sub New(Section As String)
            Me.Section = Section
            KeyValueList = New ArrayList
        End Sub

        Public Sub [Set](Key As String, Value As String)
            For Each kv As IniKeyValue In KeyValueList
                If kv.Key.Equals(Key, StringComparison.CurrentCultureIgnoreCase) Then
                    kv.Value = Value
                    Return
                End If
            Next
            KeyValueList.Add(New IniKeyValue(Key, Value))
        End Sub

        Public Function GetValue(Key As String) As String
            For Each kv As IniKeyValue In KeyValueList
                If kv.Key.Equals(Key, StringComparison.CurrentCultureIgnoreCase) Then
                    Return kv.Value
                End If
            Next
            ' A missing key and an empty value both return ""; KeyExists tells them apart.
            Return ""
        End Function

        Public Function KeyExists(Key As String) As Boolean
            For Each kv As IniKeyValue In KeyValueList
                If kv.Key.Equals(Key, StringComparison.CurrentCultureIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Public Function RemoveKey(Key As String) As Boolean
            For Each kv As IniKeyValue In KeyValueList
                If kv.Key.Equals(Key, StringComparison.CurrentCultureIgnoreCase) Then
                    ' Returning right after Remove ends the loop before the changed list is
                    ' enumerated again, which would throw.
                    KeyValueList.Remove(kv)
                    Return True
                End If
            Next
            Return False
        End Function

        Public Sub Clear()
            KeyValueList.Clear()
        End Sub

        Public Sub ReadKeys(ByRef Keys As List(Of String))
            ' The caller's list is cleared and refilled in section order; the list object itself
            ' is not replaced.
            Keys.Clear()
            For Each kv As IniKeyValue In KeyValueList
                Keys.Add(kv.Key)
            Next
        End Sub

        Public Sub ReadValues(ByRef Values As List(Of String))
            Values.Clear()
            For Each kv As IniKeyValue In KeyValueList
                Values.Add(kv.Value)
            Next
        End Sub

    End Class

End Namespace
