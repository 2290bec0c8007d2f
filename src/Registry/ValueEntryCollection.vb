Namespace RenroNor.Registry

    ''' <summary>
    ''' The values of a key, by position and by name.
    ''' </summary>
    <Serializable()> Public Class ValueEntryCollection

        Private m_entries As List(Of ValueEntry)

        Public Sub New()
            m_entries = New List(Of ValueEntry)
        End Sub

        Public Sub New(ByVal capacity As Integer)
            m_entries = New List(Of ValueEntry)(capacity)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_entries.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ValueEntry
            Get
                Return m_entries(index)
            End Get
        End Property

        ''' <summary>
        ''' The value with this name, compared without case as the registry does; Nothing when none.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As ValueEntry
            Get
                Return m_entries.Find(Function(entry) String.Equals(entry.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Sub Add(ByVal entry As ValueEntry)
            m_entries.Add(entry)
        End Sub

        ''' <summary>
        ''' A new array of the value names, in order.
        ''' </summary>
        Public ReadOnly Property AllKeys() As String()
            Get
                Return m_entries.ConvertAll(Function(entry) entry.Name).ToArray()
            End Get
        End Property

        Public Shared Widening Operator CType(ByVal entries() As ValueEntry) As ValueEntryCollection
            Dim collection As New ValueEntryCollection(entries.Length)
            For Each entry As ValueEntry In entries
                If entry IsNot Nothing Then collection.Add(entry)
            Next
            Return collection
        End Operator

    End Class

End Namespace
