''' <summary>
''' Provides pairs and triples. The non-generic Tuple cannot be instantiated and only supplies
''' Create factories that infer the type arguments. Tuple(Of T1, T2) and Tuple(Of T1, T2, T3) take
''' their items in the constructor and expose them through read-only properties.
''' </summary>
Friend Class Tuple

  ''' <summary>
  ''' The private constructor keeps this class a holder for the factories only.
  ''' </summary>
  Private Sub New()

  End Sub

  Public Shared Function Create(Of T1, T2)(ByVal item1 As T1, ByVal item2 As T2) As Tuple(Of T1, T2)
    Return New Tuple(Of T1, T2)(item1, item2)
  End Function

  Public Shared Function Create(Of T1, T2, T3)(ByVal item1 As T1, ByVal item2 As T2, ByVal item3 As T3) As Tuple(Of T1, T2, T3)
    Return New Tuple(Of T1, T2, T3)(item1, item2, item3)
  End Function

End Class

''' <summary>
''' Equals is not overridden, so two tuples holding equal items still compare by reference.
''' </summary>
Friend Class Tuple(Of T1, T2)

  Private m_Item1 As T1
  Private m_Item2 As T2

  Public Sub New(ByVal item1 As T1, ByVal item2 As T2)
    m_Item1 = item1
    m_Item2 = item2
  End Sub

  Public ReadOnly Property Item1() As T1
    Get
      Return m_Item1
    End Get
  End Property

  Public ReadOnly Property Item2() As T2
    Get
      Return m_Item2
    End Get
  End Property

End Class

Friend Class Tuple(Of T1, T2, T3)

  Private m_Item1 As T1
  Private m_Item2 As T2
  Private m_Item3 As T3

  Public Sub New(ByVal item1 As T1, ByVal item2 As T2, ByVal item3 As T3)
    m_Item1 = item1
    m_Item2 = item2
    m_Item3 = item3
  End Sub

  Public ReadOnly Property Item1() As T1
    Get
      Return m_Item1
    End Get
  End Property

  Public ReadOnly Property Item2() As T2
    Get
      Return m_Item2
    End Get
  End Property

  Public ReadOnly Property Item3() As T3
    Get
      Return m_Item3
    End Get
  End Property

End Class
