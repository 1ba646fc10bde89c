''' <summary>
''' Evaluates text formulas as numbers, truth values or strings, looking names up in the
''' CalcVariables list carried by CalcArgs. Calculate, LogicCalculate and StringCalculate store that
''' list in the shared field, copy Value into any StrValue that is Nothing, turn line feeds and tabs
''' into spaces, and hand the text to a recursive evaluator that writes its result into e;
''' AdditionExpressionCalculate only sums variables joined by plus signs. The numeric, logical and
''' string evaluators call one another. Each splits its text at a top-level operator found by a
''' right-to-left scanner, with IsOperation tracking quotes and brackets and RemoveBracket stripping
''' enclosing brackets. A failed sub-step makes each caller return False in turn. The private
''' methods read the shared field, so a public method has to set it first.
''' </summary>
Public Class CalculatorNew
    ''' <summary>
    ''' Variable list of the current calculation. Each of the four public methods replaces it from
    ''' e.CalcVariables, and F_IsVariableName reads it for every name lookup during the recursion.
    ''' </summary>
    Dim mclsCalcVariables As CalcVariables

    ''' <summary>
    ''' Returns False when any part of the expression cannot be evaluated. Unlike LogicCalculate and
    ''' StringCalculate, it gives no early result for blank text, which goes straight to the
    ''' evaluator.
    ''' </summary>
    Public Function Calculate(ByRef e As CalcArgs) As Boolean
        '功能：对传入的计算表达式进行计算。
        mclsCalcVariables = e.CalcVariables
        Dim i As Integer
        ' Fills in StrValue from Value wherever StrValue is Nothing, because string contexts,
        ' equality tests and date tests read StrValue, not Value.
        For i = 0 To mclsCalcVariables.Count - 1
            If mclsCalcVariables(i).StrValue = Nothing Then
                mclsCalcVariables(i).StrValue = mclsCalcVariables(i).Value
            End If
        Next
        '替换表达式中的特殊符号。
        ReplaceChar(e.FormulaExpression)
        '调用递归函数计算表达式。
        If Not F_NumExpressionCalc(e.FormulaExpression, e.Result) Then Return False
        Return True
    End Function

    Public Function LogicCalculate(ByRef e As CalcArgs) As Boolean
        '功能：对传入的逻辑表达式进行计算。
        mclsCalcVariables = e.CalcVariables
        ' Blank or missing logic text counts as true, so an empty condition passes without being
        ' parsed.
        If e.FormulaExpression = Nothing Or Trim(e.FormulaExpression) = "" Then
            e.LogicResult = True
            Return True
        End If
        Dim i As Integer
        For i = 0 To mclsCalcVariables.Count - 1
            If mclsCalcVariables(i).StrValue = Nothing Then
                mclsCalcVariables(i).StrValue = mclsCalcVariables(i).Value
            End If
        Next
        '替换表达式中的特殊符号。
        ReplaceChar(e.FormulaExpression)
        '调用递归函数计算表达式。
        If Not F_LogicExpressionCalc(e.FormulaExpression, e.LogicResult) Then Return False
        Return True
    End Function

    Public Function StringCalculate(ByRef e As CalcArgs) As Boolean
        '功能：对传入的字符型表达式进行计算。
        mclsCalcVariables = e.CalcVariables
        ' Blank or missing text yields an empty string and success.
        If e.FormulaExpression = Nothing Or Trim(e.FormulaExpression) = "" Then
            e.StringResult = ""
            Return True
        End If
        Dim i As Integer
        For i = 0 To mclsCalcVariables.Count - 1
            If mclsCalcVariables(i).StrValue = Nothing Then
                mclsCalcVariables(i).StrValue = mclsCalcVariables(i).Value
            End If
        Next
        '替换表达式中的特殊符号。
        ReplaceChar(e.FormulaExpression)
        '调用递归函数计算表达式。
        If Not F_StringExpressionCalc(e.FormulaExpression, e.StringResult) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Fast path for text of the form name+name+... It splits on every plus sign without bracket or
    ''' quote handling and adds the Value of each term. Every term must be a variable name, since
    ''' numbers and other operators are not parsed, and the text gets no ReplaceChar pass and no
    ''' StrValue filling.
    ''' </summary>
    Public Function AdditionExpressionCalculate(ByRef e As CalcArgs) As Boolean
        '功能：对用“+”连接起来的累加表达式进行加快速度计算。
        Dim i As Integer, sTempExpression As String
        Dim sVariableName As String, dVariableValue As Double
        ' Reset before the loop, so on a False return e.Result holds the sum of the terms read so
        ' far.
        e.Result = 0
        sTempExpression = e.FormulaExpression
        mclsCalcVariables = e.CalcVariables
        While (True)
            ' Each pass takes the text before the first plus sign. With a=2 and b=3, "a + b" gives
            ' the name a and leaves "b"; the lookup after the loop then adds 3, for 5.
            i = InStr(sTempExpression, "+")
            If i <= 0 Then Exit While
            ' A plus sign at the very start leaves no name before it and fails the whole sum.
            If i = 1 Then Return False
            sVariableName = Left(sTempExpression, i - 1).Trim
            sTempExpression = Mid(sTempExpression, i + 1).Trim
            If Not F_IsVariableName(sVariableName, dVariableValue) Then Return False
            e.Result += dVariableValue
        End While
        If Not F_IsVariableName(sTempExpression, dVariableValue) Then Return False
        e.Result += dVariableValue
        Return True
    End Function

    ''' <summary>
    ''' Tests the text in a fixed order: plain number, top-level arithmetic operator, the if, case,
    ''' round and datediff forms, and last a variable name. Because the operator test comes before
    ''' the function forms, "round(a)+1" splits at the plus sign, while operators inside a
    ''' function's brackets are never top level. A variable name containing + - * / outside brackets
    ''' is split rather than looked up.
    ''' </summary>
    Private Function F_NumExpressionCalc(ByVal Expression As String, ByRef NumResult As Double) As Boolean
        '功能：递归函数（内部函数）。计算数值型表达式的值。
        Dim pos As Integer, LeftExpression As String, RightExpression As String
        Dim LeftNumResult As Double, RightNumResult As Double
        Dim [Operator] As String, Sign As String
        ' Outer brackets are removed before the sign is read, so "(-a)" is negated. A leading
        ' sign is read only when no operator follows it, so in "-2+3" it belongs to the first
        ' operand, and the brackets after it are removed too, so "-(a+b)" is negated whole.
        RemoveBracket(Expression)
        '获得表达式的符号位（正负号）。
        If F_GetOperatorPos(Expression, pos) Then
        ElseIf Left(Expression, 1) = "+" Then
            Sign = "+"
            Expression = Mid(Expression, 2)
        ElseIf Left(Expression, 1) = "-" Then
            Sign = "-"
            Expression = Mid(Expression, 2)
        End If
        RemoveBracket(Expression)
        '计算表达式的值，并存到NumResult中。
        If IsNumeric(Expression) Then
            '如果表达式为数字，则直接赋值给NumResult。
            NumResult = CDbl(Expression)
        ElseIf F_GetOperatorPos(Expression, pos) Then
            '如果表达式为加、减、乘、除计算式，则将位于附近的两边的数分别保存在左
            '入口参数与右入口参数中，并将运算符保存在运算符入口变量中。然后递归调
            '用本函数分别进行左入口参数与右入口参数的计算。
            LeftExpression = Left(Expression, pos - 1)
            [Operator] = Mid(Expression, pos, 1)
            RightExpression = Mid(Expression, pos + 1)
            ' Both sides are evaluated before the operator is applied, so a failure on either side
            ' fails the whole expression.
            If Not F_NumExpressionCalc(LeftExpression, LeftNumResult) Then Return False
            If Not F_NumExpressionCalc(RightExpression, RightNumResult) Then Return False
            '根据传入的加、减、乘、除运算符，来作相应的计算，并将计算结果放
            '到NumResult中。
            Select Case [Operator]
                Case "+"
                    NumResult = LeftNumResult + RightNumResult
                Case "-"
                    NumResult = LeftNumResult - RightNumResult
                Case "*"
                    NumResult = LeftNumResult * RightNumResult
                Case "/"
                    ' A zero divisor fails the expression instead of producing an infinity:
                    ' "1/(2-2)" splits at the slash, the right side gives 0, and False comes back.
                    If RightNumResult = 0 Then Return False
                    NumResult = LeftNumResult / RightNumResult
            End Select
        ElseIf Left(Expression, 3) = "if(" And Right(Expression, 1) = ")" Then
            '处理if(...)函数的计算。
            If Not F_IfFunCalc(Expression, NumResult) Then Return False
        ElseIf Left(Expression, 5) = "case(" And Right(Expression, 1) = ")" Then
            '处理case(...)函数的计算。
            If Not F_CaseFunCalc(Expression, NumResult) Then Return False
        ElseIf Left(Expression, 6) = "round(" And Right(Expression, 1) = ")" Then
            '处理round(...)函数的计算。
            If Not F_RoundFunCalc(Expression, NumResult) Then Return False
        ElseIf Left(Expression, 9) = "datediff(" And Right(Expression, 1) = ")" Then
            '处理datediff(...)函数的计算。
            If Not F_DateDiffFunCalc(Expression, NumResult) Then Return False
        Else
            '如果表达式不是加、减、乘、除运算的表达式。
            '尝试将表达式作为现有的过程变量名或流程参数名来处理，并用其值赋值给NumResult。
            If Not F_IsVariableName(Expression, NumResult) Then Return False
        End If
        '将数字转换为与传入的右入口参数的符号相配适的数。
        If Sign = "-" Then NumResult = NumResult * -1
        Return True
    End Function

    ''' <summary>
    ''' Handles if(condition,whenTrue,whenFalse). The condition goes through F_LogicExpressionCalc
    ''' and only the chosen branch is evaluated, so an error in the other branch, such as a zero
    ''' divisor, does not fail the call.
    ''' </summary>
    Private Function F_IfFunCalc(ByVal Expression As String, ByRef NumResult As Double) As Boolean
        '递归函数（内部函数）。计算if(...)函数的值，并将其赋值给NumResult，若成功则为True,否则为False。
        Dim LogicExpression As String, TrueExpression As String, FalseExpression As String
        Dim IsDoLogic As Boolean, sSplitExpression() As String
        ' Cuts off "if(" and the final bracket: "if(a>1,2,3)" has 11 characters, and taking 7 from
        ' position 4 leaves "a>1,2,3".
        Expression = Mid(Expression, 4, Expression.Length - 4)
        sSplitExpression = F_ExpressionSplit(Expression, ",")
        ' Commas inside brackets or quotes do not split, so "if(x>0,round(x,2),0)" still has three
        ' parts; any other count fails.
        If sSplitExpression.Length <> 3 Then
            Return False
        Else
            LogicExpression = sSplitExpression(0)
            TrueExpression = sSplitExpression(1)
            FalseExpression = sSplitExpression(2)
            If Not F_LogicExpressionCalc(LogicExpression, IsDoLogic) Then Return False
            If IsDoLogic Then
                If Not F_NumExpressionCalc(TrueExpression, NumResult) Then Return False
            Else
                If Not F_NumExpressionCalc(FalseExpression, NumResult) Then Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Handles case(subject,match1,value1,match2,value2,...,default). The subject is evaluated as a
    ''' string and classed as a number, a date or plain text, which decides how each match part is
    ''' tested. The value after the first matching part is returned.
    ''' </summary>
    Private Function F_CaseFunCalc(ByVal Expression As String, ByRef NumResult As Double) As Boolean
        '递归函数（内部函数）。计算case(...)函数的值，并将其赋值给NumResult，若成功则为True,否则为False。
        Expression = Mid(Expression, 6, Expression.Length - 6)
        Dim i As Integer
        Dim sExpressionArray() As String, CaseStr As String
        Dim IsDoLogic As Boolean, Value0 As Double, Value1 As Double
        Dim PointPos As Integer, Target0 As String, Target1 As String, enumCaseType As FunctionType
        sExpressionArray = F_ExpressionSplit(Expression, ",")
        ' At least a subject, one match and one value are needed. When the part count is even, the
        ' last part is a default returned when nothing matches: "case(x,1,10,20)" gives 20 when x
        ' is 2. With an odd count and no match, the call fails.
        If UBound(sExpressionArray) < 2 Then Return False
        If Not F_StringExpressionCalc(sExpressionArray(0), CaseStr) Then Return False
        ' The number test comes first, so a subject accepted by both IsNumeric and IsDate, such
        ' as "1.5", is handled as a number.
        If IsNumeric(CaseStr) Then
            enumCaseType = FunctionType.NumType
        ElseIf IsDate(CaseStr) Then
            enumCaseType = FunctionType.DateType
        Else
            enumCaseType = FunctionType.StrType
        End If
        Select Case enumCaseType
            Case FunctionType.StrType
                ' Text subject: each match part becomes the right side of an equality test against
                ' the quoted subject, so a match part can be anything F_StringExpressionCalc
                ' accepts.
                i = 1
                Do While i <= UBound(sExpressionArray)
                    If i = UBound(sExpressionArray) Then
                        If Not F_NumExpressionCalc(sExpressionArray(i), NumResult) Then Return False
                        Return True
                    End If
                    If Not F_LogicExpressionCalc("""" & CaseStr & """ = " & sExpressionArray(i), IsDoLogic) Then Return False
                    If IsDoLogic Then
                        If Not F_NumExpressionCalc(sExpressionArray(i + 1), NumResult) Then Return False
                        Return True
                    End If
                    i = i + 2
                Loop
                Return False
            Case FunctionType.NumType
                i = 1 : IsDoLogic = False
                Do While i <= UBound(sExpressionArray)
                    If i = UBound(sExpressionArray) Then
                        If Not F_NumExpressionCalc(sExpressionArray(i), NumResult) Then Return False
                        Return True
                    End If
                    ' A numeric match part is compared as text, so with subject 5 the part "5"
                    ' matches but "5.0" does not.
                    If IsNumeric(sExpressionArray(i)) Then
                        If CaseStr = sExpressionArray(i) Then
                            IsDoLogic = True
                        End If
                    ElseIf Left(sExpressionArray(i), 1) = "<" Or Left(sExpressionArray(i), 1) = ">" Then
                        ' A part starting with < or > is appended to the subject text, so subject
                        ' 7 and part ">5" become "7>5", which is evaluated as a logic expression.
                        If Not F_LogicExpressionCalc(CaseStr & sExpressionArray(i), IsDoLogic) Then Return False
                    ElseIf F_GetWordPos(sExpressionArray(i), "~", PointPos) Then
                        ' A part with a top-level tilde is an inclusive range: subject 3 matches
                        ' "1~5" because 1 <= 3 <= 5, and either end may be an expression.
                        Target0 = Left(sExpressionArray(i), PointPos - 1)
                        Target1 = Mid(sExpressionArray(i), PointPos + 1)
                        If Not F_NumExpressionCalc(Target0, Value0) Then Return False
                        If Not F_NumExpressionCalc(Target1, Value1) Then Return False
                        If CDbl(CaseStr) >= Value0 And CDbl(CaseStr) <= Value1 Then
                            IsDoLogic = True
                        End If
                    Else
                        ' Any other part, such as a variable or an arithmetic expression, is
                        ' evaluated and compared numerically.
                        If Not F_NumExpressionCalc(sExpressionArray(i), Value0) Then Return False
                        If CDbl(CaseStr) = Value0 Then
                            IsDoLogic = True
                        End If
                    End If
                    If IsDoLogic = True Then
                        If Not F_NumExpressionCalc(sExpressionArray(i + 1), NumResult) Then Return False
                        Return True
                    End If
                    i = i + 2
                Loop
                Return False
            Case FunctionType.DateType
                i = 1 : IsDoLogic = False
                Do While i <= UBound(sExpressionArray)
                    If i = UBound(sExpressionArray) Then
                        If Not F_NumExpressionCalc(sExpressionArray(i), NumResult) Then Return False
                        Return True
                    End If
                    ' Date subject: a quoted part matches only when its text equals the subject's
                    ' text exactly, so two spellings of the same date do not match.
                    If Left(sExpressionArray(i), 1) = """" And Right(sExpressionArray(i), 1) = """" Then
                        If CaseStr = Mid(sExpressionArray(i), 2, sExpressionArray(i).Length - 2) Then
                            IsDoLogic = True
                        End If
                    ElseIf Left(sExpressionArray(i), 1) = "<" Or Left(sExpressionArray(i), 1) = ">" Then
                        ' The subject is quoted so that F_LogicExpressionCalc sees a quoted date
                        ' on the left and compares both sides as dates.
                        If Not F_LogicExpressionCalc("""" & CaseStr & """" & sExpressionArray(i), IsDoLogic) Then Return False
                    ElseIf F_IsVariableName(sExpressionArray(i), Value0, Target0) Then
                        If CaseStr = Target0 Then
                            IsDoLogic = True
                        End If
                    Else
                        ' Any other form of match part fails the whole call, even if a later part
                        ' would have matched.
                        Return False
                    End If
                    If IsDoLogic = True Then
                        If Not F_NumExpressionCalc(sExpressionArray(i + 1), NumResult) Then Return False
                        Return True
                    End If
                    i = i + 2
                Loop
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Handles round(value,digits), where digits is optional. The digit count comes after the last
    ''' top-level comma; without a comma it is 0.
    ''' </summary>
    Private Function F_RoundFunCalc(ByVal Expression As String, ByRef NumResult As Double) As Boolean
        '递归函数（内部函数）。计算round(...)函数的值，并将其赋值给NumResult，若成功则为True,否则为False。
        Dim pos As Integer, CutLength As Integer
        Dim CutLengthExpression As String
        ' Drops "round(" and the final bracket: "round(3.14159,2)" leaves "3.14159,2", which
        ' rounds to 3.14.
        Expression = Mid(Expression, 7, Expression.Length - 7)
        If Not F_GetWordPos(Expression, ",", pos) Then
            CutLength = 0
        Else
            CutLengthExpression = Mid(Expression, pos + 1).Trim
            Expression = Left(Expression, pos - 1).Trim
            ' NumResult is borrowed to hold the digit count, which is rounded to a whole number
            ' (1.6 gives 2) before the value itself is evaluated into NumResult.
            If Not F_NumExpressionCalc(CutLengthExpression, NumResult) Then Return False
            CutLength = CInt(Math.Round(NumResult))
        End If
        If Not F_NumExpressionCalc(Expression, NumResult) Then Return False
        ' Math.Round with a digit count rounds halves to the even neighbour, so round(2.5) gives 2
        ' and round(3.5) gives 4. A digit count outside 0 to 15 makes Math.Round throw instead of
        ' returning False.
        NumResult = Math.Round(NumResult, CutLength)
        Return True
    End Function

    ''' <summary>
    ''' Handles mid(text,start,length) with 1-based positions, where length is optional. It is
    ''' reached only from F_StringExpressionCalc, so mid can appear in string and equality contexts
    ''' but not in arithmetic.
    ''' </summary>
    Private Function F_MidFunCalc(ByVal Expression As String, ByRef StrResult As String) As Boolean
        '递归函数（内部函数）。计算mid(...)函数的值，并将其赋值给StrResult，若成功则为True,否则为False。
        Dim SplitExpressionArray() As String, StartPos As Integer, Length As Integer
        ' Drops "mid(" and the final bracket.
        Expression = Mid(Expression, 5, Expression.Length - 5)
        SplitExpressionArray = F_ExpressionSplit(Expression, ",")
        If SplitExpressionArray.Length < 2 Or SplitExpressionArray.Length > 3 Then
            Return False
        ElseIf Not F_StringExpressionCalc(SplitExpressionArray(0), StrResult) Then
            Return False
        ElseIf StrResult = Nothing Or StrResult = "" Then
            Return False
        End If
        ' StartPos is an Integer passed to a Double parameter, so the evaluated position is
        ' converted back to a whole number on return.
        If Not F_NumExpressionCalc(SplitExpressionArray(1), StartPos) Then Return False
        ' A start before 1 or past the end gives an empty result and success, not failure.
        If StartPos < 1 Or StartPos > StrResult.Length Then
            StrResult = "" : Return True
        End If
        If SplitExpressionArray.Length = 3 Then
            If Not F_NumExpressionCalc(SplitExpressionArray(2), Length) Then Return False
            ' The length must be at least 1 and must not run past the end. For "hello", start 2
            ' allows lengths 1 to 4, and mid("hello",2,3) gives "ell".
            If Length < 1 Or Length + StartPos > StrResult.Length + 1 Then Return False
        Else
            ' Without a length the rest of the string is taken: start 2 on "hello" gives length 4.
            Length = StrResult.Length + 1 - StartPos
        End If
        StrResult = Mid(StrResult, StartPos, Length)
        Return True
    End Function

    ''' <summary>
    ''' Handles datediff(start,finish,unit), where unit is optional. Both dates are evaluated as
    ''' strings and must pass IsDate. The unit is y, m or d in either case and defaults to y; any
    ''' other unit fails.
    ''' </summary>
    Private Function F_DateDiffFunCalc(ByVal Expression As String, ByRef NumResult As Double) As Boolean
        '递归函数（内部函数）。计算datediff(...)函数的值，并将其赋值给NumResult，若成功则为True,否则为False。
        Dim SplitExpressionArray() As String, FinishDate As Date, StartDate As Date
        Dim days As Integer, months As Integer
        Dim years As Integer, sResult As String
        Dim ResultType As String
        ' Drops "datediff(", nine characters, and the final bracket.
        Expression = Mid(Expression, 10, Expression.Length - 10)
        SplitExpressionArray = F_ExpressionSplit(Expression, ",")
        If SplitExpressionArray.Length < 2 Or SplitExpressionArray.Length > 3 Then
            Return False
        ElseIf Not F_StringExpressionCalc(SplitExpressionArray(0), sResult) Then
            Return False
        ElseIf Not IsDate(sResult) Then
            Return False
        Else
            StartDate = CDate(sResult)
        End If
        If Not F_StringExpressionCalc(SplitExpressionArray(1), sResult) Then
            Return False
        ElseIf Not IsDate(sResult) Then
            Return False
        Else
            FinishDate = CDate(sResult)
        End If
        If SplitExpressionArray.Length = 2 Then
            ResultType = "y"
        Else
            ' The unit is evaluated as a string expression, so it is written as a quoted literal
            ' such as "d" or supplied by a variable; a bare d is looked up as a variable name.
            If Not F_StringExpressionCalc(SplitExpressionArray(2), ResultType) Then Return False
        End If
        ' Years and months come from calendar fields only, ignoring day and time. A first date
        ' in January 2023 and a second in March 2024 give 1 year, and 1*12+2 = 14 months.
        years = Year(FinishDate) - Year(StartDate)
        If ResultType = "y" Or ResultType = "Y" Then
            NumResult = years
            Return True
        Else
            months = Month(FinishDate) - Month(StartDate)
            If ResultType = "m" Or ResultType = "M" Then
                NumResult = years * 12 + months
                Return True
            Else
                ' Unlike years and months, the day count uses DateDiff on the full dates rather
                ' than on calendar fields.
                days = CInt(DateDiff(DateInterval.Day, StartDate, FinishDate))
                If ResultType = "d" Or ResultType = "D" Then
                    NumResult = days
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Evaluates a condition to True or False. Tests run in order: top-level and/or, a leading not,
    ''' then &lt;, &gt;, &lt;= or &gt;=, then = or &lt;&gt;. Text with none of these fails, so a
    ''' bare variable name or literal cannot stand alone as a condition.
    ''' </summary>
    Private Function F_LogicExpressionCalc(ByVal Expression As String, ByRef LogicResult As Boolean) As Boolean
        '递归函数（内部函数）。计算逻辑运算表达式的值，并将其赋值给LogicResult，若成功则为True,否则为False。
        Dim pos As Integer, LeftExpression As String, RightExpression As String
        Dim LeftDateValue As String, RightDateValue As String
        Dim LeftNumValue As Double, RightNumValue As Double
        Dim LeftLogicResult As Boolean, RightLogicResult As Boolean
        Dim [Operator] As String, OperatorLength As Integer
        Dim KindOfExpression As FunctionType
        RemoveBracket(Expression)
        '当表达式中有逻辑运算符号 and , or 时．
        If F_GetLogicPos(Expression, pos) = True Then
            ' pos points at the first letter of the keyword, so the right side starts two
            ' characters on for or and three for and.
            If Mid(Expression, pos, 2) = "or" Then
                LeftExpression = Left(Expression, pos - 1).Trim
                RightExpression = Mid(Expression, pos + 2).Trim
                ' Both sides are always evaluated, so a failure on the right fails the condition
                ' even when the left side already decides it.
                If Not F_LogicExpressionCalc(LeftExpression, LeftLogicResult) Then Return False
                If Not F_LogicExpressionCalc(RightExpression, RightLogicResult) Then Return False
                If LeftLogicResult = True Or RightLogicResult = True Then
                    LogicResult = True
                Else
                    LogicResult = False
                End If
            Else
                LeftExpression = Left(Expression, pos - 1).Trim
                RightExpression = Mid(Expression, pos + 3).Trim
                If Not F_LogicExpressionCalc(LeftExpression, LeftLogicResult) Then Return False
                If Not F_LogicExpressionCalc(RightExpression, RightLogicResult) Then Return False
                If LeftLogicResult = True And RightLogicResult = True Then
                    LogicResult = True
                Else
                    LogicResult = False
                End If
            End If
        Else
            ' not is checked only after and/or, so "not a>1 and b>2" means (not a>1) and b>2. In
            ' "not(x)" the bracket stays here and RemoveBracket removes it in the recursive call.
            If Left(Expression, 4) = "not " Or Left(Expression, 4) = "not(" Then
                Expression = Mid(Expression, 4).Trim
                If Not F_LogicExpressionCalc(Expression, LogicResult) Then Return False
                LogicResult = Not LogicResult
            ElseIf F_GetComparePos(Expression, pos) Then
                '获得逻辑运算左右表达式、逻辑运算符，及逻辑运算符的长度。
                If Mid(Expression, pos + 1, 1) = "=" Then
                    OperatorLength = 2
                Else
                    OperatorLength = 1
                End If
                LeftExpression = Left(Expression, pos - 1).Trim
                RightExpression = Mid(Expression, pos + OperatorLength).Trim
                [Operator] = Mid(Expression, pos, OperatorLength)
                '尝试将表达式作为现有的过程变量名或流程参数名来处理，并分别将其值赋值给左右数值或日期值。
                If F_IsVariableName(LeftExpression, LeftNumValue, LeftDateValue) Then
                    If IsDate(LeftDateValue) And Not IsNumeric(LeftDateValue) Then KindOfExpression = FunctionType.DateType
                ElseIf Left(LeftExpression, 1) = """" And Right(LeftExpression, 1) = """" Then
                    If IsDate(Mid(LeftExpression, 2, LeftExpression.Length - 2)) Then KindOfExpression = FunctionType.DateType
                End If
                '计算出表达式的左右边的值，并根据逻辑运算符的性质来判断该逻辑表达式的值。
                If KindOfExpression = FunctionType.DateType Then
                    If Not F_StringExpressionCalc(LeftExpression, LeftDateValue) Then Return False
                    If Not F_StringExpressionCalc(RightExpression, RightDateValue) Then Return False
                    ' The right side has to be a date too; the left side was already checked when
                    ' the kind was chosen.
                    If Not IsDate(RightDateValue) Then Return False
                    Select Case [Operator]
                        Case ">"
                            If CDate(LeftDateValue) > CDate(RightDateValue) Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                        Case "<"
                            If CDate(LeftDateValue) < CDate(RightDateValue) Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                        Case ">="
                            If CDate(LeftDateValue) >= CDate(RightDateValue) Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                        Case "<="
                            If CDate(LeftDateValue) <= CDate(RightDateValue) Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                    End Select
                Else
                    ' Numeric branch: both sides are full arithmetic expressions, so "a+1>b*2"
                    ' compares the two results.
                    If Not F_NumExpressionCalc(LeftExpression, LeftNumValue) Then Return False
                    If Not F_NumExpressionCalc(RightExpression, RightNumValue) Then Return False
                    Select Case [Operator]
                        Case ">"
                            If LeftNumValue > RightNumValue Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                        Case "<"
                            If LeftNumValue < RightNumValue Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                        Case ">="
                            If LeftNumValue >= RightNumValue Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                        Case "<="
                            If LeftNumValue <= RightNumValue Then
                                LogicResult = True
                            Else
                                LogicResult = False
                            End If
                    End Select
                End If
            ElseIf F_GetEqualPos(Expression, pos) Then
                ' pos is at the = or at the < of <>, so the operator is one or two characters
                ' wide.
                If Mid(Expression, pos, 1) = "=" Then
                    OperatorLength = 1
                Else
                    OperatorLength = 2
                End If
                LeftExpression = Left(Expression, pos - 1).Trim
                RightExpression = Mid(Expression, pos + OperatorLength).Trim
                '按字符值比较“=”与“<>”两边的表达式。
                If Not F_StringExpressionCalc(LeftExpression, LeftDateValue) Then Return False
                If Not F_StringExpressionCalc(RightExpression, RightDateValue) Then Return False
                If (LeftDateValue = RightDateValue And OperatorLength = 1) Or (Not (LeftDateValue = RightDateValue) And OperatorLength = 2) Then
                    LogicResult = True
                Else
                    LogicResult = False
                End If
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Turns an expression into text. A quoted literal gives the text between its outer quotes, a
    ''' variable gives its StrValue, mid(...) gives a substring, and anything else is evaluated as a
    ''' number and converted with CStr. For a variable, the lookup fills StringResult itself, which
    ''' is why that branch has no body.
    ''' </summary>
    Private Function F_StringExpressionCalc(ByVal Expression As String, ByRef StringResult As String) As Boolean
        '递归函数（内部函数）。计算字符表达式的值，并将其赋值给StringResult，若成功则为True,否则为False。
        Dim NumResult As Double
        RemoveBracket(Expression)
        ' The first and last characters alone decide whether the text is a literal; there is no
        ' escape for a quote inside it.
        If Left(Expression, 1) = """" And Right(Expression, 1) = """" Then
            StringResult = Mid(Expression, 2, Expression.Length - 2)
        ElseIf F_IsVariableName(Expression, NumResult, StringResult) Then
        ElseIf Left(Expression, 4) = "mid(" And Right(Expression, 1) = ")" Then
            If Not F_MidFunCalc(Expression, StringResult) Then Return False
        Else
            ' Numbers come back in CStr form, so "(1+2)*2" gives "6".
            If Not F_NumExpressionCalc(Expression, NumResult) Then Return False
            StringResult = CStr(NumResult)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Looks up a name in the current variable list. On a match it returns True with the variable's
    ''' Value and StrValue; otherwise it returns False and leaves both outputs untouched.
    ''' </summary>
    Private Function F_IsVariableName(ByVal Expression As String, ByRef VariableValue As Double, Optional ByRef VariableStrValue As String = Nothing) As Boolean
        '函数使用说明：如果该字符串为变量名，函数返回True，并将变量的值赋值给VariableValue与VariableStrValue，否则返回False
        Dim i As Integer
        For i = 0 To mclsCalcVariables.Count - 1
            ' The comparison is exact and the first match in list order wins. A variable also
            ' matches when its stored name is the expression with t0 in front, so a stored name
            ' "t0x" answers to x.
            If Expression = mclsCalcVariables(i).Name Or "t0" & Expression = mclsCalcVariables(i).Name Then
                VariableValue = mclsCalcVariables(i).Value
                VariableStrValue = mclsCalcVariables(i).StrValue
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes every pair of brackets that encloses the whole expression, trimming spaces each
    ''' round, so " ((a+b)) " becomes "a+b".
    ''' </summary>
    Private Sub RemoveBracket(ByRef Expression As String)
        '函数使用说明：由于每一个表达式的入口参数Expression都是
        '              经过有必要的一对括号，如果表达式中最左边
        '              有这一对括号，删除最左边第一对括号，以及与
        '              这对括号相配的最右边的括号，使运算不受括号
        '              的影响。
        '如果表达式最左与最右边有多个括号则删除所有括号．
        Dim i, InQuote, RoundDepth, SquareDepth As Integer
        Do
            Expression = Expression.Trim
            If Left(Expression, 1) = "(" And Right(Expression, 1) = ")" Then
                ' The first bracket must close at the last character, so "(a+1)*(a+2)" keeps
                ' its brackets.
                InQuote = 0 : RoundDepth = 0 : SquareDepth = 0
                ' Scans up to the next-to-last character. If the depth reaches 0 earlier, the
                ' first bracket closes before the end, and Exit Do leaves the expression as it is.
                ' Brackets inside quotes are not counted.
                For i = 1 To Expression.Length - 1
                    Call IsOperation(Mid(Expression, i, 1), InQuote, RoundDepth, SquareDepth)
                    If RoundDepth = 0 Then Exit Do
                Next
                Expression = Mid(Expression, 2, Expression.Length - 2).Trim
            Else
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns the smallest 1-based position, at or after StartPos, where any of the strings
    ''' occurs, or 0 when none occurs.
    ''' </summary>
    Private Function F_GetPos(ByVal str1 As String, ByVal str2() As String, Optional ByVal StartPos As Integer = 1) As Integer
        '函数使用说明：根据传入的对象与传入的对象数组，返回该对象若出现在
        '              该数组的最前面的一个对象的位置。
        '              Str1:对象。
        '              Str2():对象数组（装有对象，以便搜索对象在str2中最前位置）
        '              StartPos:开始计算的起始位置，默认从1开始。
        Dim newPos As Integer, Pos As Integer, EachItem As String
        For Each EachItem In str2
            newPos = InStr(StartPos, str1, EachItem)
            If (newPos > 0) Then
                If newPos < Pos Or Pos = 0 Then
                    Pos = newPos
                End If
            End If
        Next
        Return Pos
    End Function

    ''' <summary>
    ''' When StartPos is positive, only the first StartPos characters are searched. Returns the
    ''' largest position where any of the strings begins, or 0 when none occurs.
    ''' </summary>
    Private Function F_GetPosRev(ByVal str1 As String, ByVal str2() As String, Optional ByVal StartPos As Integer = 0) As Integer
        '函数使用说明：根据传入的对象与传入的对象数组，返回该对象若出现在
        '              该数组的最后面的一个对象的位置。
        '              Str1:对象。
        '              Str2():对象数组（装有对象，以便搜索对象在str2中最后位置）
        '              StartPos:结束计算的结束位置，默认是计算整个字符。
        '              计算的开始位置是从第一位到结束位置。
        Dim newPos As Integer, Pos As Integer, EachItem As String
        If StartPos > 0 Then
            str1 = Left(str1, StartPos)
        End If
        For Each EachItem In str2
            newPos = InStrRev(str1, EachItem)
            If newPos > Pos Then
                Pos = newPos
            End If
        Next
        Return Pos
    End Function

    ''' <summary>
    ''' Returns the rightmost position of Word that lies outside quotes and brackets. Word is
    ''' compared with one character at a time, so only single-character separators such as "," or
    ''' "~" can match. intPos is left unchanged on False.
    ''' </summary>
    Private Function F_GetWordPos(ByVal Expression As String, ByVal Word As String, ByRef intPos As Integer) As Boolean
        Dim i, InQuote, RoundDepth, SquareDepth As Integer, StrOne As String
        i = Expression.Length
        While (i >= 1)
            StrOne = Mid(Expression, i, 1)
            Call IsOperation(StrOne, InQuote, RoundDepth, SquareDepth)
            If InQuote = 0 And RoundDepth = 0 And SquareDepth = 0 Then
                If StrOne = Word Then
                    intPos = i
                    Return True
                End If
            End If
            i = i - 1
        End While
        Return False
    End Function

    ''' <summary>
    ''' Scanning right to left, the first top-level "+" or "-" is returned at once, so a-b-c
    ''' splits into (a-b) and c. Only when there is none does the first "*" or "/" seen in the
    ''' leftward scan stand, so multiplication and division bind tighter than addition and a/b*c
    ''' splits into (a/b) and c. The first character is a sign, not an operator, and is not
    ''' scanned.
    ''' </summary>
    Private Function F_GetOperatorPos(ByVal Expression As String, ByRef intPos As Integer) As Boolean
        '函数使用说明：该函数用于搜索传入的表达式中是否有算术运算符（“+”、“-”、“*”、“/”）。
        '              并将符号在表达式中的位置赋值给intPos。
        Dim i, InQuote, RoundDepth, SquareDepth As Integer, StrOne As String
        i = Expression.Length
        While (i >= 2)
            StrOne = Mid(Expression, i, 1)
            Call IsOperation(StrOne, InQuote, RoundDepth, SquareDepth)
            If InQuote = 0 And RoundDepth = 0 And SquareDepth = 0 Then
                If StrOne = "+" Or StrOne = "-" Then
                    intPos = i
                    Return True
                ElseIf (StrOne = "*" Or StrOne = "/") And intPos = 0 Then
                    intPos = i
                End If
            End If
            i = i - 1
        End While
        If intPos > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function F_GetLogicPos(ByVal Expression As String, ByRef intPos As Integer) As Boolean
        '函数使用说明：该函数用于搜索传入的表达式中是否有逻辑运算符（包括：“and”、
        '              “or”。并将符号在表达式中的起始位置赋值给intPos。
        '              特别：若同时有“and”、“or”当成“or”来处理。

        Dim i, InQuote, RoundDepth, SquareDepth As Integer, StrOne As String
        ' Scans right to left. The padded copy has one extra space in front, so taking four or
        ' five characters at i covers the character before position i, the keyword, and the
        ' character after.
        i = Expression.Length
        While (i >= 1)
            StrOne = Mid(Expression, i, 1)
            Call IsOperation(StrOne, InQuote, RoundDepth, SquareDepth)
            If InQuote = 0 And RoundDepth = 0 And SquareDepth = 0 Then
                ' An operator stands between spaces or brackets, so a name such as "color" or
                ' "brand" is not split.
                If Mid(" " & Expression & " ", i, 4) Like "[ )]or[ (]" Then
                    intPos = i
                    Return True
                ElseIf Mid(" " & Expression & " ", i, 5) Like "[ )]and[ (]" Then
                    ' Unlike or, an and does not end the scan, so intPos ends at the leftmost
                    ' top-level and: "a and b and c" splits into "a" and "b and c". An or found
                    ' anywhere still takes over.
                    intPos = i
                End If
            End If
            i = i - 1
        End While
        If intPos > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the rightmost top-level &lt; or &gt;. Both characters of &lt;&gt; are skipped, so
    ''' "a&lt;&gt;b" is left to F_GetEqualPos, and a &gt; in the first position is never matched.
    ''' </summary>
    Private Function F_GetComparePos(ByVal Expression As String, ByRef intPos As Integer) As Boolean
        '函数使用说明：该函数用于搜索传入的表达式中是否有逻辑符号（主要用于：“>”、“<”）。
        '              并将符号在表达式中的起始位置赋值给intPos。
        Dim i, InQuote, RoundDepth, SquareDepth As Integer, StrOne As String
        i = Expression.Length
        While (i >= 1)
            StrOne = Mid(Expression, i, 1)
            Call IsOperation(StrOne, InQuote, RoundDepth, SquareDepth)
            If InQuote = 0 And RoundDepth = 0 And SquareDepth = 0 Then
                If StrOne = "<" Then
                    If Mid(Expression, i + 1, 1) <> ">" Then
                        intPos = i
                        Return True
                    End If
                ElseIf StrOne = ">" Then
                    If i > 1 Then
                        If Mid(Expression, i - 1, 1) <> "<" Then
                            intPos = i
                            Return True
                        End If
                    End If
                End If
            End If
            i = i - 1
        End While
        Return False
    End Function

    ''' <summary>
    ''' Returns the rightmost top-level =, or the &lt; of a top-level &lt;&gt;.
    ''' </summary>
    Private Function F_GetEqualPos(ByVal Expression As String, ByRef intPos As Integer) As Boolean
        '函数使用说明：该函数用于搜索传入的表达式中是否有逻辑符号（主要用于：“=”、“<>”）。
        '              并将符号在表达式中的起始位置赋值给intPos。

        Dim i, InQuote, RoundDepth, SquareDepth As Integer, StrOne As String
        i = Expression.Length
        While (i >= 1)
            StrOne = Mid(Expression, i, 1)
            Call IsOperation(StrOne, InQuote, RoundDepth, SquareDepth)
            If InQuote = 0 And RoundDepth = 0 And SquareDepth = 0 Then
                If StrOne = "=" Or Mid(Expression, i, 2) = "<>" Then
                    intPos = i
                    Return True
                End If
            End If
            i = i - 1
        End While
        Return False
    End Function

    ''' <summary>
    ''' Splits at every top-level occurrence of the one-character Word. Pieces keep their spaces and
    ''' empty pieces are kept, so "a,(b,c),,d" gives "a", "(b,c)", an empty piece and "d".
    ''' </summary>
    Private Function F_ExpressionSplit(ByVal Expression As String, ByVal Word As String) As String()
        '函数使用说明：该函数用于将Expression中包含单词“Word”的分隔符进行分隔，
        '              并存入到一个数组中并返回该数组。
        Dim InQuote As Integer = 0, RoundDepth As Integer = 0, PartStart As Integer = 1, SquareDepth As Integer = 0
        Dim ArrayPos As Integer, i As Integer, StrOne As String
        Dim SplitArray() As String
        ' Blank input returns an empty array, so if(), case(), mid() and datediff() fail.
        If Expression.Trim.Length = 0 Then
            Return New String() {}
        End If
        For i = 1 To Expression.Length
            StrOne = Mid(Expression, i, 1)
            Call IsOperation(StrOne, InQuote, RoundDepth, SquareDepth)
            If StrOne = Word And InQuote = 0 And RoundDepth = 0 And SquareDepth = 0 Then
                '要保持数组原来的内容不改变，所以ReDim要加Preserve
                ArrayPos += 1
                ' The array grows by one slot for each separator, and the piece after the last
                ' separator is added after the loop, so n separators give n+1 pieces.
                ReDim Preserve SplitArray(0 To ArrayPos - 1)
                SplitArray(ArrayPos - 1) = Mid(Expression, PartStart, i - PartStart)
                PartStart = i + 1
            End If
        Next i
        ArrayPos += 1
        ReDim Preserve SplitArray(0 To ArrayPos - 1)
        SplitArray(ArrayPos - 1) = Mid(Expression, PartStart)
        Return SplitArray
    End Function

    ''' <summary>
    ''' Replaces every line feed and tab with a space, so "a" followed by a line break and "or b"
    ''' becomes "a or b", which F_GetLogicPos can recognise between spaces. Carriage returns are
    ''' left in place.
    ''' </summary>
    Private Sub ReplaceChar(ByRef strExpression As String)
        '功能：对传进的字符串进行编码处理，以便对编码后的字符串，程序过程能正常运作。
        '替换String类 换行符与制表符
        If strExpression = "" Then Exit Sub
        strExpression = Replace(strExpression, vbLf, Space(1))
        strExpression = Replace(strExpression, vbTab, Space(1))
    End Sub

    ''' <summary>
    ''' InQuote toggles on each double quote. RoundDepth and SquareDepth count round and square
    ''' brackets and are ignored while InQuote is 1. Callers treat a character as top level only
    ''' when all three are 0. In a right-to-left scan the counts go negative inside brackets,
    ''' which still reads as nonzero.
    ''' </summary>
    Private Sub IsOperation(ByVal strChar As String, ByRef InQuote As Integer, _
                        ByRef RoundDepth As Integer, ByRef SquareDepth As Integer)
        '功能：判断一个字符是否是运算符（包括：双引号、括号）。
        '      如果是表达式中的运算符，向程序返回该运算符。
        '      双引号：用于计算表达式时，判断表达式中这对双引号中的内容
        '              是变量的固定值，双引号中的内容是不会被当做运算符。
        Select Case strChar
            ' Quotes toggle with no escape, so a doubled quote inside a literal closes it and
            ' reopens it, and brackets after an odd number of quotes are not counted.
            Case """"
                If InQuote = 1 Then
                    InQuote = 0
                Else
                    InQuote = 1
                End If
            Case "("
                If InQuote = 0 Then RoundDepth += 1
            Case ")"
                If InQuote = 0 Then RoundDepth -= 1
            Case "["
                If InQuote = 0 Then SquareDepth += 1
            Case "]"
                If InQuote = 0 Then SquareDepth -= 1
        End Select
    End Sub
End Class
