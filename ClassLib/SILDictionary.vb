Namespace ValvoVex.DMZ.Core

  ''' <summary>
  ''' A dictionary whose string keys ignore case, as the database's column names do. Built with a
  ''' default value, it returns that value for a missing key instead of throwing.
  ''' </summary>
  Public Class SILDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)

    Private ReadOnly m_hasDefault As Boolean
    Private ReadOnly m_default As TValue

    Public Sub New()
      MyBase.New(CType(If(GetType(TKey) Is GetType(String), StringComparer.OrdinalIgnoreCase, Nothing), IEqualityComparer(Of TKey)))
    End Sub

    Public Sub New(defaultValue As TValue)
      Me.New()
      m_hasDefault = True
      m_default = defaultValue
    End Sub

    Default Public Shadows Property Item(key As TKey) As TValue
      Get
        Dim value As TValue
        If TryGetValue(key, value) Then Return value
        If Not m_hasDefault Then Return MyBase.Item(key)
        Return m_default
      End Get
      Set(value As TValue)
        MyBase.Item(key) = value
      End Set
    End Property

  End Class

End Namespace
