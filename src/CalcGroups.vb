' Keeps a named group of CalcControl items along with its control type, top position, height and a
' numeric value, and CalcGroups itself has no members. The list starts empty in the constructor
' and is reached by index. Removing at an out-of-range index does nothing, and reading one returns
' Nothing.
Option Strict On
Public Class CalcGroups

End Class

Public Class CalcGroup
    Public Name, ControlType As String
    Public ControlTop, ControlHeight As Integer
    Public Value As Double
    Private ControlVariableList As ArrayList

    Public Property ControlList() As ArrayList
        Get
            Return ControlVariableList
        End Get
        Set(ByVal Value As ArrayList)
            ' Assigning Nothing here makes later AddControl, RemoveControl and indexer calls
            ' throw.
            ControlVariableList = Value
        End Set
    End Property

    Public Sub AddControl(ByVal ctlVar As CalcControl)
        ControlVariableList.Add(ctlVar)
    End Sub

    Public Sub RemoveControl(ByVal Index As Integer)
        If Index >= 0 And Index < ControlVariableList.Count Then
            ControlVariableList.RemoveAt(Index)
        End If
    End Sub

    Default Public ReadOnly Property ControlItem(ByVal Index As Integer) As CalcControl
        Get
            If Index >= 0 And Index < ControlVariableList.Count Then
                Return CType(ControlVariableList.Item(Index), CalcControl)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub New()
        ControlVariableList = New ArrayList
    End Sub

End Class
