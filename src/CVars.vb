''' <summary>
''' Holds calculator variables in a typed ArrayList wrapper and defines the variable itself. A
''' variable links a name, a column path and a data-node field path to a numeric value, a string
''' value, a budget account and a list of per-account sub-values. Lookups go either by index, which
''' yields Nothing when out of range, or by column path through FindByColumnPath. Equality and
''' cloning cover only part of a variable's state: DataIndex, ColumnIndex and CalcArgs are neither
''' compared nor copied. The constructor starts each new variable with an empty sub-item list, and
''' Clone relies on that list existing.
''' </summary>
Public Class CalcVariables
  Inherits System.Collections.ArrayList

#Region "Public Properties"

  Public Sub Add(ByVal clsCalcVariable As CalcVariable)

    MyBase.Add(clsCalcVariable)

  End Sub

  Default Public Overloads Property Item(ByVal Index As Integer) As CalcVariable
    Get
      If Index >= 0 And Index < MyBase.Count Then
        Return MyBase.Item(Index)
      End If
      Return Nothing
    End Get
    Set(ByVal Value As CalcVariable)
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


#End Region

#Region "Public Methods"

  Public Function Contains(ByVal clsCalcVariable As CalcVariable) As Boolean
    Dim i As Integer

    For i = 0 To Count - 1
      If Item(i).Equals(clsCalcVariable) Then
        Return True
      End If
    Next

    Return False

  End Function

  Public Function FindByColumnPath(ByVal ColumnPath As String) As Integer
    Dim i As Integer

    ' Assigning to the function name sets the result that is returned when the loop finds no
    ' match, while the first match returns early. With column paths "A", "B", "B", searching for
    ' "B" gives 1 and searching for "C" gives -1. VB string comparison treats Nothing and an empty
    ' string as equal.
    FindByColumnPath = -1

    For i = 0 To Count - 1
      If Item(i).ColumnPath = ColumnPath Then
        Return i
      End If
    Next

  End Function

#End Region


End Class

Public Class CalcVariable

#Region "Private Variables"

  Private mstrName As String
  Private mdblValue As Double
  Private mstrDataNodeFieldPath As String
  Private mstrColumnPath As String
  Private mstrStrValue As String
  Private mintBudgetAccountID As Integer
  Private mclsCalcVariableSubItems As CalcVariableSubItems
  Private mintDataIndex As Integer
  Private mintColumnIndex As Integer
  Private mclsCalcArgs As CalcArgs

#End Region

#Region "Public Properties"

  Public Property DataNodeFieldPath() As String
    Get
      Return mstrDataNodeFieldPath
    End Get
    Set(ByVal Value As String)
      mstrDataNodeFieldPath = Value
    End Set
  End Property

  Public Property ColumnPath() As String
    Get
      Return mstrColumnPath
    End Get
    Set(ByVal Value As String)
      mstrColumnPath = Value
    End Set
  End Property

  Public Property Name() As String
    Get
      Return mstrName
    End Get
    Set(ByVal Value As String)
      mstrName = Value
    End Set
  End Property

  ' Store Double for calculated summations and the value of a single slice of data
  Public Property Value() As Double
    Get
      Return mdblValue
    End Get
    Set(ByVal Value As Double)
      mdblValue = Value
    End Set
  End Property

  Public Property StrValue() As String
    Get
      Return mstrStrValue
    End Get
    Set(ByVal Value As String)
      mstrStrValue = Value
    End Set
  End Property

  Public Property BudgetAccountID() As Integer
    Get
      Return mintBudgetAccountID
    End Get
    Set(ByVal Value As Integer)
      mintBudgetAccountID = Value
    End Set
  End Property

  Public Property CalcVariableSubItems() As CalcVariableSubItems
    Get
      Return mclsCalcVariableSubItems
    End Get
    Set(ByVal Value As CalcVariableSubItems)
      mclsCalcVariableSubItems = Value
    End Set
  End Property

  Public Property DataIndex() As Integer
    Get
      Return mintDataIndex
    End Get
    Set(ByVal Value As Integer)
      mintDataIndex = Value
    End Set
  End Property

  Public Property ColumnIndex() As Integer
    Get
      Return mintColumnIndex
    End Get
    Set(ByVal Value As Integer)
      mintColumnIndex = Value
    End Set
  End Property

  Public Property CalcArgs() As CalcArgs
    Get
      Return mclsCalcArgs
    End Get
    Set(ByVal Value As CalcArgs)
      mclsCalcArgs = Value
    End Set
  End Property

#End Region

#Region "Public Methods"

  ''' <summary>
  ''' Compares six fields in order and stops at the first difference. Sub-items, DataIndex,
  ''' ColumnIndex and CalcArgs are ignored, so two variables with different sub-item lists can still
  ''' be equal. Like the sub-item version, this overloads rather than overrides Object.Equals, and
  ''' Value must match exactly.
  ''' </summary>
  Public Function Equals(ByVal clsCalcVariable As CalcVariable) As Boolean

    If clsCalcVariable.Name <> Name Then
      Return False
    End If

    If clsCalcVariable.Value <> Value Then
      Return False
    End If

    If clsCalcVariable.DataNodeFieldPath <> DataNodeFieldPath Then
      Return False
    End If

    If clsCalcVariable.ColumnPath <> ColumnPath Then
      Return False
    End If

    If clsCalcVariable.StrValue <> StrValue Then
      Return False
    End If

    If clsCalcVariable.BudgetAccountID <> BudgetAccountID Then
      Return False
    End If


    Return True

  End Function

  Public Function Clone() As CalcVariable
    Dim clsCalcVariable As New CalcVariable

    clsCalcVariable.DataNodeFieldPath = Me.DataNodeFieldPath
    clsCalcVariable.ColumnPath = Me.ColumnPath
    clsCalcVariable.Name = Me.Name
    clsCalcVariable.Value = Me.Value
    clsCalcVariable.StrValue = Me.StrValue
    clsCalcVariable.BudgetAccountID = Me.BudgetAccountID

    ' The list is new but holds the same sub-item objects, because CalcVariableSubItems.Clone
    ' copies references. This line needs the property to be non-Nothing.
    clsCalcVariable.CalcVariableSubItems = Me.CalcVariableSubItems.Clone

    Return clsCalcVariable

  End Function

#End Region

#Region "Constructors"

  Public Sub New()

    MyBase.New()

    ' Creating the list here lets callers add sub-items and call Clone without checking for
    ' Nothing.
    mclsCalcVariableSubItems = New CalcVariableSubItems

  End Sub

#End Region

End Class
