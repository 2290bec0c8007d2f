Imports System
Imports System.Collections
Imports System.Globalization

Namespace RenroNor.Globalization

    ''' <summary>
    '''    Represents a localized string in a specific culture.
    '''    Simple classes can be derived from this one to
    '''     implement cusom localized strings whose values
    '''     must be computed at run-time.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class LocalizedString

        ''' <summary>
        '''    Gets or sets the value of the string.
        ''' </summary>
        Public MustOverride Property Value() As String

        ''' <summary>
        '''    Gets or sets the culture associated with this string value.
        ''' </summary>
        Protected MustOverride Property Culture() As CultureInfo

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' This calls the overridable Value and Culture setters from the base constructor, so a
        ''' derived class's own field initialisers have not run yet when those setters execute.
        ''' </summary>
        Protected Sub New(ByVal value As String, ByVal culture As CultureInfo)
            Me.New()
            Me.Value = value
            Me.Culture = culture
        End Sub

        ''' <summary>
        ''' Equality is by Value only, compared case-sensitively. The comparison uses this
        ''' instance's Culture, not the culture of obj.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj IsNot Nothing AndAlso TypeOf obj Is LocalizedString Then
                Dim other As LocalizedString = DirectCast(obj, LocalizedString)
                Return (String.Compare(other.Value, Value, False, Culture) = 0)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Taken from Value, as Equals is.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return If(Value Is Nothing, 0, Value.GetHashCode())
        End Function

        Public Overrides Function ToString() As String
            Return Value
        End Function

    End Class

    ''' <summary>
    '''    Represents a class that can be used as a string table
    '''     to hold and retrieve localized strings. This class
    '''     provides a generic implementation of a localized
    '''     string table, and therefore provides functionality
    '''     for querying the table for specified key/culture entries.
    '''     
    '''    Localized string values can be stored in the table and
    '''     retrieved via the use of a string key and a target
    '''     culture.
    ''' </summary>
    <Serializable()> _
    Public Class LocalizedStringTable
        Implements IEnumerable
        ' Implementation details
        '
        ' * The string table is incremental (the same instance can be
        '     used across various calls and calls can be made to
        '     fill the table.
        ' * The current langage is queried when a default culture
        '     is not supplied.

        ''' <summary>
        '''    Stores the string tables; each hashtables stores values
        '''     for the same culture.
        ''' </summary>
        Private m_stringTables As Hashtable

        ''' <summary>
        '''    Creates a new instance of a local string table.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.m_stringTables = New Hashtable
        End Sub

        ''' <summary>
        ''' <para>Adds a specified resource with a given key to
        '''  the table for the current culture, as determined
        '''  by <see cref="CultureInfo.CurrentCulture"/>.</para>
        ''' <seealso cref="LocalizedStringTable.Add(Object, CultureInfo, LocalizedString)"/>
        ''' </summary>
        ''' <param name="key">The string key.</param>
        ''' <param name="value">The string value.</param>
        Public Sub Add(ByVal key As Object, ByVal value As LocalizedString)
            Me.Add(key, CultureInfo.CurrentCulture, value)
        End Sub

        ''' <summary>
        '''    Adds a specified string with a given key to
        '''     the table for the given culture.
        ''' </summary>
        ''' <param name="key">The string key.</param>
        ''' <param name="value">The string value.</param>
        Public Sub Add(ByVal key As Object, ByVal culture As CultureInfo, ByVal value As LocalizedString)
            ' There is one inner Hashtable per culture, keyed by the CultureInfo. Indexing a
            ' Hashtable with a Nothing culture throws ArgumentNullException, so every method here
            ' needs a culture.
            Dim tbl As Hashtable = TryCast(Me.m_stringTables(culture), Hashtable)

            If tbl Is Nothing Then
                tbl = New Hashtable
                Me.m_stringTables.Add(culture, tbl)

            ElseIf tbl(culture) IsNot Nothing Then
                Throw New InvalidOperationException("Attempt to set the culture-specific information again.")
            End If

            ' Hashtable.Add throws ArgumentException if the key is already present for this
            ' culture, and ArgumentNullException for a Nothing key.
            tbl.Add(key, value)
        End Sub

        Public Function Contains(ByVal key As Object, ByVal culture As CultureInfo) As Boolean
            Dim tbl As Hashtable = TryCast(Me.m_stringTables(culture), Hashtable)
            If tbl Is Nothing Then
                Return False
            End If
            ' A key stored with a Nothing value counts as absent.
            If tbl(key) IsNot Nothing Then
                Return True
            End If
            Return False
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' This enumerates cultures, not strings. Each entry's Key is a CultureInfo and its
            ' Value is the inner Hashtable mapping keys to LocalizedString.
            Return Me.m_stringTables.GetEnumerator
        End Function

        Public Function GetEnumerator() As IDictionaryEnumerator
            Return Me.m_stringTables.GetEnumerator
        End Function

        Public Sub Remove(ByVal key As Object, ByVal culture As CultureInfo)
            Dim tbl As Hashtable = TryCast(Me.m_stringTables(culture), Hashtable)

            If tbl IsNot Nothing Then
                ' Removing a missing key, or removing from an unknown culture, does nothing. The
                ' culture's table stays even when it becomes empty.
                tbl.Remove(key)
            End If
        End Sub

        ''' <summary>
        '''    Gets or sets a localized string for a given string key and culture.
        ''' </summary>
        ''' <param name="key">The string key to use for retrieval.</param>
        ''' <param name="culture">The target culture for the requested string.</param>
        ''' <remarks>This indexer can be used both for setting and getting values.</remarks>
        Default Public Property Item(ByVal key As Object, ByVal culture As CultureInfo) As LocalizedString
            Get
                Dim tbl As Hashtable = TryCast(Me.m_stringTables(culture), Hashtable)

                If tbl Is Nothing Then
                    ' An unknown culture or key yields Nothing rather than an exception.
                    Return Nothing
                End If

                Return DirectCast(tbl(key), LocalizedString)
            End Get
            Set(ByVal Value As LocalizedString)
                Dim tbl As Hashtable = TryCast(Me.m_stringTables(culture), Hashtable)

                ' The setter never creates a culture table, so a culture's first value has to go
                ' through Add. Here an unknown culture surfaces as ArgumentNullException.
                If tbl Is Nothing Then
                    Throw New ArgumentNullException("culture")
                End If

                ' Unlike Add, assignment replaces an existing key instead of throwing.
                tbl(key) = Value
            End Set
        End Property

        ''' <summary>
        '''    Gets or sets a localized string for a given string key and the current default culture.
        ''' </summary>
        ''' <param name="key">The string key to use for retrieval.</param>
        ''' <remarks>This indexer can be used both for setting and getting values.</remarks>
        Default Public Property Item(ByVal key As Object) As LocalizedString
            Get
                ' This reads the thread's CurrentCulture on every call. A value added under one
                ' culture is not found after the thread culture changes.
                Return Me(key, CultureInfo.CurrentCulture)
            End Get
            Set(ByVal Value As LocalizedString)
                Me(key, CultureInfo.CurrentCulture) = Value
            End Set
        End Property

    End Class

End Namespace
