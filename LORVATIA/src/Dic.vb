''' <summary>
''' Wraps a string-keyed hashtable: Add rejects duplicate keys, Remove deletes by key, and Item
''' returns the stored value as String.
''' </summary>
Public Class Dic
    Inherits System.Collections.DictionaryBase


    Public Sub Add(ByVal Field As String, ByVal Value As String)
        InnerHashtable.Add(Field, Value)
    End Sub

    Public Sub Remove(ByVal TagID As String)
        InnerHashtable.Remove(TagID)
    End Sub


    Public Function Item(ByVal Field As String) As String
        Return CStr(InnerHashtable(Field))
    End Function
End Class
