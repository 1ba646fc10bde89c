''' <summary>
''' Declares plain data holders for formula definitions and calculator input controls, and
''' CalcFormulas itself has no members. CalcFormula exposes its four string fields through
''' properties. CalcControl uses public fields and is the item type that CalcGroup collects.
''' </summary>
Public Class CalcFormulas

End Class

Public Class CalcFormula
    '-------------------------------------------------------------
    'This class is to hold formula information such as the
    'variable's name, starting row/column, ending row/column,
    'and expression.
    '-------------------------------------------------------------
    Private mstrCalcVarName As String
    ''' <summary>
    ''' Range bounds are kept as strings, so nothing here checks that they are numeric or that begin
    ''' comes before end.
    ''' </summary>
    Private mstrRangeBegin As String
    Private mstrRangeEnd As String
    Private mstrExpression As String

    Public Property CalcVarName() As String
        Get
            CalcVarName = mstrCalcVarName
        End Get
        Set(ByVal Value As String)
            mstrCalcVarName = Value
        End Set
    End Property

    Public Property RangeBegin() As String
        Get
            RangeBegin = mstrRangeBegin
        End Get
        Set(ByVal Value As String)
            mstrRangeBegin = Value
        End Set
    End Property

    Public Property RangeEnd() As String
        Get
            RangeEnd = mstrRangeEnd
        End Get
        Set(ByVal Value As String)
            mstrRangeEnd = Value
        End Set
    End Property

    Public Property Expression() As String
        Get
            Expression = mstrExpression
        End Get
        Set(ByVal Value As String)
            mstrExpression = Value
        End Set
    End Property

End Class

Public Class CalcControl
    ''' <summary>
    ''' Every name in a multi-name declaration takes the trailing type, so all three fields are
    ''' String and both values below are Double.
    ''' </summary>
    Public ControlType, CaptionText, VarName As String
    Public Value1, Value2 As Double
    Public Check As Boolean 'OBSOLETE
End Class
