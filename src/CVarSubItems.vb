''' <summary>
''' Keeps a list of budget-account and value pairs on top of ArrayList, with typed Add and indexer
''' wrappers. The indexer returns Nothing for an out-of-range index, and its setter then does
''' nothing. Contains scans the list with the pair's own Equals, which matches on account ID and
''' exact Double value. Clone builds a new list that holds the same pair objects, so editing a pair
''' through either list changes both. CalcVariableSubItem.Clone copies a single pair.
''' </summary>
Public Class CalcVariableSubItems
    Inherits System.Collections.ArrayList

    Public Sub Add(ByVal clsCalcVariableSubItem As CalcVariableSubItem)

        MyBase.Add(clsCalcVariableSubItem)

    End Sub

    Default Public Overloads Property Item(ByVal Index As Integer) As CalcVariableSubItem
        Get
            ' Index -1 and Index = Count both give Nothing, so callers check the result for
            ' Nothing rather than catching an exception.
            If Index >= 0 And Index < MyBase.Count Then
                Return MyBase.Item(Index)
            End If
            Return Nothing
        End Get
        Set(ByVal Value As CalcVariableSubItem)
            If Index >= 0 And Index < MyBase.Count Then
                MyBase.Item(Index) = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return MyBase.Count
        End Get
    End Property

    Public Function Contains(ByVal clsCalcVariableSubItem As CalcVariableSubItem) As Boolean
        Dim i As Integer

        For i = 0 To Count - 1
            If Item(i).Equals(clsCalcVariableSubItem) Then
                Return True
            End If
        Next

        Return False

    End Function

    Public Overrides Function Clone() As Object
        Dim i As Integer
        Dim clsCalcVariableSubItems As New JalneVia.Calculator.CalcVariableSubItems()

        For i = 0 To Me.Count - 1
            clsCalcVariableSubItems.Add(Me(i))
        Next

        Return clsCalcVariableSubItems

    End Function

End Class

Public Class CalcVariableSubItem

    Private mintBudgetAccountID As Integer
    Private mdblValue As Double

    Public Property BudgetAccountID() As Integer
      Get
        Return mintBudgetAccountID
      End Get
      Set(ByVal Value As Integer)
        mintBudgetAccountID = Value
      End Set
    End Property

    Public Property Value() As Double
      Get
        Return mdblValue
      End Get
      Set(ByVal Value As Double)
        mdblValue = Value
      End Set
    End Property

    Public Function Clone() As CalcVariableSubItem
        Dim clsCalcVariableSubItem As New JalneVia.Calculator.CalcVariableSubItem

        clsCalcVariableSubItem.BudgetAccountID = Me.BudgetAccountID
        clsCalcVariableSubItem.Value = Me.Value

        Return clsCalcVariableSubItem

    End Function

    ''' <summary>
    ''' This overloads the inherited Object.Equals rather than overriding it, so the typed
    ''' comparison is used only where the argument is statically a CalcVariableSubItem, as in
    ''' Contains. Values match only when they are exactly equal as Doubles, so 0.1 + 0.2 and 0.3
    ''' differ.
    ''' </summary>
    Public Function Equals(ByVal clsCalcVariableSubItem As JalneVia.Calculator.CalcVariableSubItem) As Boolean

        If clsCalcVariableSubItem.BudgetAccountID <> BudgetAccountID Then
            Return False
        End If

        If clsCalcVariableSubItem.Value <> Value Then
            Return False
        End If

        Return True

    End Function

End Class
