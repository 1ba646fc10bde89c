<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CalculatorNewTests
    Private ReadOnly Calculator As New CalculatorNew

    ''' <summary>
    ''' Builds the arguments from "name=value" pairs: a number is the variable's value, any other
    ''' text its text value.
    ''' </summary>
    Private Shared Function Args(ByVal Expression As String, ByVal Variables() As String) As CalcArgs
        ' IsNumeric decides the kind, so text such as dates goes to StrValue.
        Dim e As New CalcArgs
        e.FormulaExpression = Expression
        For Each sPair As String In Variables
            Dim v As New CalcVariable
            v.Name = sPair.Substring(0, sPair.IndexOf("="c))
            Dim sValue As String = sPair.Substring(sPair.IndexOf("="c) + 1)
            If IsNumeric(sValue) Then v.Value = CDbl(sValue) Else v.StrValue = sValue
            e.CalcVariables.Add(v)
        Next
        Return e
    End Function

    Private Function Num(ByVal Expression As String, ByVal ParamArray Variables() As String) As Double
        Dim e As CalcArgs = Args(Expression, Variables)
        Assert.True(Calculator.Calculate(e), Expression)
        Return e.Result
    End Function

    Private Function NumFails(ByVal Expression As String, ByVal ParamArray Variables() As String) As Boolean
        Return Not Calculator.Calculate(Args(Expression, Variables))
    End Function

    Private Function Logic(ByVal Expression As String, ByVal ParamArray Variables() As String) As Boolean
        Dim e As CalcArgs = Args(Expression, Variables)
        Assert.True(Calculator.LogicCalculate(e), Expression)
        Return e.LogicResult
    End Function

    Private Function Text(ByVal Expression As String, ByVal ParamArray Variables() As String) As String
        Dim e As CalcArgs = Args(Expression, Variables)
        Assert.True(Calculator.StringCalculate(e), Expression)
        Return e.StringResult
    End Function

    <Fact>
    Public Sub Calculate_EvaluatesFormulaWithVariablesAndFunction()
        Assert.Equal(10.0, Num("if(a>1,a*b,0)", "a=2", "b=5"))
    End Sub

    <Fact>
    Public Sub LogicCalculate_CombinesComparisonsAndTreatsBlankAsTrue()
        ' Holds from a>1 and not(b<3) alone, since s is y.
        Assert.True(Logic("a>1 and not(b<3) or s=""x""", "a=2", "b=5", "s=y"))
        Assert.False(Logic("a>1 and s=""x""", "a=2", "s=y"))
        Assert.True(Logic("  "))
        ' The names color and brand contain or and and, yet are read as names.
        Assert.True(Logic("color>1 and brand<3", "color=2", "brand=1"))
    End Sub

    <Fact>
    Public Sub StringCalculate_TakesPartOfText()
        ' mid counts from 1: start 2, length 3 of abcdef gives bcd.
        Assert.Equal("bcd", Text("mid(s,2,3)", "s=abcdef"))
    End Sub

    <Fact>
    Public Sub AdditionExpressionCalculate_SumsNamesAndFailsOnUnknownName()
        Dim e As CalcArgs = Args("a + b + c", {"a=1", "b=2", "c=3"})
        Assert.True(Calculator.AdditionExpressionCalculate(e))
        Assert.Equal(6.0, e.Result)
        ' An unknown name or a leading plus fails instead of giving a sum.
        Assert.False(Calculator.AdditionExpressionCalculate(Args("a+zz", {"a=1"})))
        Assert.False(Calculator.AdditionExpressionCalculate(Args("+a", {"a=1"})))
    End Sub

    <Fact>
    Public Sub Arithmetic_PrecedenceAssociativityAndFailures()
        ' 2+5*2-1 = 11 puts * first; 10-3-2 = 5 and 8/4*2 = 4 go left to right.
        Assert.Equal(11.0, Num("a+b*2-1", "a=2", "b=5"))
        Assert.Equal(5.0, Num("10-3-2"))
        Assert.Equal(4.0, Num("a/b*c", "a=8", "b=4", "c=2"))
        ' Only t0x=5 is given, and 7 = 5+2 means x is looked up as t0x.
        Assert.Equal(7.0, Num("x+a", "t0x=5", "a=2"))
        Assert.Equal(3.0, Num("a +" & vbLf & vbTab & "1", "a=2"))
        Assert.True(NumFails("a/(b-5)", "a=2", "b=5"))
        Assert.True(NumFails("a+zz", "a=2"))
    End Sub

    <Fact>
    Public Sub LeadingSign_BelongsToFirstOperand()
        ' A leading minus belongs to the first operand only: -2+3 = 1, -2*3 = -6.
        Assert.Equal(1.0, Num("-2+3"))
        Assert.Equal(-7.0, Num("-(a+b)", "a=2", "b=5"))
        Assert.Equal(-6.0, Num("-2*3"))
        Assert.Equal(-2.0, Num("(-a)", "a=2"))
    End Sub

    <Fact>
    Public Sub OuterBrackets_RemovedOnlyWhenTheyPair()
        ' The first ( pairs with the first ), not the last, so nothing is stripped: 3*4 = 12.
        Assert.Equal(12.0, Num("(a+1)*(a+2)", "a=2"))
        Assert.Equal(6.0, Num("((a+1))*2", "a=2"))
        Assert.True(Logic("(a>1) and (a<3)", "a=2"))
        Assert.Equal(1.0, Num("if((a>1) and (a<3),1,0)", "a=2"))
    End Sub

    <Fact>
    Public Sub If_ChecksArgumentsAndEvaluatesOnlyChosenBranch()
        ' Only the chosen branch runs, so 1/0 never fails; two arguments or a non-logical
        ' condition do.
        Assert.Equal(1.0, Num("if(a>1,1,1/0)", "a=2"))
        Assert.True(NumFails("if(a>1,1)", "a=2"))
        Assert.True(NumFails("if(a,1,2)", "a=2"))
    End Sub

    <Fact>
    Public Sub DateDiff_CountsFromFirstDateToSecond()
        Dim d() As String = {"d1=2024-03-15", "d2=2023-01-10"}
        ' From d2 (2023-01-10) to d1 (2024-03-15): 1 year, 14 months, 365+60+5 = 430 days, and
        ' years when no unit is given; an unknown unit, unparsed date text or one argument fails.
        Assert.Equal(1.0, Num("datediff(d2,d1,""y"")", d))
        Assert.Equal(14.0, Num("datediff(d2,d1,""M"")", d))
        Assert.Equal(430.0, Num("datediff(d2,d1,""d"")", d))
        Assert.Equal(1.0, Num("datediff(d2,d1)", d))
        Assert.True(NumFails("datediff(d2,d1,""w"")", d))
        Assert.True(NumFails("datediff(d2,""soon"")", d))
        Assert.True(NumFails("datediff(d2)", d))
    End Sub

    <Fact>
    Public Sub Comparison_TakesDecimalAsNumberAndDateTextAsDate()
        Assert.True(Logic("a>1", "a=1.5"))
        Assert.Equal(1.0, Num("if(a>1,1,0)", "a=1.5"))
        ' Date text on both sides is compared as dates: 2024-03-15 is after 2024-01-01 and not on
        ' or before 2024-03-14.
        Assert.True(Logic("d1>""2024-01-01""", "d1=2024-03-15"))
        Assert.False(Logic("d1<=""2024-03-14""", "d1=2024-03-15"))
        Assert.True(Logic("s<>""x"" and s=""y""", "s=y"))
        ' Text that is not a date fails the comparison, and a bare number is not a logical result.
        Assert.False(Calculator.LogicCalculate(Args("d1>""never""", {"d1=2024-03-15"})))
        Assert.False(Calculator.LogicCalculate(Args("a", {"a=1"})))
    End Sub

    <Fact>
    Public Sub Case_MatchesNumbersRangesDatesAndText()
        ' case takes a value, then match and result pairs, then a default: 1~3 holds 1.5, giving
        ' 7.
        Assert.Equal(7.0, Num("case(a,1~3,7,0)", "a=1.5"))
        Assert.Equal(2.0, Num("case(a,1,1,<3,2,0)", "a=2"))
        Assert.Equal(9.0, Num("case(a,1,1,9)", "a=2"))
        Assert.Equal(1.0, Num("case(d1,""2024-03-15"",1,2)", "d1=2024-03-15"))
        Assert.Equal(3.0, Num("case(d1,<""2024-01-01"",1,>""2024-03-01"",3,2)", "d1=2024-03-15"))
        Assert.Equal(2.0, Num("case(s,""x"",1,""abc"",2,3)", "s=abc"))
        ' No match and no default fails, as does a value with no pair.
        Assert.True(NumFails("case(a,5,1)", "a=2"))
        Assert.True(NumFails("case(a,1)", "a=2"))
    End Sub

    <Fact>
    Public Sub RoundAndMid_FollowTheirArgumentRules()
        ' 2.456 to two places is 2.46; with no places 2.5 goes to the even 2.
        Assert.Equal(2.46, Num("round(a,2)", "a=2.456"))
        Assert.Equal(2.0, Num("round(2.5)"))
        ' Without a length mid takes the rest, and a start past the end gives empty text, while a
        ' length running past the end or a missing start fails.
        Assert.Equal("cdef", Text("mid(s,3)", "s=abcdef"))
        Assert.Equal("", Text("mid(""abc"",5)"))
        Assert.False(Calculator.StringCalculate(Args("mid(s,5,3)", {"s=abcdef"})))
        Assert.False(Calculator.StringCalculate(Args("mid(s)", {"s=abcdef"})))
    End Sub
End Class
