Public Enum FunctionType
    NumType = 0
    StrType = 1
    DateType = 2
End Enum
'Formula type that allows the app to specify whether a formula
'should be total-by-total, total-by-data, or neither - in which
'case, it's decided by the user.
Public Enum FormulaType
    RowFormula = 0
    ColumnFormula = 1
    CustomizedFormula = 2
    ''' <summary>
    ''' A new CalcArgs starts with NoType until the caller assigns a type.
    ''' </summary>
    NoType = 3
End Enum
