''' <summary>
''' Carries the input and output of one formula evaluation. The inputs are the expression, its
''' FormulaType, a variables collection, and flags for add-new mode and for checking column
''' constraints before row ones. The outputs are numeric, Boolean and string result slots. The
''' constructor sets defaults, and Clone builds a separate copy of the inputs for reuse.
''' </summary>
Public Class CalcArgs

    Private mstrFormulaExpression As String
    Private mdblResult As Double
    Private mclsCalcVariables As CalcVariables
    Private menuFormulaType As FormulaType
    Private mblnIsAddNew As Boolean
    'Checks whether the row or column constraints prior
    'to calculate the formula
    Private mblnColumnPriorToRow As Boolean
    'Added for transaction bands
    Private mblnLogicResult As Boolean
    Private mstrStringResult As String


    Public Property FormulaType() As FormulaType
        Get
            Return Me.menuFormulaType
        End Get
        Set(ByVal Value As FormulaType)
            Me.menuFormulaType = Value
        End Set
    End Property

    Public Property FormulaExpression() As String
        Get
            FormulaExpression = mstrFormulaExpression
        End Get
        Set(ByVal Value As String)
            mstrFormulaExpression = Value
        End Set
    End Property

    Public Property Result() As Double
        Get
            Result = mdblResult
        End Get
        Set(ByVal Value As Double)
            mdblResult = Value
        End Set
    End Property

    Public Property CalcVariables() As CalcVariables
        Get
            Return mclsCalcVariables
        End Get
        Set(ByVal Value As CalcVariables)
            mclsCalcVariables = Value
        End Set
    End Property

    Public Property IsAddNew() As Boolean
        Get
            Return mblnIsAddNew
        End Get
        Set(ByVal Value As Boolean)
            mblnIsAddNew = Value
        End Set
    End Property

    Public Property ColumnPriorToRow() As Boolean
        Get
            Return mblnColumnPriorToRow
        End Get
        Set(ByVal Value As Boolean)
            mblnColumnPriorToRow = Value
        End Set
    End Property


    Public Property LogicResult() As Boolean
        Get
            Return mblnLogicResult
        End Get
        Set(ByVal Value As Boolean)
            mblnLogicResult = Value
        End Set
    End Property

    Public Property StringResult() As String
        Get
            Return mstrStringResult
        End Get
        Set(ByVal Value As String)
            mstrStringResult = Value
        End Set
    End Property


    ''' <summary>
    ''' The defaults leave the formula untyped, mark the arguments as add-new, and supply an empty
    ''' variable collection so callers can Add to it without checking for null.
    ''' </summary>
    Public Sub New()
        Me.FormulaType = FormulaType.NoType
        mblnIsAddNew = True
        mclsCalcVariables = New CalcVariables
    End Sub

    'Returns a copy of these arguments
    Public Function Clone() As CalcArgs
        Dim args As CalcArgs = New CalcArgs
        Dim index As Integer

        ' This replaces the collection that the constructor created, so the copy never shares the
        ' source's list.
        args.CalcVariables = New CalcVariables
        ' Each variable is copied through its own Clone. With Count 0 the loop runs from 0 to -1
        ' and adds nothing.
        For index = 0 To Me.CalcVariables.Count - 1
            args.CalcVariables.Add(Me.CalcVariables(index).Clone())
        Next 'index

        ' Result, LogicResult and StringResult are not copied, so a clone starts with 0, False and
        ' Nothing in those slots.
        args.FormulaExpression = FormulaExpression
        args.FormulaType = Me.FormulaType
        args.IsAddNew = IsAddNew
        args.ColumnPriorToRow = ColumnPriorToRow

        Return args

    End Function
End Class
