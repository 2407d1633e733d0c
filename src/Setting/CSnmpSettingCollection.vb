Namespace Setting
''' <summary>
''' Typed list of settings. CSnmpSearch works through it in index order, with one broadcast per
''' entry.
''' </summary>
Public Class CSnmpSettingCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As CSnmpSetting
        Get
            ' DirectCast throws if the stored element is not a CSnmpSetting, and an index outside
            ' 0 to Count-1 throws ArgumentOutOfRangeException.
            Return DirectCast(List(index), CSnmpSetting)
        End Get
        Set(ByVal value As CSnmpSetting)
            List(index) = value
        End Set
    End Property

    Public Function Add(ByVal value As CSnmpSetting) As Integer
        ' Returns the zero-based position of the new entry, which equals the Count before the
        ' call.
        Return List.Add(value)
    End Function

    ''' <summary>
    ''' Returns -1 when no entry is equal to the value.
    ''' </summary>
    Public Function IndexOf(ByVal value As CSnmpSetting) As Integer
        Return List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As CSnmpSetting)
        ' Entries from this index onward each move up one position.
        List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As CSnmpSetting)
        ' Only the first equal entry is removed, and an absent value throws ArgumentException.
        List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As CSnmpSetting) As Boolean
        Return List.Contains(value)
    End Function

End Class
End Namespace
